Imports System.Threading.Tasks
Imports TEFII_NET.device
Imports TEFII_NET.resource
Imports Xunit

''' <summary>
''' The serial terminal's driver over a socat line; the test plays the terminal.
''' </summary>
Public Class CommonSerialDeviceTests

    ' Body "AB" framed: STX, length 02, the body, ETX, and the XOR of all after STX.
    Private Shared ReadOnly FRAME_AB As Byte() = {2, 0, 2, 65, 66, 3, 0 Xor 2 Xor 65 Xor 66 Xor 3}

    ''' <summary>
    ''' The port name is set before the device is made, so the device is opened on the
    ''' pseudo-terminal of the line.
    ''' </summary>
    Private Shared Function deviceOn(ByVal pLine As SerialLine) As CommonSerialDevice
        TEFSerialParameters.getInstance().setSerialPortName(pLine.Pos)
        Dim device As New CommonSerialDevice()
        device.open()
        Return device
    End Function

    <Fact>
    Public Sub FrameIsSentAndTheReplyAfterTheACKIsReceived()
        Using line As New SerialLine()
            Dim device As CommonSerialDevice = deviceOn(line)
            ' sendMessage blocks until the reply frame arrives, so it runs on another task while
            ' the test reads the frame and answers as the terminal.
            Dim reply As Task(Of Byte()) = Task.Run(Function() device.sendMessage(New Byte() {67}))
            ' This is the frame for body C (67): the LRC is 1 Xor 67 Xor 3 = 65, and the zero
            ' length byte changes nothing.
            Assert.Equal(New Byte() {2, 0, 1, 67, 3, 0 Xor 1 Xor 67 Xor 3}, line.read(6))
            ' The ACK (6) comes first; the reply frame follows it.
            line.Terminal.Write(New Byte() {6}, 0, 1)
            line.Terminal.Write(FRAME_AB, 0, FRAME_AB.Length)
            Assert.Equal(New Byte() {65, 66}, reply.Result)
            device.close()
        End Using
    End Sub

    <Fact>
    Public Sub FrameWithAWrongLRCIsAnsweredWithNACKAndTheNextOneIsTaken()
        Using line As New SerialLine()
            Dim device As CommonSerialDevice = deviceOn(line)
            ' This frame has the same length and LRC byte as FRAME_AB but body AC, so its XOR is 3
            ' instead of 2 and it must be refused.
            line.Terminal.Write(New Byte() {2, 0, 2, 65, 67, 3, FRAME_AB(6)}, 0, 7)
            line.Terminal.Write(FRAME_AB, 0, FRAME_AB.Length)
            Assert.Equal(New Byte() {65, 66}, device.receiveRequest())
            ' 21 is the NACK that the device sent for the bad frame before taking FRAME_AB.
            Assert.Equal(New Byte() {21}, line.read(1))
            device.close()
        End Using
    End Sub

    <Fact>
    Public Sub TerminalThatDoesNotAnswerGives05()
        ' The Finally block restores 3000, so later tests keep the usual timeout.
        TEFSerialParameters.getInstance().setAttribute("shortTimeout", "300")
        Try
            Using line As New SerialLine()
                TEFSerialParameters.getInstance().setSerialPortName(line.Pos)
                ' Nothing is ever written on the terminal end, so the sale fails and the answer
                ' starts with function 01 and code 05.
                Assert.StartsWith("01,05,", TransactionTests.managerWith("device.CommonSerialDevice").getTEFAuthorization(TransactionTests.SALE))
            End Using
        Finally
            TEFSerialParameters.getInstance().setAttribute("shortTimeout", "3000")
        End Try
    End Sub

End Class
