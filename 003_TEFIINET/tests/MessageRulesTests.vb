Imports TEFII_NET.data
Imports TEFII_NET.resource
Imports TEFII_NET.trx
Imports Xunit

''' <summary>
''' The rules the transactions rest on, with the shipped resource folder.
''' </summary>
Public Class MessageRulesTests

    ''' <summary>
    ''' These are a 10-character transport header followed by a 7-character presentation header, the
    ''' split that parseData asserts below.
    ''' </summary>
    Private Const HEADERS As String = "60000000001000  0"

    <Fact>
    Public Sub LRCIsTheHexXorOfTheMessageUpToItsLastComma()
        Dim provider As New PlainMessageDataProvider()
        ' The XOR of the characters 0, 0 and the comma is 48 Xor 48 Xor 44 = 44, which is hex 2C,
        ' so the text after the last comma matches.
        Assert.True(provider.validateLRC("00,2C"))
        Assert.False(provider.validateLRC("00,2D"))
        ' With nothing after the comma, there is no LRC text to match.
        Assert.False(provider.validateLRC("00,"))
        Assert.Equal("2C", New TEFTransactionManager().getHexaLRC("00,"))
    End Sub

    <Fact>
    Public Sub FieldsAreMadeExactlyTheirLength()
        Dim amount As String = "10000", cashier As String = "001", longText As String = "VISA CREDITO"
        ' Field 40 is numeric with length 12, so 10000 gets zeros on the left: 000000010000.
        TEFFields.getInstance().formatField(amount, 40)
        ' Field 42 is text with length 10, so 001 gets spaces on the right.
        TEFFields.getInstance().formatField(cashier, 42)
        ' Field 49 is text with length 10, so the 12 characters are cut to the first 10.
        TEFFields.getInstance().formatField(longText, 49)
        Assert.Equal("000000010000", amount)
        Assert.Equal("001       ", cashier)
        Assert.Equal("VISA CREDI", longText)
    End Sub

    <Fact>
    Public Sub RequestTokensFillTheInputFieldsOfTheFunction()
        Dim provider As New PlainMessageDataProvider()
        Dim idFunction As String = Nothing
        ' The first token is the function id; the next tokens fill the input fields of 01 in
        ' order, so 1379 lands in field 41 and 001 in field 42, each formatted to its length.
        provider.initializeData("01,10000,1379,001,D", idFunction)
        Assert.Equal("01", idFunction)
        Assert.Equal("000000001379", provider.getField(41))
        Assert.Equal("001       ", provider.getField(42))
    End Sub

    <Fact>
    Public Sub FormattedFieldsParseBackAndEmptyOnesAreRequested()
        Dim provider As New PlainMessageDataProvider()
        provider.setField("10000", 40)
        provider.setField("001", 42)
        Dim fields As New ArrayList From {40, 42}
        Dim requested As ArrayList = Nothing, provided As PropertyCollection = Nothing
        Dim transport As String = Nothing, presentation As String = Nothing

        ' With False, the values are sent. Parsing them back gives the headers split 10 and 7, and
        ' each field at its formatted length, with none requested.
        provider.parseData(provider.formatFields("6000000000", "1000  0", fields, False), requested, provided, transport, presentation)
        Assert.Equal("6000000000", transport)
        Assert.Equal("1000  0", presentation)
        Assert.Equal("000000010000", provided(40))
        Assert.Equal("001       ", provided(42))
        Assert.Empty(requested)

        ' With True, the fields go without data, so the parser lists them as requested and
        ' provides none.
        provider.parseData(provider.formatFields("6000000000", "1000  0", fields, True), requested, provided, transport, presentation)
        Assert.Equal(New Object() {40, 42}, requested.ToArray())
        Assert.Empty(provided)

        ' Length bytes 1 and 5: 105 characters.
        provider.parseData(System.Text.Encoding.ASCII.GetBytes(HEADERS & Chr(28) & "77" & Chr(1) & Chr(5) & New String("A"c, 105) & Chr(28) & "48" & Chr(0) & Chr(2) & "00"), requested, provided, transport, presentation)
        ' Field 48 is found right after the 105 characters, so the parser moved forward by the
        ' length it decoded.
        Assert.Equal(New String("A"c, 105), provided(77))
        Assert.Equal("00", provided(48))
    End Sub

    <Fact>
    Public Sub ShortMessageIsAnInvalidFormat()
        Dim requested As ArrayList = Nothing, provided As PropertyCollection = Nothing
        ' Field id 40 has no length bytes after it, so the message ends too early and gives the
        ' format error.
        Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(HEADERS & Chr(28) & "40")
        Dim ex As TEFII_NET.exception.TEFException = Assert.Throws(Of TEFII_NET.exception.TEFException)(
            Sub() Call New PlainMessageDataProvider().parseData(bytes, requested, provided, Nothing, Nothing))
        Assert.Equal("Formato de mensaje no valido", ex.Message)
    End Sub

    <Fact>
    Public Sub ApprovalAndContinuationFollowFields48And91()
        Dim provider As New PlainMessageDataProvider()
        Dim received As New PropertyCollection
        received.Add(48, "05")
        received.Add(91, "000000000001")
        ' Field 48 = 05 is not an approval, and field 91 = 000000000001 makes iteration 0 continue
        ' but not iteration 1.
        provider.fillDataProvided(received, False)
        Assert.False(provider.isApproved())
        Assert.True(provider.isMsgToBeContinue(0))
        Assert.False(provider.isMsgToBeContinue(1))

        ' The same collection is filled again with 48 changed to 00, which replaces the earlier
        ' code and approves.
        received(48) = "00"
        provider.fillDataProvided(received, False)
        Assert.True(provider.isApproved())
    End Sub

    <Fact>
    Public Sub MergingAnIterationAgainKeepsTheLaterIterations()
        Dim provider As New PlainMessageDataProvider()
        ' The third argument is the iteration; field 1 holds one value in iteration 1 and another
        ' in iteration 2.
        provider.setField("111111", 1, 1)
        provider.setField("222222", 1, 2)
        Dim received As New PropertyCollection
        received.Add(1, "333333")
        ' Filling iteration 1 replaces field 1 there and leaves iteration 2 as it was.
        provider.fillDataProvided(received, False, 1)
        Assert.Equal("333333", provider.getField(1, 1))
        Assert.Equal("222222", provider.getField(1, 2))
    End Sub

    <Fact>
    Public Sub TerminalDataThatDiffersFromTheRequestIsRefused()
        Dim provider As New PlainMessageDataProvider()
        provider.setField("10000", 40)
        Dim received As New PropertyCollection
        received.Add(40, "000000020000")
        ' With True, the received 20000 is compared with the 10000 set before it, and the mismatch
        ' throws.
        Assert.Throws(Of TEFII_NET.exception.TEFException)(Sub() provider.fillDataProvided(received, True))
    End Sub

    <Fact>
    Public Sub HeadersNameTheFunctionAndThePrinters()
        ' The last character of the 01 header is replaced by the printer count, 1.
        Assert.Equal("1000  1", TEFFunctions.getInstance().getPresentationHeader("01", 1))
        ' 1200000 is the header the recorded terminal sends back, and it maps to function 01.
        Assert.Equal("01", TEFFunctions.getInstance().getFunctionByHeader("1200000"))
    End Sub

End Class
