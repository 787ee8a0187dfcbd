' Drives a card payment terminal over TCP. GetAuthorisation and GetReversal each connect to
' CardTerminalNameOrIP on CardTerminalListeningPort and send one request built by GPEMessage. They
' then read ETX-terminated replies one byte at a time, treat the first reply as the terminal's
' acknowledgement, skip activity messages until the final reply, and write a confirmation back.
' Every message sent or received is appended to GPEMessageList. GetLastAuthorisedTransaction and
' GetLastTransaction search that list, and it is joined into the LogData text when each exchange
' ends. GetAuthorisation clears the list first and GetReversal does not, so a reversal must follow
' an accepted authorisation on the same instance.
Option Strict On

Imports Card_Payment_HSBC_GPE_PI.GPEMessage
Imports J2

Public Class GPEProtocol

    ''' <summary>
    ''' Raised with the exception message on failure, and again in each Finally block with the
    ''' descriptions of all messages in GPEMessageList.
    ''' </summary>
    Public Delegate Sub delLogData(LogType As CommonEnumsAndConstants.enumLogType, strMessage As String)
    Public Event LogData As delLogData

    ''' <summary>
    ''' Carries status text for the user; the enumLogType value (Warning, Error, Good) acts as its
    ''' severity.
    ''' </summary>
    Public Delegate Sub delProgress(StatusType As CommonEnumsAndConstants.enumLogType, strMessage As String)
    Public Event Progress As delProgress

    Private _CardTerminalNameOrIP As String = ""
    ''' <summary>
    ''' Name or IP of the machine running the EFTPOS Terminal
    ''' </summary>
    Property CardTerminalNameOrIP() As String
        Get
            Return _CardTerminalNameOrIP
        End Get
        Set(value As String)
            _CardTerminalNameOrIP = value
        End Set
    End Property

    ''' <summary>
    ''' Default used when the caller does not set the port before connecting.
    ''' </summary>
    Private _CardTerminalListeningPort As Integer = 2050
    ''' <summary>
    ''' Port to listen to - the actual port should be displayed in the terminal configuration
    ''' </summary>
    Property CardTerminalListeningPort() As Integer
        Get
            Return _CardTerminalListeningPort
        End Get
        Set(value As Integer)
            _CardTerminalListeningPort = value
        End Set
    End Property

    ''' <summary>
    ''' Held in seconds and multiplied by 1000 for TcpClient.ReceiveTimeout, which is in
    ''' milliseconds, so the default 120 becomes 120000 ms for each blocking Read.
    ''' </summary>
    Private _ReceiveTimeout As Integer = 120
    ''' <summary>
    ''' Time to wait for the transaction reply in seconds
    ''' </summary>
    Property ReceiveTimeout() As Integer
        Get
            Return _ReceiveTimeout
        End Get
        Set(value As Integer)
            _ReceiveTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Also in seconds and converted the same way; the default 15 becomes 15000 ms for each Write.
    ''' </summary>
    Private _SendTimeout As Integer = 15
    ''' <summary>
    ''' Time to wait for command to be accepted in seconds
    ''' </summary>
    Property SendTimeout() As Integer
        Get
            Return _SendTimeout
        End Get
        Set(value As Integer)
            _SendTimeout = value
        End Set
    End Property

    Private _TenderedAmount As Decimal = 0
    ''' <summary>
    ''' Amount tendered by the card holder
    ''' </summary>
    Property TenderedAmount() As Decimal
        Get
            Return _TenderedAmount
        End Get
        Set(value As Decimal)
            _TenderedAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Passed unchanged, with TenderedAmount, to GetSaleRequest in GetAuthorisation and to
    ''' GetRefundRequest in GetReversal.
    ''' </summary>
    Private _CashbackAmount As Decimal = 0
    ''' <summary>
    ''' Cashback amount requested by card holder (unsupported if zero - check with terminal)
    ''' </summary>
    Property CashbackAmount() As Decimal
        Get
            Return _CashbackAmount
        End Get
        Set(value As Decimal)
            _CashbackAmount = value
        End Set
    End Property

    ''' <summary>
    ''' The field is ReadOnly, but the list contents change: GetAuthorisation clears it, and both
    ''' exchanges append every request, reply and confirmation in order.
    ''' </summary>
    Public ReadOnly GPEMessageList As New List(Of GPEMessage)

    Private _AbortingTransaction As Boolean = False

    ''' <summary>
    ''' Sorts by DateTimeValue ascending and takes the last match, so the newest qualifying message
    ''' is returned. A message qualifies when it has an R field, its Response is Accepted and its T
    ''' field is "00" or "04". Returns Nothing when no message qualifies, including when the list is
    ''' empty.
    ''' </summary>
    Public Function GetLastAuthorisedTransaction() As GPEMessage

        Return GPEMessageList.
                OrderBy(Function(o) o.DateTimeValue).
                Where(Function(o)
                          ' AndAlso short-circuits, so DataFields("T"c) is only indexed after
                          ' ContainsKey has confirmed both keys.
                          If o.DataFields.ContainsKey("R"c) AndAlso o.Response.Equals(enumResponse.Accepted) _
                          AndAlso o.DataFields.ContainsKey("T"c) Then
                              Return o.DataFields("T"c).EqualsAny({"00", "04"})
                          End If
                          Return False
                      End Function).LastOrDefault

    End Function

    ''' <summary>
    ''' Unlike GetLastAuthorisedTransaction, it ignores whether the response was accepted and also
    ''' admits T = "10", so it returns the newest reply of any outcome, or Nothing.
    ''' </summary>
    Public Function GetLastTransaction() As GPEMessage

        Return GPEMessageList.
                OrderBy(Function(o) o.DateTimeValue).
                Where(Function(o) o.DataFields.ContainsKey("R"c) AndAlso o.DataFields.ContainsKey("T"c) AndAlso o.DataFields("T"c).EqualsAny({"00", "04", "10"})).
                LastOrDefault

    End Function

    ''' <summary>
    ''' Assigned by InitTracer only when it creates a new listener; otherwise it keeps its earlier
    ''' value.
    ''' </summary>
    Public TextTraceListener As J2.myTextWriterTraceListener = Nothing
    ''' <summary>
    ''' lReturns chooses between a payment and a reversal request built by GetSaleRequest. The
    ''' result is True whenever no exception occurs, so a declined transaction still returns True;
    ''' the outcome has to be read from GPEMessageList, for example through GetLastTransaction.
    ''' </summary>
    Public Function GetAuthorisation(lReturns As Boolean) As Boolean
        Dim bErrors As Boolean = False

        ' InitTracer adds a listener only when none named "GPE" exists yet, so repeated calls keep
        ' writing to the file created by the first call.
        InitTracer("GPE")

        Trace.WriteLine(String.Format("Getting '{0}' Authorisaction", If(lReturns, "Reversal", "Payment")), "GPE")
        _AbortingTransaction = False

        Trace.WriteLine("Clearing messages ...", "GPE")
        ' Clearing here discards the previous exchange, so GetReversal cannot find an earlier sale
        ' once a new authorisation has started.
        GPEMessageList.Clear()

        Try
            Trace.WriteLine(String.Format("Connecting to client: '{0}:{1}' ...", CardTerminalNameOrIP, CardTerminalListeningPort), "GPE")
            ' This TcpClient constructor connects immediately; an unreachable host throws here and
            ' is handled by the Catch below.
            Using ComClient As New Sockets.TcpClient(CardTerminalNameOrIP, CardTerminalListeningPort)
                ' Both timeouts are applied before any I/O so that they govern the first Write and
                ' every Read.
                ComClient.ReceiveTimeout = ReceiveTimeout * 1000
                ComClient.SendTimeout = SendTimeout * 1000
                ' IsConnected adds a socket poll to the Connected flag, which catches a peer that
                ' closed right after accepting the connection.
                If Not IsConnected(ComClient) Then
                    Trace.WriteLine("Error: Not Connected ...", "GPE")
                    Throw New Exception("TCP Client Not connected!")
                End If

                Using Stream As Sockets.NetworkStream = ComClient.GetStream
                    Dim bytes() As Byte = {}
                    Dim byteCount As Integer = 0
                    Dim bytesRead As Integer = 0
                    Dim gpeResponse As GPEMessage = Nothing

                    ' The request is appended before it is written, so it still appears in the
                    ' Finally log when the write fails.
                    GPEMessageList.Add(GPEMessage.GetSaleRequest(TenderedAmount, CashbackAmount, lReturns))
                    Dim gpeRequest As GPEMessage = GPEMessageList.Last
                    'Create bytes array equal to as transmission takes place (Buffered).
                    Trace.WriteLine("Sending Message ...", "GPE")
                    Trace.WriteLine(String.Format("{0}", gpeRequest.GetDescription), "GPE")
                    If Stream.CanWrite Then
                        bytes = gpeRequest.GetRequestByteArray
                        Stream.Write(bytes, 0, bytes.Length)
                        ' Processed is set only after Write has returned without throwing.
                        gpeRequest.Processed = True
                        Trace.WriteLine("Message sent.", "GPE")
                    Else
                        Throw New Exception("Cannot write to Network Stream!")
                    End If

                    Trace.WriteLine("Waiting for reply ...", "GPE")
                    RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "Request Sent! Wait for reply!")
                    ' Polling DataAvailable every 200 ms instead of blocking in Read lets the key
                    ' check run between polls; ReceiveTimeout does not bound this wait, because it
                    ' only applies once Read is called.
                    While Not Stream.DataAvailable
                        If VirtualKey.KeyState(VirtualKey.enumVKey.VK_LCONTROL) AndAlso VirtualKey.KeyState(VirtualKey.enumVKey.VK_SHIFT) Then Throw New Exception("User cancelled the transaction manually!")
                        Threading.Thread.Sleep(200)
                    End While
                    ' New Byte(6000) allocates indices 0 to 6000, which is 6001 bytes, and a fresh
                    ' buffer is used for each message.
                    bytes = New Byte(6000) {}
                    byteCount = 0
                    If Stream.CanRead Then
                        Do
                            If VirtualKey.KeyState(VirtualKey.enumVKey.VK_LCONTROL) AndAlso VirtualKey.KeyState(VirtualKey.enumVKey.VK_SHIFT) Then Throw New Exception("User cancelled the transaction manually!")
                            If Not IsConnected(ComClient) Then Throw New Exception("TCP Client Disconnected!")
                            ' Reading one byte at offset byteCount appends to the bytes already
                            ' received and stops at the ETX, so a message split over several packets
                            ' is joined into one, and the next message in the same packet is left
                            ' for the next read.
                            bytesRead = Stream.Read(bytes, byteCount, 1) 'Blocking function. So nothing will be processed until data sent!
                            byteCount += bytesRead ' Increment the number.
                        Loop While bytes(byteCount - 1) <> ETX
                        ' Trims the buffer to the bytes actually received, ETX included; for
                        ' example, if the ETX arrives as the 25th byte, byteCount is 25 and bytes
                        ' keeps indices 0 to 24.
                        ReDim Preserve bytes(byteCount - 1)
                        GPEMessageList.Add(GPEMessage.ParseByteArray(bytes))
                    Else
                        Throw New Exception("Cannot read from Network Stream!")
                    End If

                    ' The first reply is treated as the terminal's acknowledgement of the request,
                    ' so only its format is checked before the wait for the transaction result
                    ' begins.
                    gpeResponse = GPEMessageList.Last
                    Trace.WriteLine("Received Response...", "GPE")
                    Trace.WriteLine(String.Format("{0}", gpeResponse.GetDescription), "GPE")

                    'Check is received confirmation message.
                    If Not gpeResponse.CorrectlyFormatted Then Throw New Exception($"Confirmation Response is not correctly formatted!{System.Environment.NewLine}{gpeResponse.ErrorMessage}")
                    Trace.WriteLine("Request received by Card Terminal!", "GPE")
                    RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, $"Request received by Card Terminal!{System.Environment.NewLine}Processing Transaction!")

                    ' Each pass reads one complete ETX-terminated message and stores it, activity
                    ' messages included, and the loop ends at the first message that is not an
                    ' activity message; that message is taken as the transaction result.
                    Do
                        'Await Terminal's reply.
                        While Not Stream.DataAvailable
                            If VirtualKey.KeyState(VirtualKey.enumVKey.VK_LCONTROL) AndAlso VirtualKey.KeyState(VirtualKey.enumVKey.VK_SHIFT) Then Throw New Exception("User cancelled the transaction manually!")
                            Threading.Thread.Sleep(200)
                        End While
                        bytes = New Byte(6000) {}
                        byteCount = 0
                        If Stream.CanRead Then
                            Do
                                If VirtualKey.KeyState(VirtualKey.enumVKey.VK_LCONTROL) AndAlso VirtualKey.KeyState(VirtualKey.enumVKey.VK_SHIFT) Then Throw New Exception("User cancelled the transaction manually!")
                                If Not IsConnected(ComClient) Then Throw New Exception("TCP Client Disconnected!")
                                bytesRead = Stream.Read(bytes, byteCount, 1) 'Blocking function. So nothing will be processed until data sent!
                                byteCount += bytesRead ' Increment the number.
                            Loop While bytes(byteCount - 1) <> ETX
                            ReDim Preserve bytes(byteCount - 1)
                            GPEMessageList.Add(GPEMessage.ParseByteArray(bytes))
                        Else
                            Throw New Exception("Cannot read from Network Stream!")
                        End If
                        gpeResponse = GPEMessageList.Last
                        'Ignore activity messages.
                        If Not gpeResponse.CorrectlyFormatted Then Throw New Exception("Incorrectly formatted response!")
                    Loop Until Not gpeResponse.IsActivityMessage

                    ' The confirmation is built from the final reply and stored before it is
                    ' written, so it appears in the log even when the write fails.
                    GPEMessageList.Add(gpeResponse.GetConfirmationMessage)
                    Dim gpeConfirmation As GPEMessage = GPEMessageList.Last
                    'Send Response to Card Terminal as confirmation!
                    If Stream.CanWrite Then
                        'Create bytes array equal to as transmission takes place (Buffered).
                        bytes = gpeConfirmation.GetConfirmationByteArray
                        Stream.Write(bytes, 0, bytes.Length)
                    Else
                        Throw New Exception("Cannot write to Newtowk Stream!")
                    End If
                    gpeConfirmation.Processed = True
                    RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "Confirmed back receipt of message")
                    ' The streams are closed here on success; the enclosing Using blocks still
                    ' dispose both objects on every path, including exceptions.
                    Stream.Close()
                    ComClient.Close()
                End Using
            End Using
        Catch ex As Exception
            ' Every failure ends here, including a manual cancel, a timeout from Read or Write, a
            ' disconnect or a malformed reply; bErrors then switches the Finally log type to
            ' ErrorResponse.
            bErrors = True
            Trace.WriteLine(String.Format("ERROR: {0}", ex.GetFullErrorMessage(True)), "GPE")
            RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Error, ex.Message)
            RaiseEvent LogData(CommonEnumsAndConstants.enumLogType.Error, ex.Message)
        Finally
            ' Runs on success and on failure, so LogData always receives the description of every
            ' stored message, with a blank line between messages.
            Dim strLogData As String = String.Join(Environment.NewLine & Environment.NewLine, GPEMessageList.Select(Function(o) o.GetDescription).ToArray)
            RaiseEvent LogData(If(bErrors, CommonEnumsAndConstants.enumLogType.ErrorResponse, CommonEnumsAndConstants.enumLogType.Request), strLogData)
            Trace.WriteLine("Data:", "GPE")
            Trace.WriteLine(String.Format("{0}", strLogData), "GPE")
            Trace.WriteLine("Done!", "GPE")
        End Try

        ' True means that the request, reply and confirmation were all exchanged, not that the
        ' card was accepted.
        Return Not bErrors
    End Function

    ''' <summary>
    ''' Sends a refund based on the newest accepted sale in GPEMessageList, then follows the same
    ''' acknowledgement, activity-skip and confirmation sequence as GetAuthorisation. It neither
    ''' clears the list nor writes to the trace. The result is reported through Progress as Good or
    ''' Error, and the method returns True even when the terminal rejects the request.
    ''' </summary>
    Public Function GetReversal() As Boolean
        Dim bErrors As Boolean = False

        Try
            ' Sends an empty Warning status before the connection is attempted.
            RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "")
            Using ComClient As New Sockets.TcpClient(CardTerminalNameOrIP, CardTerminalListeningPort)
                ComClient.ReceiveTimeout = ReceiveTimeout * 1000
                ComClient.SendTimeout = SendTimeout * 1000
                If Not IsConnected(ComClient) Then Throw New Exception("TCP Client Not connected!")

                Using Stream As Sockets.NetworkStream = ComClient.GetStream

                    Dim bytes() As Byte = {}
                    Dim byteCount As Integer = 0
                    Dim bytesRead As Integer = 0
                    Dim gpeResponse As GPEMessage = Nothing

                    ' The lookup runs after the connection is open, so a missing sale still opens
                    ' and then closes a connection before the exception is thrown.
                    Dim lastAuthorisedSale As GPEMessage = GetLastAuthorisedTransaction()
                    If lastAuthorisedSale Is Nothing Then Throw New Exception("Could not find the last authorised transaction sale!")

                    ' The refund combines the found sale with the current TenderedAmount and
                    ' CashbackAmount, so both should be set before calling.
                    GPEMessageList.Add(lastAuthorisedSale.GetRefundRequest(TenderedAmount, CashbackAmount))
                    Dim gpeRequest As GPEMessage = GPEMessageList.Last
                    'Create bytes array equal to as transmission takes place (Buffered).
                    If Stream.CanWrite Then
                        bytes = gpeRequest.GetRequestByteArray
                        Stream.Write(bytes, 0, bytes.Length)
                        gpeRequest.Processed = True
                    Else
                        Throw New Exception("Cannot write to Network Stream!")
                    End If

                    RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "Request Sent! Wait for reply!")
                    While Not Stream.DataAvailable
                        If VirtualKey.KeyState(VirtualKey.enumVKey.VK_LCONTROL) AndAlso VirtualKey.KeyState(VirtualKey.enumVKey.VK_SHIFT) Then Throw New Exception("User cancelled the transaction manually!")
                        Threading.Thread.Sleep(200)
                    End While
                    bytes = New Byte(6000) {}
                    byteCount = 0
                    If Stream.CanRead Then
                        Do
                            If VirtualKey.KeyState(VirtualKey.enumVKey.VK_LCONTROL) AndAlso VirtualKey.KeyState(VirtualKey.enumVKey.VK_SHIFT) Then Throw New Exception("User cancelled the transaction manually!")
                            If Not IsConnected(ComClient) Then Throw New Exception("TCP Client Disconnected!")
                            bytesRead = Stream.Read(bytes, byteCount, 1) 'Blocking function. So nothing will be processed until data sent!
                            byteCount += bytesRead ' Increment the number.
                        Loop While bytes(byteCount - 1) <> ETX
                        ReDim Preserve bytes(byteCount - 1)
                        GPEMessageList.Add(GPEMessage.ParseByteArray(bytes))
                    Else
                        Throw New Exception("Cannot read from Network Stream!")
                    End If
                    ' As in GetAuthorisation, the first reply is the confirmation and activity
                    ' messages before the final reply are skipped.
                    gpeResponse = GPEMessageList.Last
                    'The response should be the confirmation message. If correctly formed then it was received correctly by the Card Terminal.
                    If Not gpeResponse.CorrectlyFormatted Then Throw New Exception($"Confirmation Response is not correctly formatted!{System.Environment.NewLine}{gpeResponse.ErrorMessage}")
                    RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, $"Request received by Card Terminal!{System.Environment.NewLine}Processing Transaction!")

                    Do
                        'Await Terminal's reply.
                        While Not Stream.DataAvailable
                            If VirtualKey.KeyState(VirtualKey.enumVKey.VK_LCONTROL) AndAlso VirtualKey.KeyState(VirtualKey.enumVKey.VK_SHIFT) Then Throw New Exception("User cancelled the transaction manually!")
                            Threading.Thread.Sleep(200)
                        End While
                        bytes = New Byte(6000) {}
                        byteCount = 0
                        If Stream.CanRead Then
                            Do
                                If VirtualKey.KeyState(VirtualKey.enumVKey.VK_LCONTROL) AndAlso VirtualKey.KeyState(VirtualKey.enumVKey.VK_SHIFT) Then Throw New Exception("User cancelled the transaction manually!")
                                If Not IsConnected(ComClient) Then Throw New Exception("TCP Client Disconnected!")
                                bytesRead = Stream.Read(bytes, byteCount, 1) 'Blocking function. So nothing will be processed until data sent!
                                byteCount += bytesRead ' Increment the number.
                            Loop While bytes(byteCount - 1) <> ETX
                            ReDim Preserve bytes(byteCount - 1)
                            GPEMessageList.Add(GPEMessage.ParseByteArray(bytes))
                        Else
                            Throw New Exception("Cannot read from Network Stream!")
                        End If

                        gpeResponse = GPEMessageList.Last
                        If Not gpeResponse.CorrectlyFormatted Then Throw New Exception("Incorrectly formatted response!")
                    Loop Until Not gpeResponse.IsActivityMessage

                    GPEMessageList.Add(gpeResponse.GetConfirmationMessage)
                    Dim gpeConfirmation As GPEMessage = GPEMessageList.Last
                    'Send Response to Card Terminal as confirmation!
                    If Stream.CanWrite Then
                        'Create bytes array equal to as transmission takes place (Buffered).
                        bytes = gpeConfirmation.GetConfirmationByteArray
                        Stream.Write(bytes, 0, bytes.Length)
                    Else
                        Throw New Exception("Cannot write to Newtowk Stream!")
                    End If
                    gpeConfirmation.Processed = True
                    RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "Confirmed back receipt of message")
                    Stream.Close()
                    ComClient.Close()
                    ' Acceptance is judged only on the final non-activity reply; a rejection shows
                    ' that reply's R field in the status text.
                    If gpeResponse.Response = enumResponse.Accepted Then
                        RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Good, "Reversal Authorised")
                    Else
                        RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Error, $"Rejected ({gpeResponse.DataFields("R"c)})")
                    End If

                End Using
            End Using
        Catch ex As Exception
            ' A failure reports only ex.Message, with no trace output, unlike GetAuthorisation.
            bErrors = True
            RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Error, ex.Message)
            RaiseEvent LogData(CommonEnumsAndConstants.enumLogType.Error, ex.Message)
        Finally
            Dim strLogData As String = String.Join(Environment.NewLine & Environment.NewLine, GPEMessageList.Select(Function(o) o.GetDescription).ToArray)
            RaiseEvent LogData(If(bErrors, CommonEnumsAndConstants.enumLogType.ErrorResponse, CommonEnumsAndConstants.enumLogType.Request), strLogData)
        End Try

        Return Not bErrors
    End Function

    ''' <summary>
    ''' Connected reflects only the last socket operation. Poll with a 1-microsecond wait and
    ''' SelectRead returns true when data can be read or the peer has closed, and Available = 0 at
    ''' that point means a close. So the result is True when nothing is pending, or when data is
    ''' actually waiting.
    ''' </summary>
    Private Function IsConnected(oClient As Sockets.TcpClient) As Boolean
        If Not oClient.Connected Then
            Return False
        Else
            ' Detect if client disconnected
            Return Not oClient.Client.Poll(1, Sockets.SelectMode.SelectRead) OrElse oClient.Available <> 0
        End If
    End Function

    ''' <summary>
    ''' Looks for an existing Trace listener whose name matches TracerName, ignoring case, and
    ''' builds a new one only when none is found. Its log file sits under CommonApplicationData in
    ''' fixed subfolders, then Logs and a TracerName folder, and is named by the sortable form of
    ''' the current time plus ".txt".
    ''' </summary>
    Public Sub InitTracer(TracerName As String)
        If Not (From o In Diagnostics.Trace.Listeners.Cast(Of Diagnostics.TraceListener)()
                Where o.Name.Equals(TracerName, StringComparison.InvariantCultureIgnoreCase)).Any Then
            Dim oFile As IO.FileInfo = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).ToDirectoryInfo.
                    CombineDirectory("Northwind Limited").
                    CombineDirectory("Northwind Card Payments for VIBS").
                    CombineDirectory("Logs").
                    CombineDirectory(TracerName).
                    CombineFile(String.Format("{0}.txt", Now.SortableDateFormat))

            ' The folder chain may not exist on the first run, so it is created before the
            ' listener opens the file.
            oFile.Directory.MakeSureDirectoryExists()
            TextTraceListener = New J2.myTextWriterTraceListener(oFile.FullName, TracerName)
            Trace.Listeners.Add(TextTraceListener)
            ' AutoFlush writes each trace line to the file as it is produced, so the log is
            ' complete up to any point of failure.
            Trace.AutoFlush = True
            Trace.WriteLine("Initialising tracer ...", TracerName)
            ' Called after the new file has been created, with 100 and False as its arguments.
            oFile.Directory.KeepOnlyTopTextLogFiles(100, False)
        End If
    End Sub
End Class
