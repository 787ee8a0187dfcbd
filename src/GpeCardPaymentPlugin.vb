' Registers a card-payment tender option with the host. The host reads this instance's metadata
' and display properties, and NewTenderedUserControl hands out controls linked back to it.
' Settings travel through the SettingsAction event: the plugin raises a GetSetting request for the
' "General" setting, then deserializes the XML value the host fills in. EditSettings passes a
' deserialized copy through PropertyGridSettings and, if a handler clears Cancel, raises
' SaveSetting with the reserialized XML. SortOrder and Enabled load the cache on first read, so a
' host handler must answer GetSetting before either is read.
Imports J2
Imports J2BasePI.App_Library
Imports System.ComponentModel
Imports System.Reflection

Public Class GpeCardPaymentPlugin
    Implements J2BasePI.iJ2BaseSettingsPI
    Implements IBSPI.IIBSPI
    Implements IBSPI.ITenderedOption
    Implements J2BasePI.iUserControl

    Sub PluginInitialized() Implements J2BasePI.iJ2BasePI.PluginInitialized
    End Sub

    ''' <summary>
    ''' Built lazily by the ContextMenuStrip property, so every caller gets the same menu and its
    ''' single Settings item is added only once.
    ''' </summary>
    Private _ContextMenuStrip As ContextMenuStrip = Nothing

    Public ReadOnly Property SortOrder As Byte Implements J2BasePI.iJ2BasePI.SortOrder
        Get
            ' Only the first read asks the host. Later reads reuse _Settings, including any copy
            ' that EditSettings has replaced.
            GetSettings()
            Return _Settings.SortOrder
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean Implements J2BasePI.iJ2BasePI.Enabled
        Get
            GetSettings()
            Return _Settings.Enabled
        End Get
    End Property

    Public ReadOnly Property AboutAuthor As String Implements J2BasePI.iJ2BasePI.AboutAuthor
        Get
            Return "Example Software Ltd"
        End Get
    End Property
    Public ReadOnly Property AboutCopyright As String Implements J2BasePI.iJ2BasePI.AboutCopyright
        Get
            Return "© Example Software Ltd"
        End Get
    End Property
    Public ReadOnly Property AboutDescription As String Implements J2BasePI.iJ2BasePI.AboutDescription
        Get
            Return "Card Payments: HSBC GPE"
        End Get
    End Property
    Public ReadOnly Property AboutFullName As String Implements J2BasePI.iJ2BasePI.AboutFullName
        Get
            Return "Card Payments: GP Malta"
        End Get
    End Property
    Public ReadOnly Property AboutDate As Date Implements J2BasePI.iJ2BasePI.AboutDate
        Get
            Return Assembly.GetExecutingAssembly.LastWriteTime
        End Get
    End Property
    Public ReadOnly Property AboutVersion As Version Implements J2BasePI.iJ2BasePI.AboutVersion
        Get
            Return Assembly.GetExecutingAssembly.AssemblyVersion
        End Get
    End Property
    Public ReadOnly Property DLLFile As String Implements J2BasePI.iJ2BasePI.DLLFile
        Get
            Return New IO.FileInfo(Assembly.GetExecutingAssembly.Location).FullName
        End Get
    End Property
    Public ReadOnly Property ContextMenuStrip As ContextMenuStrip Implements J2BasePI.iJ2BasePI.ContextMenuStrip
        Get
            ' The menu is built on first access. Each click on its Settings item calls
            ' EditSettings.
            If _ContextMenuStrip Is Nothing Then
                _ContextMenuStrip = New ContextMenuStrip
                _ContextMenuStrip.Items.Add("Settings", Nothing, Sub() EditSettings)
            End If
            Return _ContextMenuStrip
        End Get
    End Property
    Public ReadOnly Property ToolTipText As String Implements J2BasePI.iJ2BasePI.ToolTipText
        Get
            Return "Card Payments: GP Malta"
        End Get
    End Property
    Public ReadOnly Property UID As Guid Implements J2BasePI.iJ2BasePI.UID
        Get
            ' Parsed from a fixed literal, so every read returns the same identifier.
            Return Guid.Parse("9e82ef45-c8b0-44be-b558-96909f6b4acd")
        End Get
    End Property
    Public ReadOnly Property Logo As Image Implements J2BasePI.iJ2BasePI.Logo
        Get
            Return My.Resources.Tendered___Cards___Global_Payments
        End Get
    End Property

    ''' <summary>
    ''' A host handler answers by setting SettingValue on the args object, which this class reads
    ''' back after raising the event.
    ''' </summary>
    Public Event SettingsAction(ByVal [plugin] As J2BasePI.iJ2BasePI, ByVal e As J2BasePI.PluginSettingsEventArgs) Implements J2BasePI.iJ2BaseSettingsPI.SettingsAction
    Public Event PropertyGridSettings(ByVal propertyGrid As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements J2BasePI.iJ2BaseSettingsPI.PropertyGridSettings

    ''' <summary>
    ''' RaiseEvent runs handlers synchronously, so callers can read SettingValue from the same args
    ''' object as soon as this returns.
    ''' </summary>
    Friend Sub RaiseSettingAction(ByRef e As J2BasePI.PluginSettingsEventArgs)
        RaiseEvent SettingsAction(Me, e)
    End Sub

    Public Sub EditSettings() Implements J2BasePI.iJ2BaseSettingsPI.EditSettings
        ' Reads the stored value from the host again rather than using _Settings, so the editor
        ' starts from what the host holds.
        Dim objSettings As clsGPEPluginSettings = Nothing
        Dim objArgs As New J2BasePI.PluginSettingsEventArgs
        objArgs.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.GetSetting
        objArgs.Plugin = Me
        objArgs.SettingName = "General"
        RaiseSettingAction(objArgs)

        'Check that we got something
        If objArgs.SettingValue IsNot Nothing Then
            objSettings = clsGPEPluginSettings.DeserializeFromXML(objArgs.SettingValue)

            Dim objEValidate As New CancelEventArgs
            ' Cancel is preset to True. If no handler is attached, or a handler leaves it set,
            ' nothing is saved; only a handler that sets Cancel to False commits the edit.
            objEValidate.Cancel = True
            RaiseEvent PropertyGridSettings(objSettings, objEValidate)
            If objEValidate.Cancel = False Then
                ' The GetSetting args object is reused, so Plugin and SettingName carry over. Only
                ' the value and the action change for the save request.
                objArgs.SettingValue = objSettings.SerializeToXML
                objArgs.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.SaveSetting
                RaiseSettingAction(objArgs)
                ' The cache is replaced after the save request, so SortOrder and Enabled reflect
                ' the edited values without another host request.
                _Settings = objSettings
            End If
        End If
    End Sub

    Friend _Settings As clsGPEPluginSettings = Nothing
    ''' <summary>
    ''' Loads the "General" setting from the host once and caches it in _Settings; a save
    ''' through EditSettings replaces this copy. Throws if the host returns no value, so
    ''' SortOrder and Enabled throw too.
    ''' </summary>
    Friend Sub GetSettings()
        If _Settings Is Nothing Then
            Dim objArgs As New J2BasePI.PluginSettingsEventArgs
            objArgs.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.GetSetting
            objArgs.Plugin = Me
            objArgs.SettingName = "General"
            RaiseSettingAction(objArgs)
            If objArgs.SettingValue IsNot Nothing Then
                _Settings = clsGPEPluginSettings.DeserializeFromXML(objArgs.SettingValue)
            Else
                Throw New Exception("Could not get Settigns for this Plugin!")
            End If
        End If
    End Sub

    Public Property enuSettingsType As J2BasePI.App_Library.enumPluginSettingsType = J2BasePI.App_Library.enumPluginSettingsType.Hardware Implements J2BasePI.iJ2BaseSettingsPI.enuSettingsType

    ''' <summary>
    ''' Initialised from the computer name when the instance is created. Later renames are not
    ''' picked up unless the property is set again.
    ''' </summary>
    Public Property GetSuffixName As String = My.Computer.Name Implements J2BasePI.iJ2BaseSettingsPI.GetSuffixName

    Public ReadOnly Property Name As String Implements IBSPI.IIBSPI.Name
        Get
            Return "Card Payments: HSBC GPE"
        End Get
    End Property

    Public ReadOnly Property ButtonImage As Image Implements IBSPI.IIBSPI.ButtonImage
        Get
            Return My.Resources.Card_Terminal_GP_Malta_100x100
        End Get
    End Property

    Public ReadOnly Property ButtonText As String Implements IBSPI.IIBSPI.ButtonText
        Get
            Return "GP Malta"
        End Get
    End Property

    ''' <summary>
    ''' Each call returns a new control whose TenderedOption refers back to this plugin instance.
    ''' </summary>
    Public Function NewTenderedUserControl() As IBSPI.ITenderedOptionControl Implements IBSPI.ITenderedOption.NewTenderedUserControl
        Dim objNew = New ucCardTendered
        objNew.TenderedOption = Me
        Return objNew
    End Function

    Public ReadOnly Property Order As Short Implements IBSPI.ITenderedOption.Order
        Get
            ' A fixed value that does not depend on the SortOrder setting.
            Return 200
        End Get
    End Property
End Class
