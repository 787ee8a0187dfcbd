' Stand-in for the host program's tender plug-in interfaces and base panel (namespace IBSPI):
' only the members that the plug-in calls, implements or overrides.
Imports System.Threading

Namespace IBSPI

    Public Interface IIBSPI
        ReadOnly Property Name As String
        ReadOnly Property ButtonImage As Image
        ReadOnly Property ButtonText As String
    End Interface

    Public Interface ITenderedOption
        Inherits IIBSPI
        Function NewTenderedUserControl() As ITenderedOptionControl
        ReadOnly Property Order As Short
    End Interface

    Public Interface ITenderedOptionControl
        Delegate Sub TenderedAmountChangedEventHandler(sender As Object, e As EventArgs)
        Event TenderedAmountChanged As TenderedAmountChangedEventHandler
        Property DecimalPlaces As Int16
        Property IsNew As Boolean
        Property TenderedOption As ITenderedOption
        Property IsLocked As Boolean
        Property Description As String
        Property PaymentType As TenderedPaymentBreakdown.enumPaymentType
        Property EditableTenderedAmount As Boolean
        Property CurrencyCode As String
        Property CurrencySDSign As String
        Property CurrencySign As String
        Property ExchangeRate As Decimal
        Property Returns As Boolean
        Property ShortAmount As Decimal
        Property TenderedAmount As Decimal
        Function SlipPrinterTenderedText(PrinterCharactersPerLine As Integer) As String
        Function GetTenderedPaymentBreakdownList() As List(Of TenderedPaymentBreakdown)
        Sub RaiseButtonStatusEvent()
    End Interface

    ''' <summary>One line of the receipt's payment breakdown.</summary>
    Public Class TenderedPaymentBreakdown
        Public Enum enumPaymentType
            Card = 2
        End Enum

        Public Property PaymentAmount As Decimal
        Public Property PaymentType As enumPaymentType
        Public Property PaymentSubType As String
        Public Property PaymentExtraData As String
        Public Property PaymentDescription As String
    End Class

    ''' <summary>Tells the host which of its Done and Cancel buttons to enable.</summary>
    Public Class TenderedButtonStatusEventArgs
        Inherits EventArgs
        Public Property DoneButtonEnabled As Boolean
        Public Property CancelButtonEnabled As Boolean
    End Class

    ''' <summary>
    ''' Base panel of a tender that asks an outside party for authorisation: the button runs
    ''' OnGetAuthorisation on a worker thread and the status line shows how it goes.
    ''' </summary>
    Public Class ucTenderedGetAuthorisation
        Inherits UserControl

        Public Enum enumAuthorisationStatus
            Ready_To_GetAuthorisation = 1
            Getting_Authorisation = 2
            Got_Authorisation = 3
            Error_Getting_Authorisation = 9
        End Enum

        Public WithEvents btnGetAuthorisation As New Button With {.Name = "btnGetAuthorisation", .Text = "Get Authorisation", .Dock = DockStyle.Bottom, .Height = 30}
        Private ReadOnly lblStatus As New Label With {.Name = "lblStatus", .Text = "Ready", .Dock = DockStyle.Bottom, .Height = 40}

        ''' <summary>Raised, on the panel's own thread, when Done or Cancel should change.</summary>
        Public Event ButtonStatusChanged(sender As Object, e As TenderedButtonStatusEventArgs)

        Public Sub New()
            Controls.Add(lblStatus)
            Controls.Add(btnGetAuthorisation)
        End Sub

        ''' <summary>Shows the status, with the message or else the status's own text, from any thread.</summary>
        Protected WriteOnly Property Status(message As String) As enumAuthorisationStatus
            Set(value As enumAuthorisationStatus)
                OnUIThread(Sub()
                               lblStatus.Text = If(String.IsNullOrEmpty(message), value.ToString.Replace("_", " "), message)
                               btnGetAuthorisation.Enabled = (value = enumAuthorisationStatus.Ready_To_GetAuthorisation)
                           End Sub)
            End Set
        End Property

        Protected Sub RaiseButtonStatusChanged(e As TenderedButtonStatusEventArgs)
            OnUIThread(Sub() RaiseEvent ButtonStatusChanged(Me, e))
        End Sub

        Private Sub OnUIThread(action As Action)
            If InvokeRequired Then Invoke(action) Else action()
        End Sub

        Private Sub btnGetAuthorisation_Click(sender As Object, e As EventArgs) Handles btnGetAuthorisation.Click
            RunOnWorker(AddressOf OnGetAuthorisation)
        End Sub

        ''' <summary>The host voids the tender: OnGetReversal runs on a worker thread.</summary>
        Public Sub GetReversal()
            RunOnWorker(AddressOf OnGetReversal)
        End Sub

        ''' <summary>The host cancels the tender.</summary>
        Public Sub Cancel()
            OnCancel()
        End Sub

        Private Sub RunOnWorker(work As Action)
            Dim worker As New Thread(Sub()
                                         Try
                                             work()
                                         Catch ex As Exception
                                             Status(ex.Message) = enumAuthorisationStatus.Error_Getting_Authorisation
                                         End Try
                                     End Sub) With {.IsBackground = True}
            worker.Start()
        End Sub

        Protected Overridable Sub OnGetAuthorisation()
        End Sub
        Protected Overridable Sub OnGetReversal()
        End Sub
        Protected Overridable Sub OnCancel()
        End Sub
        Public Overridable Sub TakeSnapshot()
        End Sub
        Public Overridable Sub ClearSnapshot()
        End Sub
        Public Overridable Sub RestoreSnapshot()
        End Sub
    End Class

End Namespace
