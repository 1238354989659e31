Imports WebSockets.Common
Imports WebSockets.Server
Imports WebSockets.Server.Http

''' <summary>
''' Makes the stand-in's service for each connection: a viewer's websocket on the channel "simon";
''' anything else is a bad request.
''' </summary>
Public Class HostServiceFactory
    Implements IServiceFactory

    Private ReadOnly _Host As HostStandIn
    Private ReadOnly _Logger As IWebSocketLogger

    Public Sub New(host As HostStandIn, logger As IWebSocketLogger)
        _Host = host
        _Logger = logger
    End Sub

    Public Function CreateInstance(connectionDetails As ConnectionDetails) As IService Implements IServiceFactory.CreateInstance
        If connectionDetails.ConnectionType = ConnectionType.WebSocket AndAlso connectionDetails.Path = "/simon" Then
            Return New HostWebSocketService(connectionDetails, _Host, _Logger)
        End If
        Return New BadRequestService(connectionDetails.Stream, connectionDetails.Header, _Logger)
    End Function

End Class

''' <summary>
''' The host's end of a viewer's direct websocket. The library's SimonWebSocketService hands each
''' message to WebSocketService.MyReceived; this one also tells the stand-in when it ends.
''' </summary>
Public Class HostWebSocketService
    Inherits SimonWebSocketService

    Private ReadOnly _Host As HostStandIn

    Public Sub New(connectionDetails As ConnectionDetails, host As HostStandIn, logger As IWebSocketLogger)
        MyBase.New(connectionDetails.Stream, connectionDetails.TcpClient, connectionDetails.Header, logger)
        _Host = host
        host.AddViewer(Me)
    End Sub

    Public Overrides Sub Dispose()
        _Host.RemoveViewer(Me)
        MyBase.Dispose()
    End Sub

End Class
