' Stand-in for the maker's J2 utility library: only the members that the plug-in calls, each
' doing its work with the framework's own means.
Imports System.Reflection

Namespace J2

    Public Module J2Common
        ''' <summary>The host sets this when it starts; Nothing means the designer is running.</summary>
        Public oApp As J2App = Nothing

        <Runtime.CompilerServices.Extension>
        Public Function EqualsAny(value As String, candidates As String()) As Boolean
            Return candidates.Contains(value)
        End Function

        <Runtime.CompilerServices.Extension>
        Public Function IsNullOrEmpty(value As String) As Boolean
            Return String.IsNullOrEmpty(value)
        End Function

        Public Function FormatWith(format As String, ParamArray args As Object()) As String
            Return String.Format(format, args)
        End Function

        Public Function Replicate(text As String, count As Integer) As String
            Return String.Concat(Enumerable.Repeat(text, count))
        End Function

        Public Function DebugMode() As Boolean
            Return Diagnostics.Debugger.IsAttached
        End Function
    End Module

    Public Class J2App
        Public Property AppName As String
        Public Property UserInfo As New J2User
    End Class

    Public Class J2User
        Public Property IsDealer As Boolean
    End Class

    Public Module J2Files
        <Runtime.CompilerServices.Extension>
        Public Function ToDirectoryInfo(path As String) As DirectoryInfo
            Return New DirectoryInfo(path)
        End Function

        <Runtime.CompilerServices.Extension>
        Public Function CombineDirectory(folder As DirectoryInfo, name As String) As DirectoryInfo
            Return New DirectoryInfo(Path.Combine(folder.FullName, name))
        End Function

        <Runtime.CompilerServices.Extension>
        Public Function CombineFile(folder As DirectoryInfo, name As String) As FileInfo
            Return New FileInfo(Path.Combine(folder.FullName, name))
        End Function

        <Runtime.CompilerServices.Extension>
        Public Sub MakeSureDirectoryExists(folder As DirectoryInfo)
            If Not folder.Exists Then folder.Create()
        End Sub

        ''' <summary>Deletes all but the newest count .txt files of the folder.</summary>
        <Runtime.CompilerServices.Extension>
        Public Sub KeepOnlyTopTextLogFiles(folder As DirectoryInfo, count As Integer, includeSubfolders As Boolean)
            For Each oldFile In folder.GetFiles("*.txt", If(includeSubfolders, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)).
                    OrderByDescending(Function(f) f.LastWriteTime).Skip(count)
                oldFile.Delete()
            Next
        End Sub

        <Runtime.CompilerServices.Extension>
        Public Function LastWriteTime(oAssembly As Assembly) As Date
            Return File.GetLastWriteTime(oAssembly.Location)
        End Function

        <Runtime.CompilerServices.Extension>
        Public Function AssemblyVersion(oAssembly As Assembly) As Version
            Return oAssembly.GetName().Version
        End Function
    End Module

    Public Module J2Logs
        ''' <summary>The plain text file that stands in for the system's event log.</summary>
        Public EventLogFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "J2", "EventLog.txt")
        Private ReadOnly EventLogLock As New Object

        <Runtime.CompilerServices.Extension>
        Public Function SortableDateFormat(value As Date) As String
            Return value.ToString("yyyy-MM-dd")
        End Function

        Public Sub WriteInfoToEventLog(text As String, eventId As Integer)
            WriteToEventLog("Information", text, eventId)
        End Sub

        Friend Sub WriteToEventLog(kind As String, text As String, eventId As Integer)
            SyncLock EventLogLock
                Directory.CreateDirectory(Path.GetDirectoryName(EventLogFile))
                File.AppendAllText(EventLogFile, String.Format("{0:u} {1} {2}{3}{4}{3}{3}", Now, kind, eventId, Environment.NewLine, text))
            End SyncLock
        End Sub
    End Module

    Public Module J2Errors
        <Runtime.CompilerServices.Extension>
        Public Function GetFullErrorMessage(ex As Exception, withStackTrace As Boolean) As String
            Dim lines As New List(Of String)
            While ex IsNot Nothing
                lines.Add(ex.Message)
                If withStackTrace AndAlso ex.StackTrace IsNot Nothing Then lines.Add(ex.StackTrace)
                ex = ex.InnerException
            End While
            Return String.Join(Environment.NewLine, lines)
        End Function

        Public Sub LogError(ex As Exception, extraInfo As Object, eventId As Integer)
            WriteToEventLog("Error", ex.GetFullErrorMessage(True), eventId)
        End Sub
    End Module

    ''' <summary>An error whose message is meant for the user as it is.</summary>
    Public Class myAppException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class myTextWriterTraceListener
        Inherits TextWriterTraceListener
        Public Sub New(fileName As String, name As String)
            MyBase.New(fileName, name)
        End Sub
    End Class

    Public Class VirtualKey
        Public Enum enumVKey
            VK_SHIFT = &H10
            VK_LCONTROL = &HA2
        End Enum

        ''' <summary>True while the key is held down.</summary>
        Public Shared Function KeyState(key As enumVKey) As Boolean
            Dim modifier As Keys = If(key = enumVKey.VK_SHIFT, Keys.Shift, Keys.Control)
            Return (Control.ModifierKeys And modifier) = modifier
        End Function
    End Class

    ''' <summary>
    ''' A text box for a decimal number. DecimalAccuracyCode "min,max" gives the fewest and the most
    ''' decimals: typing more is refused, and leaving the box shows the value with them.
    ''' </summary>
    Public Class NumericTextBox
        Inherits TextBox

        Public Property DecimalAccuracyCode As String = "0,2"

        Private ReadOnly Property Decimals(index As Integer) As Integer
            Get
                Return CInt(DecimalAccuracyCode.Split(","c)(index))
            End Get
        End Property

        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            Dim separator As String = Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator
            Dim parts As String() = Text.Remove(SelectionStart, SelectionLength).Insert(SelectionStart, e.KeyChar).Split({separator}, StringSplitOptions.None)
            Dim valid As Boolean = parts.Length <= 2 AndAlso parts.All(Function(p) p.All(AddressOf Char.IsDigit)) AndAlso
                                   (parts.Length = 1 OrElse parts(1).Length <= Decimals(1))
            e.Handled = Not Char.IsControl(e.KeyChar) AndAlso Not valid
            MyBase.OnKeyPress(e)
        End Sub

        Protected Overrides Sub OnLeave(e As EventArgs)
            Dim value As Decimal
            If Decimal.TryParse(Text, value) Then
                Text = Math.Round(value, Decimals(1)).ToString("0." & New String("0"c, Decimals(0)) & New String("#"c, Decimals(1) - Decimals(0)))
            End If
            MyBase.OnLeave(e)
        End Sub
    End Class

End Namespace

Namespace J2.J2Dialogue
    Public Module modDialogues
        Public Enum DialogueIcon
            [Error] = MessageBoxIcon.Error
        End Enum

        Public Sub ErrorMsg(message As String, title As String, owner As IWin32Window, icon As DialogueIcon)
            MessageBox.Show(owner, message, title, MessageBoxButtons.OK, CType(icon, MessageBoxIcon))
        End Sub
    End Module
End Namespace
