Imports System
Imports System.Threading
Imports System.Text
Imports System.Net.Sockets
Imports J2
Imports J2.J2Files
Imports J2.J2Logs
Imports System.Collections.Generic
Imports J2.J2DataSourceConstants
Imports J2.J2Dialogue.modDialogues
Imports J2.J2Errors
Imports IBSPI

<System.ComponentModel.Bindable(True)> Public Class ucCardTendered
    Inherits ucTenderedGetAuthorisation
    Implements ITenderedOptionControl
    Implements System.ComponentModel.INotifyPropertyChanged

    ' Events
    Public Event TenderedAmountChanged As ITenderedOptionControl.TenderedAmountChangedEventHandler Implements ITenderedOptionControl.TenderedAmountChanged
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private ReadOnly Property FormatString As String
        Get
            ' This builds a .NET numeric format with DecimalPlaces zeros after the point. For 2 it
            ' is "#,##0.00", so 1234.5 prints as "1,234.50". For 0 or less it is "#,##0".
            Return String.Format("#,##0{0}",
                                     If(Me.DecimalPlaces <= 0,
                                        "",
                                        (New StringBuilder(".").Insert(1, "0", Me.DecimalPlaces))))
        End Get
    End Property

    ''' <summary>
    ''' The constructor reads this once for the text boxes' accuracy codes. FormatString reads it on
    ''' every use.
    ''' </summary>
    Public Property DecimalPlaces As Int16 = 2 Implements ITenderedOptionControl.DecimalPlaces

    Private _Settings As clsGPEPluginSettings = Nothing
    Private ReadOnly Property Settings As clsGPEPluginSettings
        Get
            ' Settings are cached only when a value comes back. A null result leaves _Settings as
            ' Nothing and asks again on the next read.
            If Me._Settings Is Nothing Then
                Dim voArgs As New J2BasePI.PluginSettingsEventArgs With {
                    .SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.Deserialise,
                    .Plugin = Me.TenderedOption,
                    .SettingName = "General"
                }
                DirectCast(Me.TenderedOption, GpeCardPaymentPlugin).RaiseSettingAction(voArgs)
                If voArgs.SettingValue IsNot Nothing Then
                    Me._Settings = clsGPEPluginSettings.DeserializeFromXML(voArgs.SettingValue)
                End If
            End If
            Return Me._Settings
        End Get
    End Property
    Public Property IsNew As Boolean = True Implements ITenderedOptionControl.IsNew

    Private _oTenderedOption As ITenderedOption = Nothing
    Public Property TenderedOption As ITenderedOption Implements ITenderedOptionControl.TenderedOption
        Get
            Return Me._oTenderedOption
        End Get
        Set(value As ITenderedOption)
            Me._oTenderedOption = value
            ' The value must be a GpeCardPaymentPlugin, because SetCashback casts it and reads its
            ' settings at once.
            Me.SetCashback()
        End Set
    End Property

    Public Property IsLocked As Boolean = False Implements ITenderedOptionControl.IsLocked
    Public Property Description As String = "Global Payments Malta" Implements ITenderedOptionControl.Description

    Public Property PaymentType As TenderedPaymentBreakdown.enumPaymentType = TenderedPaymentBreakdown.enumPaymentType.Card Implements ITenderedOptionControl.PaymentType

    Public Property EditableTenderedAmount As Boolean = False Implements ITenderedOptionControl.EditableTenderedAmount
    Public Property CurrencyCode As String = "???" Implements ITenderedOptionControl.CurrencyCode
    Public Property CurrencySDSign As String = "?" Implements ITenderedOptionControl.CurrencySDSign
    Public Property CurrencySign As String = "?" Implements ITenderedOptionControl.CurrencySign
    Public Property ExchangeRate As Decimal = 1D Implements ITenderedOptionControl.ExchangeRate

    Public Property Returns As Boolean Implements ITenderedOptionControl.Returns
        Get
            Return Me._Returns
        End Get
        Set(value As Boolean)
            Me._Returns = value
            ' Changing Returns relabels the button and amount caption and rechecks cashback
            ' visibility.
            Me.SetReturnsDependentControls()
        End Set
    End Property
    Dim _Returns As Boolean = False

    Public Property ShortAmount As Decimal Implements ITenderedOptionControl.ShortAmount

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Set the decimal accuracy and the initial values of the amounts
        Me.txtTenderedAmount.DecimalAccuracyCode = String.Format("{0},{1}", Me.DecimalPlaces, Me.DecimalPlaces)
        ' The amount starts at zero, so the load handler treats it as unset and fills in
        ' ShortAmount.
        Me.txtTenderedAmount.Text = "0"
        Me.txtCashback.DecimalAccuracyCode = String.Format("{0},{1}", Me.DecimalPlaces, Me.DecimalPlaces)
        Me.txtCashback.Text = "0"
    End Sub

    Public Property TenderedAmount As Decimal Implements ITenderedOptionControl.TenderedAmount
        Get
            Return Me._TenderedAmount
        End Get
        Set(value As Decimal)
            ' Events fire only when the value actually changes. PropertyChanged is raised before
            ' TenderedAmountChanged.
            If Me._TenderedAmount <> value Then
                Me._TenderedAmount = value
                ' Raise the PropertyChanged event so that other objects know
                ' that the TenderedAmount property has changed.
                RaiseEvent PropertyChanged(Me,
                                           New System.ComponentModel.PropertyChangedEventArgs("TenderedAmount"))
                ' Raise the Tendered Amount Changed event
                RaiseEvent TenderedAmountChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property
    Dim _TenderedAmount As Decimal = 0D

    Public Function SlipPrinterTenderedText(PrinterCharactersPerLine As Integer) As String Implements ITenderedOptionControl.SlipPrinterTenderedText
        ' The description is left-aligned in PrinterCharactersPerLine - 11 columns, then a colon,
        ' then the amount right-aligned in 10. For a 40-column printer that is 29 + 1 + 10 = 40.
        ' Longer descriptions are not cut and widen the line.
        Return String.Format("{0,-" & (PrinterCharactersPerLine - 10 - 1).ToString & "}:{1,10}", Me.Description, Me.TenderedAmount.ToString(Me.FormatString))
    End Function

    Public Function GetTenderedPaymentBreakdownList() As List(Of TenderedPaymentBreakdown) Implements ITenderedOptionControl.GetTenderedPaymentBreakdownList
        ' Construct the lists of Tendered Payments for the receipt
        Dim vTenderedPaymentBreakdownList As New List(Of TenderedPaymentBreakdown)
        vTenderedPaymentBreakdownList.Add(
            New TenderedPaymentBreakdown With {
                .PaymentAmount = Me.TenderedAmount,
                .PaymentType = Me.PaymentType,
                .PaymentSubType = "GPE",
                .PaymentExtraData = "",
                .PaymentDescription = Me.Description
            }
        )
        Return vTenderedPaymentBreakdownList
    End Function
    Private _TenderedButtonStatusEventArgs As New TenderedButtonStatusEventArgs

    Private Sub RaiseButtonStatusEventIsNew()
        ' Done is enabled only after an authorisation, and Cancel only while the tender is still
        ' new.
        Me.RaiseButtonStatusEvent(Not Me.IsNew, Me.IsNew)
    End Sub
    Public Sub RaiseButtonStatusEvent() Implements ITenderedOptionControl.RaiseButtonStatusEvent
        MyBase.RaiseButtonStatusChanged(Me._TenderedButtonStatusEventArgs)
    End Sub
    ''' <summary>
    ''' Stores the requested button states in the shared event args, then calls the parameterless
    ''' overload.
    ''' </summary>
    Protected Sub RaiseButtonStatusEvent(DoneButtonEnabled As Boolean,
                                         CancelButtonEnabled As Boolean)
        Me._TenderedButtonStatusEventArgs.DoneButtonEnabled = DoneButtonEnabled
        Me._TenderedButtonStatusEventArgs.CancelButtonEnabled = CancelButtonEnabled
        Me.RaiseButtonStatusEvent()
    End Sub

#Region "Get Authorisation"

    Private WithEvents _GPEProtocol As GPEProtocol = Nothing

    Private Sub _GPEProtocol_Progress(StatusType As CommonEnumsAndConstants.enumLogType, strMessage As String) Handles _GPEProtocol.Progress
        MyBase.Status(strMessage) = If(StatusType = CommonEnumsAndConstants.enumLogType.Error,
                                       ucTenderedGetAuthorisation.enumAuthorisationStatus.Error_Getting_Authorisation,
                                       ucTenderedGetAuthorisation.enumAuthorisationStatus.Getting_Authorisation)
    End Sub

    Protected Overrides Sub OnCancel()
        ' Do Nothing
    End Sub

    ''' <summary>
    ''' Sends the amount and cashback to the terminal and waits for its reply. On acceptance the
    ''' panel locks. On any failure the fields unlock and the status returns to ready after a pause.
    ''' </summary>
    Protected Overrides Sub OnGetAuthorisation()
        ' Indicate, as signal, that the Authorisation failed...
        Dim bAuthorisationFailed As Boolean = False

        ' Define the Plugin to acquire the Config from the database
        Me._GPEProtocol = New GPEProtocol
        Dim voPi As GpeCardPaymentPlugin = Nothing

        ' Get an Authorisation from the Card Terminal
        ' - In this case, via TCP/IP
        ' Use a Try-Catch-Finally Block to Retrieve the Authorisation, and catch any eventual exceptions
        Dim voGPEMessage As GPEMessage
        Try
            MyBase.Status(Nothing) = ucTenderedGetAuthorisation.enumAuthorisationStatus.Getting_Authorisation
            ' Control.Invoke runs the change on the thread that owns the text box.
            Me.txtTenderedAmount.Invoke(Sub()
                                            Me.txtTenderedAmount.Enabled = False
                                        End Sub)
            Me.txtCashback.Invoke(Sub()
                                      Me.txtCashback.Enabled = False
                                  End Sub)

            ' Load the Default Card Terminal to be used for this control...
            ' - the Card Terminal Name or IP is loaded into the property CardTerminalNameOrIP
            voPi = DirectCast(Me.TenderedOption, GpeCardPaymentPlugin)
            voPi.GetSettings()
            ' The terminal address is checked before any connection is attempted.
            If voPi._Settings.CardTerminalNameOrIP.IsNullOrEmpty() Then
                Throw New myAppException("Card Terminal Name or IP not set!")
            End If
            ' - Setup Values from GPE Plugin Settings
            With Me._GPEProtocol
                .CardTerminalNameOrIP = voPi._Settings.CardTerminalNameOrIP
                .CardTerminalListeningPort = voPi._Settings.CardTerminalPortNumber
                ' Settings and the protocol both hold timeouts in seconds.
                .ReceiveTimeout = voPi._Settings.ClientReceiveTimeout
                .SendTimeout = voPi._Settings.ClientSendTimeout
                ' - Setup Values from GPE Plugin Control
                .TenderedAmount = CDec(Me.txtTenderedAmount.Text)
                .CashbackAmount = CDec(Me.txtCashback.Text)
            End With

            ' Get an Authorisation from the Card Terminal
            bAuthorisationFailed = Not Me._GPEProtocol.GetAuthorisation(Me.Returns)

            If Not bAuthorisationFailed Then
                ' If legitimate Authorisation, then we were Successful...
                voGPEMessage = (From voHM As GPEMessage In Me._GPEProtocol.GPEMessageList Where voHM.MessageType = enumGPEMessageType.Received Select voHM).Last
                If voGPEMessage.Response = enumResponse.Accepted Then
                    Me.txtTenderedAmount.Invoke(Sub()
                                                    Dim vdTenderedAmount As Decimal = 0D
                                                    If Not Decimal.TryParse(Me.txtTenderedAmount.Text, vdTenderedAmount) Then
                                                        vdTenderedAmount = 0D
                                                    End If

                                                    Dim vdCashbackAmount As Decimal = 0D
                                                    If Not Decimal.TryParse(Me.txtCashback.Text, vdCashbackAmount) Then
                                                        vdCashbackAmount = 0D
                                                    End If

                                                    ' The stored amount is the sale plus cashback, so
                                                    ' the receipt shows the full card charge: 50.00 plus
                                                    ' 20.00 cashback gives 70.00. Text that does not
                                                    ' parse counts as zero.
                                                    Me.TenderedAmount = vdTenderedAmount + vdCashbackAmount
                                                End Sub)
                    ' IsNew is cleared before the button event, so Done becomes enabled and Cancel
                    ' disabled.
                    Me.IsNew = False
                    Me.IsLocked = True
                    MyBase.Status(Nothing) = ucTenderedGetAuthorisation.enumAuthorisationStatus.Got_Authorisation
                    RaiseButtonStatusEventIsNew()
                Else
                    ' The terminal's R field is quoted in the status and the error dialog.
                    Throw New myAppException(String.Format("Rejected ({0})", voGPEMessage.DataFields("R"c)))
                End If
            Else
                ' Otherwise, the Authorisation was not obtained due to some reason...
                Throw New myAppException("Declined!")
            End If
        Catch eMy As myAppException
            ' Setting the flag here makes the Finally block unlock the fields.
            bAuthorisationFailed = True
            MyBase.Status(eMy.Message) = ucTenderedGetAuthorisation.enumAuthorisationStatus.Error_Getting_Authorisation
            LogError(eMy, Nothing, 701)
            ' Flag for informative exception
            ErrorMsg(eMy.Message, "", Nothing, DialogueIcon.Error)
        Catch eX As Exception
            bAuthorisationFailed = True
            MyBase.Status(eX.Message) = ucTenderedGetAuthorisation.enumAuthorisationStatus.Error_Getting_Authorisation
            LogError(eX, Nothing, 701)
            ' Flag for informative exception
            ErrorMsg(FormatWith("Application {0} captured an exception while" & Environment.NewLine &
                                "getting an authorisation from the Card Terminal!", oApp.AppName), "", Nothing, DialogueIcon.Error)
            ' The raw exception text is shown only in debug mode or to dealer users. Only debug
            ' mode breaks into the debugger.
            If DebugMode() OrElse oApp.UserInfo.IsDealer Then
                ErrorMsg(eX.Message, "", Nothing, DialogueIcon.Error)
                If DebugMode() Then
                    System.Diagnostics.Debugger.Break()
                End If
            End If
        Finally
            ' Log All Sent and Received Messages
            Dim vsLogText As String =
                    String.Join(String.Concat(Environment.NewLine, Environment.NewLine),
                                (From voHM As GPEMessage In Me._GPEProtocol.GPEMessageList Select voHM.GetDescription()).ToArray())
            ' This runs on success and on failure, so every message exchanged is logged under the
            ' plugin name and version. Event ID 701 matches the error logging.
            Call WriteInfoToEventLog(String.Concat(String.Format("{0}, Version: {1}", voPi.AboutFullName, voPi.AboutVersion), Replicate(Environment.NewLine, 2), vsLogText), 701)

            ' Should the Authorisation have failed...
            If bAuthorisationFailed Then
                ' ...set the Locked flag to False
                Me.IsLocked = False
                ' and make sure the TenderedAmount and Cashback are Enabled to be edited!
                Me.txtTenderedAmount.Invoke(Sub()
                                                Me.txtTenderedAmount.Enabled = True
                                            End Sub)
                Me.txtCashback.Invoke(Sub()
                                          Me.txtCashback.Enabled = True
                                      End Sub)

                ' Wait for 3 seconds
                Thread.Sleep(3000)
                ' ... and Set the status to Ready to Get Authorisation
                MyBase.Status(Nothing) = ucTenderedGetAuthorisation.enumAuthorisationStatus.Ready_To_GetAuthorisation
            End If
            ' Set the Cancel Button Enabled state based on the IsNew and Locked flags
            Me.RaiseButtonStatusEventIsNew()
        End Try
    End Sub

    Private Function IsConnected(oClient As TcpClient) As Boolean
        If Not oClient.Connected Then Return False
        ' A socket that polls readable with no bytes available has been closed by the far end.
        ' Connected alone only reflects the last operation.
        If oClient.Client.Poll(1, SelectMode.SelectRead) AndAlso oClient.Available = 0 Then Return False
        Return True
    End Function
#End Region
#Region "Get Reversal"
    ''' <summary>
    ''' Reverses the transaction held in _GPEProtocol from the last authorisation. The settings are
    ''' re-read only to check the terminal name. Address and timeouts stay as set during that
    ''' authorisation.
    ''' </summary>
    Protected Overrides Sub OnGetReversal()
        ' Indicate, as signal, that the Reversal failed...
        Dim bReversalFailed As Boolean = False

        ' Check if Authorisation EVER failed...
        If Me._GPEProtocol Is Nothing Then
            ' This is thrown before the Try block, so it reaches the caller instead of being shown
            ' here.
            Throw New Exception("Cannot locate the previous transaction TypeOf reverse!")
        End If

        ' Define the Plugin to acquire the Config from the database
        Dim voPi As GpeCardPaymentPlugin = Nothing

        ' Get a Reversal from the Card Terminal
        ' - In this case, via TCP/IP
        ' Use a Try-Catch-Finally Block to Retrieve the Reversal, and catch any eventual exceptions
        Dim voGPEMessage As GPEMessage
        Try
            MyBase.Status(Nothing) = ucTenderedGetAuthorisation.enumAuthorisationStatus.Getting_Authorisation
            Me.txtTenderedAmount.Invoke(Sub()
                                            Me.txtTenderedAmount.Enabled = False
                                        End Sub)
            Me.txtCashback.Invoke(Sub()
                                      Me.txtCashback.Enabled = False
                                  End Sub)

            ' Load the Default Card Terminal to be used for this control...
            ' - the Card Terminal Name or IP is loaded into the property CardTerminalNameOrIP
            voPi = DirectCast(Me.TenderedOption, GpeCardPaymentPlugin)
            voPi.GetSettings()

            If voPi._Settings.CardTerminalNameOrIP.IsNullOrEmpty() Then
                Throw New myAppException("Card Terminal Name or IP not set!")
            End If

            ' Get a Reversal from the Card Terminal
            bReversalFailed = Not Me._GPEProtocol.GetReversal()
            If Not bReversalFailed Then
                ' If legitimate Reversal, then we were Successful...
                voGPEMessage = (From voHM As GPEMessage In Me._GPEProtocol.GPEMessageList Where voHM.MessageType = enumGPEMessageType.Received Select voHM).Last
                If voGPEMessage.Response = enumResponse.Accepted Then
                    Me.txtTenderedAmount.Invoke(Sub()
                                                    ' Tendered amount returns to zero and IsNew to True,
                                                    ' so Cancel is enabled and Done disabled again.
                                                    Me.TenderedAmount = 0D
                                                End Sub)
                    Me.IsNew = True
                    Me.IsLocked = False
                    MyBase.Status(Nothing) = ucTenderedGetAuthorisation.enumAuthorisationStatus.Ready_To_GetAuthorisation
                Else
                    Throw New myAppException(String.Format("Rejected ({0})", voGPEMessage.DataFields("R"c)))
                End If
            Else
                ' Otherwise, the Reversal was not obtained due to some reason...
                Throw New myAppException("API Error!")
            End If
        Catch eMy As myAppException
            bReversalFailed = True
            MyBase.Status(eMy.Message) = ucTenderedGetAuthorisation.enumAuthorisationStatus.Error_Getting_Authorisation
            LogError(eMy, Nothing, 701)
            ' Flag for informative exception
            ErrorMsg(eMy.Message, "", Nothing, DialogueIcon.Error)
        Catch eX As Exception
            bReversalFailed = True
            MyBase.Status(eX.Message) = ucTenderedGetAuthorisation.enumAuthorisationStatus.Error_Getting_Authorisation
            LogError(eX, Nothing, 701)
            ' Flag for informative exception
            ErrorMsg(FormatWith("Application {0} captured an exception while" & Environment.NewLine &
                                "getting an authorisation from the Card Terminal!", oApp.AppName), "", Nothing, DialogueIcon.Error)
            If DebugMode() OrElse oApp.UserInfo.IsDealer Then
                ErrorMsg(eX.Message, "", Nothing, DialogueIcon.Error)
                If DebugMode() Then
                    System.Diagnostics.Debugger.Break()
                End If
            End If
        Finally
            ' Log All Sent/Received Messages
            Dim vsLogText As String =
                    String.Join(String.Concat(Environment.NewLine, Environment.NewLine),
                                (From voHM As GPEMessage In Me._GPEProtocol.GPEMessageList Select voHM.GetDescription()).ToArray())
            Call WriteInfoToEventLog(String.Concat(String.Format("{0}, Version: {1}", voPi.AboutFullName, voPi.AboutVersion), Replicate(Environment.NewLine, 2), vsLogText), 701)

            ' Should the Reversal have Succeeded...
            If Not bReversalFailed Then
                Me.txtTenderedAmount.Invoke(Sub()
                                                Me.txtTenderedAmount.Enabled = True
                                            End Sub)
                Me.txtCashback.Invoke(Sub()
                                          Me.txtCashback.Enabled = True
                                      End Sub)
            Else
                ' Wait for 3 seconds
                Thread.Sleep(3000)
                ' ... and Set the status to Ready to Get Authorisation
                MyBase.Status(Nothing) = ucTenderedGetAuthorisation.enumAuthorisationStatus.Ready_To_GetAuthorisation
            End If
            ' Set the Cancel Button Enabled state based on the IsNew and Locked flags
            Me.RaiseButtonStatusEventIsNew()
        End Try
    End Sub
#End Region
#Region "Snapshot"
    ''' <summary>
    ''' The snapshot methods are no-ops. A completed card transaction is undone only by a reversal,
    ''' never by restoring state.
    ''' </summary>
    Public Overrides Sub TakeSnapshot()
        ' Do NOTHING!
        ' i.e. we cannot undo a SALE once it's been saved...
    End Sub

    Public Overrides Sub ClearSnapshot()
        ' Do NOTHING!
        ' i.e. we cannot undo a SALE once it's been saved...
    End Sub

    Public Overrides Sub RestoreSnapshot()
        ' Do NOTHING!
        ' i.e. we cannot undo a SALE once it's been saved...
    End Sub
#End Region
#Region "IInsertableCashDrawerUserControl"
    Private Sub uc_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' WARNING: Ignore If called from the Designer!
        If oApp Is Nothing Then
            Return
        End If

        ' Put the image from the control to the Picture Box
        Me.PictureBox1.Image = Me.TenderedOption.ButtonImage

        ' Put the Description code in the Description Label
        Me.lblDescription.Text = DirectCast(Me.TenderedOption, J2BasePI.iJ2BasePI).AboutDescription

        ' Set the Default Cash amount to the cash short amount
        ' unless we've got an amount defined
        Try
            ' A disabled amount box means an authorisation is under way or held, so its value is
            ' kept.
            If Not Me.txtTenderedAmount.Enabled Then
                ' DO NOT CHANGE
            ElseIf CDec(Me.txtTenderedAmount.Text) = 0 Then
                Me.txtTenderedAmount.Text = Me.ShortAmount
            End If
        Catch ex As Exception
            ' just ignore...
        End Try

        ' Set the status of the Done and Cancel buttons
        Me.RaiseButtonStatusEventIsNew()
    End Sub
#End Region
#Region "Dependencies"
    Private Sub SetReturnsDependentControls()
        ' WARNING: Ignore If called from the Designer!
        If oApp Is Nothing Then
            Return
        End If
        Me.btnGetAuthorisation.Text = If(Me.Returns, "Get Refund", "Get Authorisation")
        Me.lblAmount.Text = If(Me.Returns, "Refund", "Amount")
        Me.SetCashback()
    End Sub

    Private Sub SetCashback()
        Dim oPlugin As GpeCardPaymentPlugin = DirectCast(Me.TenderedOption, GpeCardPaymentPlugin)
        oPlugin.GetSettings()
        ' Cashback is offered only when the settings allow it and never on refunds.
        Me.txtCashback.Visible = oPlugin._Settings.CashbackAvailable AndAlso (Not Me.Returns)
        Me.lblCashback.Visible = oPlugin._Settings.CashbackAvailable AndAlso (Not Me.Returns)
    End Sub

#End Region

End Class
