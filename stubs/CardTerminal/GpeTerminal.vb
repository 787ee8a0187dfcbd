' Stand-in for the card terminal, a device that can't be had here. It listens on this machine
' only and answers the GPE format, deciding from each request itself.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Card_Payment_HSBC_GPE_PI

''' <summary>
''' Serves one exchange at a time: confirms the request, sends activity messages for a sale or a
''' refund, then the final reply, and reads the ECR's confirmation of it. A sale is approved up to
''' the sale limit and declined above it (051); a refund is approved; a reversal is approved when
''' its S names an approved transaction not yet reversed, and declined otherwise (025).
''' </summary>
Public Class GpeTerminal
    Private Const TerminalID As String = "STANDIN1"
    Private ReadOnly _Listener As TcpListener
    Private ReadOnly _SaleLimit As Decimal?
    Private ReadOnly _Reversed As New HashSet(Of String)
    Private _Sequence As Integer = 0

    ''' <summary>Every final reply sent, in order.</summary>
    Public ReadOnly Replies As New List(Of GPEMessage)

    ''' <param name="port">0 takes a free port; Port tells which.</param>
    Public Sub New(port As Integer, Optional saleLimit As Decimal? = Nothing)
        _Listener = New TcpListener(IPAddress.Loopback, port)
        _SaleLimit = saleLimit
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return DirectCast(_Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        _Listener.Start()
        Call New Thread(AddressOf AcceptLoop) With {.IsBackground = True}.Start()
    End Sub

    Public Sub [Stop]()
        _Listener.Stop()
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Using client As TcpClient = _Listener.AcceptTcpClient()
                    Try
                        Serve(client.GetStream())
                    Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is KeyNotFoundException
                        Console.WriteLine("Exchange ended: " & ex.Message)
                    End Try
                End Using
            Loop
        Catch ex As SocketException
            ' Stopped.
        End Try
    End Sub

    Private Sub Serve(stream As NetworkStream)
        stream.ReadTimeout = 30000
        Dim request As GPEMessage = Receive(stream)
        If Not request.CorrectlyFormatted Then Return
        Send(stream, request.GetConfirmationMessage)
        Dim transactionType As String = request.DataFields("T"c)
        If transactionType <> "10" Then
            For activity As Integer = 1 To 2
                Send(stream, New GPEMessage With {.TerminalID = TerminalID, .Flags = GPEMessage.FlagActivity})
            Next
        End If
        Dim reply As New GPEMessage With {.TerminalID = TerminalID, .Flags = GPEMessage.FlagFinalReply}
        For Each field As Char In "TBC"
            If request.DataFields.ContainsKey(field) Then reply.DataFields(field) = request.DataFields(field)
        Next
        _Sequence += 1
        reply.DataFields("S"c) = _Sequence.ToString("D6")
        reply.DataFields("R"c) = Decide(request)
        Send(stream, reply)
        Replies.Add(reply)
        Receive(stream)
    End Sub

    Private Function Decide(request As GPEMessage) As String
        Select Case request.DataFields("T"c)
            Case "00"
                Return If(_SaleLimit Is Nothing OrElse CDec(request.DataFields("B"c)) / 100 <= _SaleLimit, "000", "051")
            Case "04"
                Return "000"
            Case Else
                Dim sequence As String = Nothing
                request.DataFields.TryGetValue("S"c, sequence)
                Dim approved As Boolean = Replies.Any(Function(o) o.DataFields("S"c) = sequence AndAlso
                                                          o.Response = enumResponse.Accepted AndAlso o.DataFields("T"c) <> "10")
                Return If(approved AndAlso _Reversed.Add(sequence), "000", "025")
        End Select
    End Function

    Private Function Receive(stream As NetworkStream) As GPEMessage
        Dim bytes As New List(Of Byte)
        Do
            Dim value As Integer = stream.ReadByte()
            If value < 0 Then Throw New IO.EndOfStreamException("The ECR closed the connection.")
            bytes.Add(CByte(value))
        Loop Until bytes.Last = GPEMessage.ETX
        Dim message As GPEMessage = GPEMessage.ParseByteArray(bytes.ToArray)
        Console.WriteLine(message.GetDescription)
        Return message
    End Function

    ''' <summary>Leaves half a second before each message, as the ECR reads one frame at a time.</summary>
    Private Sub Send(stream As NetworkStream, message As GPEMessage)
        Thread.Sleep(500)
        Dim bytes As Byte() = message.GetRequestByteArray
        stream.Write(bytes, 0, bytes.Length)
        Console.WriteLine(message.GetDescription)
    End Sub
End Class
