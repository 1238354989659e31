''' <summary>
''' Handles the messages that arrive on a socket; its Sender sends the requests.
''' </summary>
Public Interface IWebsocketHandler

    ReadOnly Property Socket As IWebsocket
    ReadOnly Property Sender As IWebsocketSender

End Interface
