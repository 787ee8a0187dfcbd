' Stand-in for the point-of-sale host program, which can't be had here: it does the host's part
' for the plug-in and no more. It serves the plug-in's settings from XML files beside this
' program, edits them in a property grid, lists the plug-in with its about data and context
' menu, offers its tender button, hosts its panel and drives Done, Cancel and Void.
Imports System.ComponentModel
Imports Card_Payment_HSBC_GPE_PI

Module Program
    Sub Main()
        J2.oApp = New J2.J2App With {.AppName = "Host stand-in"}
        Application.EnableVisualStyles()
        Application.Run(New HostForm)
    End Sub
End Module

Public Class HostForm
    Inherits Form

    Private WithEvents _Plugin As New GpeCardPaymentPlugin
    Private WithEvents _Panel As IBSPI.ucTenderedGetAuthorisation
    Private _Tender As IBSPI.ITenderedOptionControl
    Private ReadOnly picLogo As New PictureBox With {.Location = New Point(10, 10), .Size = New Size(48, 48), .SizeMode = PictureBoxSizeMode.Zoom}
    Private ReadOnly lblAbout As New Label With {.Location = New Point(70, 10), .Size = New Size(520, 80)}
    Private ReadOnly nudAmountDue As New NumericUpDown With {.Location = New Point(10, 100), .Width = 100, .DecimalPlaces = 2, .Maximum = 100000, .Value = 50}
    Private ReadOnly chkReturns As New CheckBox With {.Location = New Point(120, 100), .Text = "Returns"}
    Private WithEvents btnTender As New Button With {.Location = New Point(230, 95), .Size = New Size(110, 130), .TextImageRelation = TextImageRelation.ImageAboveText}
    Private ReadOnly pnlTender As New Panel With {.Location = New Point(10, 235), .Size = New Size(330, 200), .BorderStyle = BorderStyle.FixedSingle}
    Private WithEvents btnDone As New Button With {.Location = New Point(10, 445), .Text = "Done", .Enabled = False}
    Private WithEvents btnCancel As New Button With {.Location = New Point(100, 445), .Text = "Cancel", .Enabled = False}
    Private WithEvents btnVoid As New Button With {.Location = New Point(190, 445), .Text = "Void", .Enabled = False}

    Public Sub New()
        Text = "Host stand-in"
        ClientSize = New Size(600, 480)
        Controls.AddRange({picLogo, lblAbout, New Label With {.Location = New Point(10, 80), .Text = "Amount due"},
                           nudAmountDue, chkReturns, btnTender, pnlTender, btnDone, btnCancel, btnVoid})
        picLogo.Image = _Plugin.Logo
        lblAbout.ContextMenuStrip = _Plugin.ContextMenuStrip
        Dim tips As New ToolTip
        tips.SetToolTip(lblAbout, _Plugin.ToolTipText & " (right-click for its menu)")
        tips.SetToolTip(btnTender, _Plugin.Name)
        btnTender.Image = _Plugin.ButtonImage
        btnTender.Text = _Plugin.ButtonText
        ShowListing()
    End Sub

    Private Sub ShowListing()
        lblAbout.Text = String.Join(Environment.NewLine, {
            $"{_Plugin.AboutFullName} - {_Plugin.AboutDescription}",
            $"Version {_Plugin.AboutVersion} of {_Plugin.AboutDate}, {_Plugin.DLLFile}",
            $"{_Plugin.AboutAuthor}, {_Plugin.AboutCopyright}",
            $"UID {_Plugin.UID}, Enabled {_Plugin.Enabled}, Sort order {_Plugin.SortOrder}, Tender order {_Plugin.Order}"})
        btnTender.Enabled = _Plugin.Enabled
    End Sub

    Private Sub _Plugin_SettingsAction(plugin As J2BasePI.iJ2BasePI, e As J2BasePI.PluginSettingsEventArgs) Handles _Plugin.SettingsAction
        Dim file As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, e.SettingName & ".xml")
        If e.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.SaveSetting Then
            IO.File.WriteAllText(file, e.SettingValue)
            BeginInvoke(New Action(AddressOf ShowListing))
        ElseIf IO.File.Exists(file) Then
            e.SettingValue = IO.File.ReadAllText(file)
        End If
    End Sub

    Private Sub _Plugin_PropertyGridSettings(propertyGrid As Object, e As CancelEventArgs) Handles _Plugin.PropertyGridSettings
        Using dialog As New Form With {.Text = "Settings", .ClientSize = New Size(400, 360)}
            dialog.Controls.AddRange({New PropertyGrid With {.SelectedObject = propertyGrid, .Dock = DockStyle.Fill},
                                      New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom},
                                      New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}})
            e.Cancel = dialog.ShowDialog(Me) <> DialogResult.OK
        End Using
    End Sub

    Private Sub btnTender_Click(sender As Object, e As EventArgs) Handles btnTender.Click
        ClearTender()
        _Tender = _Plugin.NewTenderedUserControl()
        _Tender.ShortAmount = nudAmountDue.Value
        _Tender.Returns = chkReturns.Checked
        _Panel = DirectCast(_Tender, IBSPI.ucTenderedGetAuthorisation)
        pnlTender.Controls.Add(_Panel)
    End Sub

    Private Sub _Panel_ButtonStatusChanged(sender As Object, e As IBSPI.TenderedButtonStatusEventArgs) Handles _Panel.ButtonStatusChanged
        btnDone.Enabled = e.DoneButtonEnabled
        btnVoid.Enabled = e.DoneButtonEnabled
        btnCancel.Enabled = e.CancelButtonEnabled
    End Sub

    Private Sub btnDone_Click(sender As Object, e As EventArgs) Handles btnDone.Click
        MessageBox.Show(Me, _Tender.SlipPrinterTenderedText(40) & Environment.NewLine & Environment.NewLine &
                        String.Join(Environment.NewLine, _Tender.GetTenderedPaymentBreakdownList.Select(
                            Function(o) $"{o.PaymentType} {o.PaymentSubType} {o.PaymentDescription}: {o.PaymentAmount:N2}")), "Receipt")
        ClearTender()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        _Panel.Cancel()
        ClearTender()
    End Sub

    Private Sub btnVoid_Click(sender As Object, e As EventArgs) Handles btnVoid.Click
        _Panel.GetReversal()
    End Sub

    Private Sub ClearTender()
        pnlTender.Controls.Clear()
        _Panel?.Dispose()
        _Panel = Nothing
        btnDone.Enabled = False
        btnCancel.Enabled = False
        btnVoid.Enabled = False
    End Sub
End Class
