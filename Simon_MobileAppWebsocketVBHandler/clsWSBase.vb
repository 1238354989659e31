Imports WebSockets.Client

''' <summary>
''' Holds the library connection that a websocket of this part talks through. Its
''' WebSocketServiceID (the router's id of the connection) addresses the messages.
''' </summary>
Public MustInherit Class clsWSBase

    Public activeClient As WebSocketClient

End Class
