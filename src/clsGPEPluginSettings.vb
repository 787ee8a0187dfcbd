Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The plug-in's "General" setting, stored by the host as XML and edited in its property grid.
''' </summary>
Public Class clsGPEPluginSettings

    Public Property Enabled As Boolean = True
    Public Property SortOrder As Byte = 0
    ''' <summary>Name or IP of the machine running the card terminal.</summary>
    Public Property CardTerminalNameOrIP As String = ""
    Public Property CardTerminalPortNumber As Integer = 2050
    ''' <summary>Seconds to wait for the terminal's reply.</summary>
    Public Property ClientReceiveTimeout As Integer = 120
    ''' <summary>Seconds to wait for a request to be sent.</summary>
    Public Property ClientSendTimeout As Integer = 15
    ''' <summary>Whether the card holder may ask for cashback on a sale.</summary>
    Public Property CashbackAvailable As Boolean = False

    Public Shared Function DeserializeFromXML(xml As String) As clsGPEPluginSettings
        Using reader As New StringReader(xml)
            Return DirectCast(New XmlSerializer(GetType(clsGPEPluginSettings)).Deserialize(reader), clsGPEPluginSettings)
        End Using
    End Function

    Public Function SerializeToXML() As String
        Using writer As New StringWriter
            Call New XmlSerializer(GetType(clsGPEPluginSettings)).Serialize(writer, Me)
            Return writer.ToString
        End Using
    End Function

End Class
