' Stand-in for the host program's plug-in interfaces (namespace J2BasePI): only the members that
' the plug-in calls or implements.
Imports System.ComponentModel

Namespace J2BasePI

    Namespace App_Library
        Public Enum enumPluginSettingsType
            Hardware = 1
        End Enum
    End Namespace

    Public Interface iJ2BasePI
        Sub PluginInitialized()
        ReadOnly Property SortOrder As Byte
        ReadOnly Property Enabled As Boolean
        ReadOnly Property AboutAuthor As String
        ReadOnly Property AboutCopyright As String
        ReadOnly Property AboutDescription As String
        ReadOnly Property AboutFullName As String
        ReadOnly Property AboutDate As Date
        ReadOnly Property AboutVersion As Version
        ReadOnly Property DLLFile As String
        ReadOnly Property ContextMenuStrip As ContextMenuStrip
        ReadOnly Property ToolTipText As String
        ReadOnly Property UID As Guid
        ReadOnly Property Logo As Image
    End Interface

    Public Interface iJ2BaseSettingsPI
        Inherits iJ2BasePI
        Event SettingsAction(plugin As iJ2BasePI, e As PluginSettingsEventArgs)
        Event PropertyGridSettings(propertyGrid As Object, e As CancelEventArgs)
        Sub EditSettings()
        Property enuSettingsType As App_Library.enumPluginSettingsType
        Property GetSuffixName As String
    End Interface

    ''' <summary>Marks a plug-in that offers a user control to the host.</summary>
    Public Interface iUserControl
    End Interface

    ''' <summary>
    ''' Asks the host to get, save or deserialise a named setting; SettingValue carries the XML.
    ''' </summary>
    Public Class PluginSettingsEventArgs
        Inherits EventArgs

        Public Enum enumSettingAction
            GetSetting = 1
            SaveSetting = 2
            Deserialise = 3
        End Enum

        Public Property SettingAction As enumSettingAction
        Public Property Plugin As iJ2BasePI
        Public Property SettingName As String
        Public Property SettingValue As String
    End Class

End Namespace
