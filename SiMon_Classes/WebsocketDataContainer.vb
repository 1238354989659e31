' Label and data string pair; the XmlElement attributes and the parameterless constructor let
' XmlSerializer write and rebuild it.
Imports System.Xml.Serialization
Public Class WebsocketDataContainer
    <XmlElement>
    Public Property Label As String
    <XmlElement>
    Public Property Data As String
    Public Sub New(label As String, data As String)
        Me.Label = label
        Me.Data = data
    End Sub
    Public Sub New()
    End Sub
End Class
