''' <summary>
''' Drives GPEProtocol over real TCP connections on loopback, against either TestHost's GpeTerminal
''' or ScriptedTerminal, which replays fixed messages. Each test checks the Boolean result of
''' GetAuthorisation or GetReversal, together with GPEMessageList and GetLastAuthorisedTransaction.
''' A reversal relies on the sale that the same GPEProtocol authorised earlier.
''' </summary>
Public Class ProtocolTests

    ''' <summary>
    ''' Every request here tenders 50, and only the port changes from one terminal to the next.
    ''' </summary>
    Private Shared Function Protocol(port As Integer) As GPEProtocol
        Return New GPEProtocol With {.CardTerminalNameOrIP = "localhost", .CardTerminalListeningPort = port, .TenderedAmount = 50D}
    End Function

    ''' <summary>A terminal for one request: writes each group of messages in one write, then reads the ECR's confirmation.</summary>
    Private Shared Function ScriptedTerminal(ParamArray groups As GPEMessage()()) As Integer
        ' Port 0 lets the system choose a free port, which is read back from LocalEndpoint. The
        ' listener is started before the port is returned, so the client's connect is queued even
        ' if the task has not yet reached AcceptTcpClient.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Threading.Tasks.Task.Run(
            Sub()
                Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient(), stream As Net.Sockets.NetworkStream = client.GetStream
                    Dim readFrame As Action = Sub()
                                                  ' Reads one frame by skipping bytes up to ETX (3).
                                                  ' ReadByte returns -1 when the ECR closes the
                                                  ' stream, which also ends the loop instead of
                                                  ' spinning.
                                                  Do : Loop Until {3, -1}.Contains(stream.ReadByte())
                                              End Sub
                    readFrame()
                    For Each group In groups
                        ' The pause separates the groups in time, so the messages of one group
                        ' arrive in a single write and later groups come in separate writes.
                        Threading.Thread.Sleep(300)
                        Dim bytes As Byte() = group.SelectMany(Function(o) o.GetRequestByteArray).ToArray
                        stream.Write(bytes, 0, bytes.Length)
                    Next
                    ' Waits for the ECR's confirmation of the final reply before the connection is
                    ' closed.
                    readFrame()
                End Using
                listener.Stop()
            End Sub)
        Return DirectCast(listener.LocalEndpoint, Net.IPEndPoint).Port
    End Function

    <Fact>
    Public Sub DeclinedSaleEndsWithoutAnAuthorisedTransaction()
        Dim terminal = TestHost.StartTerminal(saleLimit:=10D)
        Dim gpe = Protocol(terminal.Port)
        ' True only says the exchange finished: the terminal's reply is Rejected and no authorised
        ' transaction is kept.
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
        ' No sale has been authorised on this GPEProtocol, so the reversal returns False and
        ' raises exactly one error through Progress.
        Assert.False(gpe.GetReversal())
        Assert.Equal("Could not find the last authorised transaction sale!", errors.Single)

        ' With the terminal stopped the connection cannot be made, and this is also reported as
        ' False rather than as an exception.
        terminal.Stop()
        Assert.False(gpe.GetAuthorisation(False))
    End Sub

    <Fact>
    Public Sub ActivityMessagesAreSkippedWhenTheyShareASegmentOrComeDuringAReversal()
        Dim confirmation As New GPEMessage With {.Flags = GPEMessage.FlagConfirmation}
        Dim activity As New GPEMessage With {.Flags = GPEMessage.FlagActivity}
        Dim sale As New GPEMessage With {.Flags = GPEMessage.FlagFinalReply}
        Dim reversal As New GPEMessage With {.Flags = GPEMessage.FlagFinalReply}
        ' Both replies carry the same fields, except that the reversal's type is T10 instead of
        ' T00.
        For Each field In {"T00", "B5000", "S000001", "R000"}
            sale.DataFields(field(0)) = field.Substring(1)
            reversal.DataFields(field(0)) = If(field(0) = "T"c, "10", field.Substring(1))
        Next
        ' The confirmation and an activity message share one write, and the final sale reply
        ' follows in a second write.
        Dim gpe = Protocol(ScriptedTerminal({confirmation, activity}, {sale}))
        Assert.True(gpe.GetAuthorisation(False))
        Assert.Equal("000001", gpe.GetLastAuthorisedTransaction.DataFields("S"c))

        ' For the reversal each message comes in its own write, so the activity message arrives
        ' alone between the confirmation and the final reply.
        gpe.CardTerminalListeningPort = ScriptedTerminal({confirmation}, {activity}, {reversal})
        Assert.True(gpe.GetReversal())
        Dim reply = gpe.GPEMessageList.Last(Function(o) o.MessageType = enumGPEMessageType.Received)
        ' The last received message must be the reversal's final reply, not the activity message.
        Assert.Equal({"10", "000"}, {reply.DataFields("T"c), reply.DataFields("R"c)})
    End Sub

End Class
