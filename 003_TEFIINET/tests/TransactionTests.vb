Imports TEFII_NET.resource
Imports TEFII_NET.trx
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The jobs through TEFTransactionManager, with the recorded terminals that drivers.ini can name.
''' </summary>
Public Class TransactionTests

    ''' <summary>
    ''' This is function 01 with amount 10000, 1379 for field 41 and cashier 001, and D after the
    ''' last comma as the LRC.
    ''' </summary>
    Public Const SALE As String = "01,10000,1379,001,D"
    ''' <summary>
    ''' The function id is echoed first, then code 00 and the output fields of 01, with the answer's
    ''' LRC 3F last.
    ''' </summary>
    Public Const APPROVED_SALE As String = "01,00,904879,000000010000,000000001379,000000008621,000007,000063,000B0812,130327,1210,00,VISA      ,EL,00,3973,400558,1512,012266458              ,AVE AMERICAS 36-37     ,00,3F"

    ''' <summary>
    ''' This sets the device key on the shared TEFDrivers before the manager is made, so each test
    ''' chooses its recorded terminal; the assembly attribute turns off parallel runs because this
    ''' state is shared.
    ''' </summary>
    Public Shared Function managerWith(ByVal pDevice As String) As TEFTransactionManager
        TEFDrivers.getInstance().setAttribute("device", pDevice)
        Return New TEFTransactionManager()
    End Function

    <Fact>
    Public Sub PanThenContinueGivesTheApprovedSale()
        Dim trx As TEFTransactionManager = managerWith("device.DummyDevice")
        Dim request As Object = SALE
        ' getPAN answers code 00, the card number and LRC 28; continueTransaction then finishes
        ' the same request as the approved sale.
        Assert.Equal("00,4005580000034627   ,28", trx.getPAN(request))
        Assert.Equal(APPROVED_SALE, trx.continueTransaction(request))
    End Sub

    <Fact>
    Public Sub AbortAnswers00()
        ' Request 00 with ACTION_ABORT_TRX is answered with code 00 alone.
        Assert.Equal("00", managerWith("device.DummyDevice").getTEFAuthorization("00", TEFTransactionManager.ACTION_ABORT_TRX))
    End Sub

    <Theory>
    <InlineData("1")>
    <InlineData("2")>
    Public Sub WholeSaleIsApprovedInSchemes1And2(ByVal pScheme As String)
        ' The Finally block sets the scheme back to 1, so later tests see the shipped value.
        TEFFunctions.getInstance().setAttribute("01.scheme", pScheme)
        Try
            Assert.Equal(APPROVED_SALE, managerWith("device.DummyDevice").getTEFAuthorization(SALE))
        Finally
            TEFFunctions.getInstance().setAttribute("01.scheme", "1")
        End Try
    End Sub

    <Fact>
    Public Sub RequestOfTheTerminalWithTheHeaderOfAnotherFunctionAnswers05()
        ' Any other scheme waits for the terminal's request; the recorded one carries "1200000".
        TEFFunctions.getInstance().setAttribute("01.scheme", "0")
        Try
            Assert.StartsWith("01,05,", managerWith("device.DummyDevice").getTEFAuthorization(SALE))
        Finally
            TEFFunctions.getInstance().setAttribute("01.scheme", "1")
        End Try
    End Sub

    <Fact>
    Public Sub CheckLastAnswersTheLastTransactionAsTheFunctionItsHeaderNames()
        ' 00,2C is the check-last request; the recorded last transaction carries the header of 01,
        ' so it is answered in the sale's layout.
        Assert.Equal(APPROVED_SALE, managerWith("device.DummyDevice").getTEFAuthorization("00,2C"))
    End Sub

    <Fact>
    Public Sub CheckLastWithATerminalThatTakesNothingAnswers03()
        ' With no retries, the check-last gets nothing from the terminal and answers 03; 3 is
        ' restored afterwards.
        TEFSerialParameters.getInstance().setAttribute("retries", "0")
        Try
            Assert.Equal("03", managerWith("device.DummyDevice").getTEFAuthorization("00,2C"))
        Finally
            TEFSerialParameters.getInstance().setAttribute("retries", "3")
        End Try
    End Sub

    <Fact>
    Public Sub SettlementAnswersTheFieldsOfAllFourMessages()
        ' Each group of eight values after code 00 is one transaction from one of the four
        ' messages, and 3D is the LRC.
        Assert.Equal("02,00,453366,000000000010,000244,150506,1035,00,VISA CR B ,4627," &
                     "682816,000000000010,000246,150506,1036,00,VISA CR B ,4627," &
                     "472552,000000011000,000248,150506,1058,00,Pago Movil,4121," &
                     "242683,000000010000,000249,150506,1059,00,VISA CR B ,4627,3D",
                     managerWith("device.DummyCierreDevice").getTEFAuthorization("02,001,33"))
    End Sub

    <Fact>
    Public Sub RequestWithAWrongLRCOrADeviceThatCannotBeMadeAnswers99()
        ' E in place of D fails the LRC check, and NoSuchDevice cannot be found by Type.GetType in
        ' createDriver; both are answered with 99.
        Assert.Equal("99", managerWith("device.DummyDevice").getTEFAuthorization("01,10000,1379,001,E"))
        Assert.Equal("99", managerWith("device.NoSuchDevice").getTEFAuthorization(SALE))
    End Sub

End Class
