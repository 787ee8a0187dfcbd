Imports System.Globalization
Imports System.Text

''' <summary>
''' One message of the terminal's GPE format: STX, a 31-character header (protocol type B,
''' version 01, date and time yyMMddHHmmss, terminal ID of 8, flags and data length as 4 hex
''' digits each), the data fields, each FS and a one-letter ID and its value, then ETX.
''' </summary>
Public Class GPEMessage

    Private Const STX As Byte = 2
    Public Const ETX As Byte = 3
    Private Const FS As Char = ChrW(&H1C)
    Private Const HeaderLength As Integer = 31

    ''' <summary>A final reply, which the ECR must confirm.</summary>
    Public Const FlagFinalReply As Integer = 1
    ''' <summary>The terminal is busy with the card (card read, PIN).</summary>
    Public Const FlagActivity As Integer = 2
    ''' <summary>Confirms receipt of a message; carries no data.</summary>
    Public Const FlagConfirmation As Integer = 4

    Private Shared ReadOnly FieldNames As New Dictionary(Of Char, String) From {
        {"T"c, "Transaction type"}, {"B"c, "Amount"}, {"C"c, "Cashback"}, {"S"c, "Sequence number"}, {"R"c, "Response code"}}

    ''' <summary>The header's date and time, to the second.</summary>
    Public Property DateTimeValue As Date = Date.Parse(Now.ToString("s"))
    ''' <summary>8 characters; the ECR sends spaces.</summary>
    Public Property TerminalID As String = Space(8)
    Public Property Flags As Integer = 0
    Public ReadOnly Property DataFields As New Dictionary(Of Char, String)
    Public Property MessageType As enumGPEMessageType = enumGPEMessageType.Sent
    Public Property Processed As Boolean = False
    Public Property CorrectlyFormatted As Boolean = True
    Public Property ErrorMessage As String = ""

    Public ReadOnly Property IsActivityMessage As Boolean
        Get
            Return (Flags And FlagActivity) <> 0
        End Get
    End Property

    ''' <summary>Accepted when R is 000, Rejected for another R, NotApplicable without R.</summary>
    Public ReadOnly Property Response As enumResponse
        Get
            If Not DataFields.ContainsKey("R"c) Then Return enumResponse.NotApplicable
            Return If(DataFields("R"c) = "000", enumResponse.Accepted, enumResponse.Rejected)
        End Get
    End Property

    ''' <summary>A sale (T 00), or a refund (T 04) for returns; amounts go in cents.</summary>
    Public Shared Function GetSaleRequest(amount As Decimal, cashback As Decimal, returns As Boolean) As GPEMessage
        Dim request As New GPEMessage
        request.DataFields("T"c) = If(returns, "04", "00")
        request.SetAmounts(amount, cashback)
        Return request
    End Function

    ''' <summary>The reversal (T 10) of this accepted reply's transaction, named by its S.</summary>
    Public Function GetRefundRequest(amount As Decimal, cashback As Decimal) As GPEMessage
        Dim request As New GPEMessage
        request.DataFields("T"c) = "10"
        request.SetAmounts(amount, cashback)
        request.DataFields("S"c) = DataFields("S"c)
        Return request
    End Function

    Private Sub SetAmounts(amount As Decimal, cashback As Decimal)
        DataFields("B"c) = CLng(amount * 100).ToString(CultureInfo.InvariantCulture)
        If cashback > 0 Then DataFields("C"c) = CLng(cashback * 100).ToString(CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>The confirmation of this message: same date and time and terminal ID, no data.</summary>
    Public Function GetConfirmationMessage() As GPEMessage
        Return New GPEMessage With {.DateTimeValue = DateTimeValue, .TerminalID = TerminalID, .Flags = FlagConfirmation}
    End Function

    Public Function GetRequestByteArray() As Byte()
        Return GetFrame(Flags, String.Concat(DataFields.Select(Function(o) FS & o.Key & o.Value)))
    End Function

    Public Function GetConfirmationByteArray() As Byte()
        Return GetFrame(FlagConfirmation, "")
    End Function

    Private Function GetFrame(frameFlags As Integer, data As String) As Byte()
        Dim header As String = "B01" & DateTimeValue.ToString("yyMMddHHmmss", CultureInfo.InvariantCulture) &
                               TerminalID.PadRight(8).Substring(0, 8) & frameFlags.ToString("X4") & data.Length.ToString("X4")
        Return {STX}.Concat(Encoding.ASCII.GetBytes(header & data)).Concat({ETX}).ToArray
    End Function

    ''' <summary>Reads a received frame; a malformed one is not CorrectlyFormatted and ErrorMessage says why.</summary>
    Public Shared Function ParseByteArray(bytes As Byte()) As GPEMessage
        Dim message As New GPEMessage With {.MessageType = enumGPEMessageType.Received}
        message.ErrorMessage = message.Parse(bytes)
        message.CorrectlyFormatted = (message.ErrorMessage = "")
        Return message
    End Function

    Private Function Parse(bytes As Byte()) As String
        Dim text As String = Encoding.ASCII.GetString(bytes)
        Dim dataLength As Integer
        If bytes.Length < HeaderLength + 2 Then Return String.Format("Too short for a message: {0} bytes.", bytes.Length)
        If bytes(0) <> STX Then Return "The message does not start with STX."
        If bytes(bytes.Length - 1) <> ETX Then Return "The message does not end with ETX."
        If text.Substring(1, 3) <> "B01" Then Return String.Format("Unknown protocol type or version '{0}'.", text.Substring(1, 3))
        If Not Date.TryParseExact(text.Substring(4, 12), "yyMMddHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.None, DateTimeValue) Then
            Return String.Format("Invalid date and time '{0}'.", text.Substring(4, 12))
        End If
        TerminalID = text.Substring(16, 8)
        If Not Integer.TryParse(text.Substring(24, 4), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, Flags) Then
            Return String.Format("Invalid flags '{0}'.", text.Substring(24, 4))
        End If
        If Not Integer.TryParse(text.Substring(28, 4), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, dataLength) Then
            Return String.Format("Invalid data length '{0}'.", text.Substring(28, 4))
        End If
        If dataLength <> bytes.Length - HeaderLength - 2 Then
            Return String.Format("The header gives {0} bytes of data, but {1} came.", dataLength, bytes.Length - HeaderLength - 2)
        End If
        Dim data As String = text.Substring(HeaderLength + 1, dataLength)
        If data <> "" AndAlso data(0) <> FS Then Return "The data does not start with a field separator."
        For Each field As String In data.Split(FS).Skip(1)
            If field = "" Then Return "The data holds a field without an ID."
            DataFields(field(0)) = field.Substring(1)
        Next
        Return ""
    End Function

    ''' <summary>Readable text: sent or received, date and time, kind, each field and any format error.</summary>
    Public Function GetDescription() As String
        Dim kind As String = "Request"
        If (Flags And FlagConfirmation) <> 0 Then
            kind = "Confirmation"
        ElseIf IsActivityMessage Then
            kind = "Activity"
        ElseIf (Flags And FlagFinalReply) <> 0 Then
            kind = "Final reply"
        End If
        Dim text As New StringBuilder(String.Format("{0} {1:yyyy-MM-dd HH:mm:ss} {2} (terminal '{3}', flags {4:X4})", MessageType, DateTimeValue, kind, TerminalID, Flags))
        For Each field In DataFields
            text.AppendLine().AppendFormat("  {0} ({1}): {2}", field.Key, If(FieldNames.ContainsKey(field.Key), FieldNames(field.Key), "?"), field.Value)
        Next
        If Not CorrectlyFormatted Then text.AppendLine().Append("  Error: " & ErrorMessage)
        Return text.ToString
    End Function

End Class
