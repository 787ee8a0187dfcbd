Imports System.ComponentModel

''' <summary>
''' Checks how GpeCardPaymentPlugin reads and saves its settings through the SettingsAction event
''' that TestHost answers. Editing must save only when the PropertyGridSettings handler leaves
''' Cancel False.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub ListingReadsTheStoredSettingsAndFailsWithoutThem()
        ' Port 2050 only fills the XML and nothing connects to it here. SortOrder 7 comes from
        ' TestHost.SettingsXml.
        Dim host As New TestHost(TestHost.SettingsXml(2050))
        Assert.True(host.Plugin.Enabled)
        Assert.Equal(CByte(7), host.Plugin.SortOrder)
        Assert.NotNull(host.Plugin.Logo)
        Assert.NotNull(host.Plugin.ButtonImage)
        Assert.True(IO.File.Exists(host.Plugin.DLLFile))

        ' With no stored XML the host answers the setting request with Nothing, and reading
        ' Enabled throws a plain Exception.
        Dim ex = Assert.Throws(Of Exception)(Function() New TestHost(Nothing).Plugin.Enabled)
        Assert.Equal("Could not get Settigns for this Plugin!", ex.Message)
    End Sub

    <Fact>
    Public Sub EditSettingsSavesOnlyWhenThePropertyGridIsConfirmed()
        Dim host As New TestHost(TestHost.SettingsXml(2050))
        Dim confirm As Boolean = False
        AddHandler host.Plugin.PropertyGridSettings,
            Sub(grid As Object, e As CancelEventArgs)
                ' The handler edits the settings object it is given before deciding whether the
                ' grid counts as confirmed.
                DirectCast(grid, clsGPEPluginSettings).CardTerminalPortNumber = 3000
                e.Cancel = Not confirm
            End Sub

        host.Plugin.EditSettings()
        Assert.Equal(0, host.SaveCount)

        confirm = True
        ' The context menu's Settings item leads to the same edit, this time confirmed, so exactly
        ' one save stores port 3000.
        host.Plugin.ContextMenuStrip.Items.Cast(Of ToolStripItem)().Single(Function(o) o.Text = "Settings").PerformClick()
        Assert.Equal(1, host.SaveCount)
        Assert.Equal(3000, clsGPEPluginSettings.DeserializeFromXML(host.StoredSettings).CardTerminalPortNumber)
    End Sub

End Class
