' Holds the web server instance and its bind address, by default any IP on port 80.
Imports WebSockets.Server

Public Class WebserverInformation

    Public Property Server As WebServer
    Public Property IP As Net.IPAddress = Net.IPAddress.Any
    Public Property Port As Integer = 80

End Class
