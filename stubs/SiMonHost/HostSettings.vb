Imports Newtonsoft.Json
Imports SiMon_Classes

''' <summary>
''' Settings of the host stand-in (hostsettings.json): the port it listens on, the router it
''' registers at, its version, its demo users and the data points, images and schemas it serves.
''' The data points are written as the websocket sends them (clsDataKonfig as JSON).
''' </summary>
Public Class HostSettings

    Public Property Port As Integer = 8080
    ''' <summary>
    ''' Empty: the stand-in does not register at a router.
    ''' </summary>
    Public Property RouterUrl As String = ""
    Public Property RouterPort As Integer = 80
    Public Property Network As String = ""
    ''' <summary>
    ''' The host version REQUESTVERSION answers; the viewer expects "1.0.0".
    ''' </summary>
    Public Property Version As String = ""
    Public Property Users As New List(Of HostUser)
    Public Property DataKonfigs As New List(Of clsDataKonfig)
    Public Property Images As New List(Of clsBilder)
    ''' <summary>
    ''' The viewer's screens (XAML); a user's login answer names the one it starts with.
    ''' </summary>
    Public Property Schemas As New List(Of clsSchemaXAML)

    Public Shared Function Load(file As String) As HostSettings
        Return JsonConvert.DeserializeObject(Of HostSettings)(IO.File.ReadAllText(file))
    End Function

End Class

''' <summary>
''' A user the stand-in lets log in, with the schema and XAML tag its login answer names.
''' </summary>
Public Class HostUser
    Public Property Username As String
    Public Property Password As String
    Public Property StartupSchema As String = ""
    Public Property XamlTag As String = ""
End Class
