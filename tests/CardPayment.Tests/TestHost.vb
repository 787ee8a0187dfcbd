Imports CardTerminal

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Joins the plug-in as the host does: serves its "General" setting, keeps what it saves, and
''' shows its tender panel on a form.
''' </summary>
Friend Class TestHost
    ''' <summary>
    ''' The XML that answers the plug-in's settings requests. Whatever the plug-in saves replaces
    ''' it, so later reads see the edited values.
    ''' </summary>
    Public StoredSettings As String
    ''' <summary>
    ''' Counts SaveSetting requests, which lets tests tell a confirmed edit (one save) from a
    ''' cancelled one (none).
    ''' </summary>
    Public SaveCount As Integer = 0
    Public ReadOnly Plugin As New GpeCardPaymentPlugin
    ''' <summary>
    ''' Holds the latest DoneButtonEnabled value reported by the panel.
    ''' </summary>
    Public DoneEnabled As Boolean = False
    ''' <summary>
    ''' Authorise and Reverse wait on this count growing, which works even when DoneEnabled keeps
    ''' its old value.
    ''' </summary>
    Public ButtonStatusEvents As Integer = 0

    Public Sub New(settingsXml As String)
        ' Sets the shared application object on every construction, so each new host replaces the
        ' previous one's.
        J2.oApp = New J2.J2App With {.AppName = "Tests"}
        StoredSettings = settingsXml
        AddHandler Plugin.SettingsAction,
            Sub(plugin, e)
                ' Any action other than SaveSetting is answered with the stored XML, which is
                ' Nothing when the host was built without settings.
                If e.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.SaveSetting Then
                    StoredSettings = e.SettingValue
                    SaveCount += 1
                Else
                    e.SettingValue = StoredSettings
                End If
            End Sub
    End Sub

    Public Shared Function SettingsXml(port As Integer, Optional cashbackAvailable As Boolean = True) As String
        Return New clsGPEPluginSettings With {.CardTerminalNameOrIP = "localhost", .CardTerminalPortNumber = port,
                                              .CashbackAvailable = cashbackAvailable, .SortOrder = 7}.SerializeToXML
    End Function

    Public Function ShowPanel(shortAmount As Decimal, Optional returns As Boolean = False) As ucCardTendered
        Dim panel As ucCardTendered = DirectCast(Plugin.NewTenderedUserControl(), ucCardTendered)
        panel.ShortAmount = shortAmount
        panel.Returns = returns
        AddHandler panel.ButtonStatusChanged,
            Sub(sender, e)
                DoneEnabled = e.DoneButtonEnabled
                ButtonStatusEvents += 1
            End Sub
        ' The panel is placed on a shown form, and DoEvents lets pending messages run before the
        ' caller inspects its controls.
        Dim form As New Form
        form.Controls.Add(panel)
        form.Show()
        Application.DoEvents()
        Return panel
    End Function

    ''' <summary>Types the cashback and clicks the button, then waits until the panel reports its buttons.</summary>
    Public Sub Authorise(panel As ucCardTendered, cashback As String)
        panel.Controls("txtCashback").Text = cashback
        Dim before As Integer = ButtonStatusEvents
        ' PerformClick starts the request, and the panel reports its buttons later through
        ' ButtonStatusChanged.
        panel.btnGetAuthorisation.PerformClick()
        WaitFor(Function() ButtonStatusEvents > before)
    End Sub

    ''' <summary>Voids the tender as the host does and waits until the panel reports its buttons.</summary>
    Public Sub Reverse(panel As ucCardTendered)
        Dim before As Integer = ButtonStatusEvents
        panel.GetReversal()
        WaitFor(Function() ButtonStatusEvents > before)
    End Sub

    ''' <summary>
    ''' Polls every 20 ms while pumping the message loop, so events handled on the UI thread can
    ''' arrive. After 20 seconds it gives up silently and leaves the caller's asserts to fail. The
    ''' final DoEvents handles messages posted just as the condition became true.
    ''' </summary>
    Public Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim deadline As Date = Now.AddSeconds(20)
        While Not condition() AndAlso Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Application.DoEvents()
    End Sub

    Public Shared Function StartTerminal(Optional saleLimit As Decimal? = Nothing) As GpeTerminal
        Dim terminal As New GpeTerminal(0, saleLimit)
        terminal.Start()
        Return terminal
    End Function
End Class
