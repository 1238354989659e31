Imports Newtonsoft.Json.Linq
Imports WebSockets.Client
Imports WebSockets.Events

''' <summary>
''' A websocket of a viewer or host to its partner, directly or through the router.
''' </summary>
Public Interface IWebsocket

    ''' <summary>
    ''' Every text that arrives, already decrypted.
    ''' </summary>
    Event TextReceived As EventHandler(Of TextFrameEventArgs)
    ''' <summary>
    ''' Raised when the socket becomes usable (True) or its connection ends or fails (False).
    ''' </summary>
    Event ConnectionStateChanged(sender As Object, isConnected As Boolean)
    Event ConnectionInformationAsEnumChanged(sender As Object, e As enumConnectionInformation)

    ReadOnly Property ConnectionInformationEnumValue As enumConnectionInformation
    ReadOnly Property ConnectionUsable As Boolean

    ''' <summary>
    ''' Starts connecting and returns at once; ConnectionStateChanged tells the outcome.
    ''' </summary>
    Sub InitConnection()
    Sub ManuallyClose()
    Sub SendWebSocket(message As JObject)
    Function GetActiveClient() As WebSocketClient
    Function GetWSBase() As clsWSBase

End Interface
