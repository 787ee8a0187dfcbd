Public Class ProtocolTests

    Private Shared Function Protocol(port As Integer) As GPEProtocol
        Return New GPEProtocol With {.CardTerminalNameOrIP = "localhost", .CardTerminalListeningPort = port, .TenderedAmount = 50D}
    End Function

    <Fact>
    Public Sub DeclinedSaleEndsWithoutAnAuthorisedTransaction()
        Dim terminal = TestHost.StartTerminal(saleLimit:=10D)
        Dim gpe = Protocol(terminal.Port)
        Assert.True(gpe.GetAuthorisation(False))
        terminal.Stop()

        Assert.Equal(enumResponse.Rejected, gpe.GPEMessageList.Last(Function(o) o.MessageType = enumGPEMessageType.Received).Response)
        Assert.Null(gpe.GetLastAuthorisedTransaction)
    End Sub

    <Fact>
    Public Sub FailuresReturnFalse()
        Dim terminal = TestHost.StartTerminal()
        Dim errors As New List(Of String)
        Dim gpe = Protocol(terminal.Port)
        AddHandler gpe.Progress, Sub(type, text) If type = CommonEnumsAndConstants.enumLogType.Error Then errors.Add(text)
        Assert.False(gpe.GetReversal())
        Assert.Equal("Could not find the last authorised transaction sale!", errors.Single)

        terminal.Stop()
        Assert.False(gpe.GetAuthorisation(False))
    End Sub

End Class
