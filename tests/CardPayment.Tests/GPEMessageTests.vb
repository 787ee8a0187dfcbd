Imports System.Text

''' <summary>
''' Checks that GPEMessage builds and parses terminal frames. Sale and refund requests must parse
''' back through ParseByteArray to the same fields, and replies must map their flags and R field to
''' a response and an activity status. Broken frames must report why they failed. Frame builds each
''' frame by hand, so a test can set the header, flags, declared length and data separately.
''' </summary>
Public Class GPEMessageTests

    ''' <summary>A frame as the terminal sends it: STX, header, data, ETX; fields are written "|Xvalue".</summary>
    Private Shared Function Frame(flags As String, data As String, Optional header As String = "B01261216093000STANDIN1", Optional length As Integer = -1) As Byte()
        ' Fields are written with "|" so they are easy to read, then swapped for the 0x1C
        ' separator character. The swap keeps the length, so data.Length is still the byte count.
        data = data.Replace("|", ChrW(&H1C))
        ' The declared length is the data length as four hex digits, so "|R00" gives "0004".
        ' Passing length overrides it, which builds a frame whose length does not match its data.
        Return Encoding.ASCII.GetBytes(ChrW(2) & header & flags & If(length < 0, data.Length, length).ToString("X4") & data & ChrW(3))
    End Function

    <Fact>
    Public Sub SaleAndRefundRequestsParseBackToTheirFields()
        ' Amounts go on the wire in hundredths without a point: 50.5 becomes B5050 and 20 cashback
        ' becomes C2000.
        Dim sale = GPEMessage.ParseByteArray(GPEMessage.GetSaleRequest(50.5D, 20D, False).GetRequestByteArray)
        Assert.True(sale.CorrectlyFormatted, sale.ErrorMessage)
        Assert.Equal({"T00", "B5050", "C2000"}, sale.DataFields.Select(Function(o) o.Key & o.Value))
        ' A request built here carries eight spaces as its terminal ID.
        Assert.Equal(Space(8), sale.TerminalID)

        ' With zero cashback no C field is written, and the refund flag turns the type field into
        ' T04.
        Dim refund = GPEMessage.ParseByteArray(GPEMessage.GetSaleRequest(12D, 0D, True).GetRequestByteArray)
        Assert.Equal({"T04", "B1200"}, refund.DataFields.Select(Function(o) o.Key & o.Value))
    End Sub

    <Fact>
    Public Sub ResponseFollowsTheResponseCode()
        Dim approved = GPEMessage.ParseByteArray(Frame("0001", "|T00|B5000|S000001|R000"))
        ' The date and time are taken from the header, not from the data fields.
        Assert.Equal(New Date(2026, 12, 16, 9, 30, 0), approved.DateTimeValue)
        Assert.Equal(enumResponse.Accepted, approved.Response)
        ' Only the R value differs from the approved frame, so R051 alone makes it Rejected.
        Assert.Equal(enumResponse.Rejected, GPEMessage.ParseByteArray(Frame("0001", "|T00|B5000|S000001|R051")).Response)
        ' A frame with flags 0004 and no data has no response code, so its response is
        ' NotApplicable.
        Assert.Equal(enumResponse.NotApplicable, GPEMessage.ParseByteArray(Frame("0004", "")).Response)
    End Sub

    <Fact>
    Public Sub ActivityMessagesAreToldFromFinalReplies()
        ' Flags 0002 mark an activity message even with empty data, while 0001 marks a final
        ' reply.
        Assert.True(GPEMessage.ParseByteArray(Frame("0002", "")).IsActivityMessage)
        Assert.False(GPEMessage.ParseByteArray(Frame("0001", "|T00|R000")).IsActivityMessage)
    End Sub

    ''' <summary>
    ''' Each case breaks one thing: the ETX byte is removed, a length of 2 is declared against 4
    ''' data bytes, the leading header letter is changed, or a header digit is altered so the date
    ''' is invalid. The error text must name what failed.
    ''' </summary>
    <Theory>
    <InlineData("ETX", "B01261216093000STANDIN1", -1)>
    <InlineData("2 bytes of data, but 4", "B01261216093000STANDIN1", 2)>
    <InlineData("protocol", "X01261216093000STANDIN1", -1)>
    <InlineData("date", "B01261316093000STANDIN1", -1)>
    Public Sub MalformedFramesSayWhy(expected As String, header As String, length As Integer)
        Dim bytes = Frame("0001", "|R00", header, length)
        If expected = "ETX" Then bytes = bytes.Take(bytes.Length - 1).ToArray
        Dim message = GPEMessage.ParseByteArray(bytes)
        Assert.False(message.CorrectlyFormatted)
        Assert.Contains(expected, message.ErrorMessage)
        ' The description must include the error, so a logged bad frame shows why it was rejected.
        Assert.Contains(message.ErrorMessage, message.GetDescription)
    End Sub

End Class
