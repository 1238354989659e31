Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports WebSockets.Client
Imports WebSockets.Events

''' <summary>
''' A websocket to a host (channel "simon") or to the router (channel "router"), as clsWSInitInfo
''' describes. The handshake tells the router the network and whether this side is the host.
''' InitConnection connects in the background; the socket is usable at once on a direct
''' connection, and through the router once the router has answered netAuth with this
''' connection's id.
''' </summary>
Public Class clsWSClient
    Inherits clsWSBase
    Implements IWebsocket

    Private ReadOnly _InitInfo As clsWSInitInfo
    Private _ConnectionUsable As Boolean
    Private _ConnectionInformation As enumConnectionInformation = enumConnectionInformation.NotSet

    Public Event TextReceived As EventHandler(Of TextFrameEventArgs) Implements IWebsocket.TextReceived
    Public Event ConnectionStateChanged(sender As Object, isConnected As Boolean) Implements IWebsocket.ConnectionStateChanged
    Public Event ConnectionInformationAsEnumChanged(sender As Object, e As enumConnectionInformation) Implements IWebsocket.ConnectionInformationAsEnumChanged

    Public Sub New(initInfo As clsWSInitInfo)
        _InitInfo = initInfo
    End Sub

    Public ReadOnly Property ConnectionUsable As Boolean Implements IWebsocket.ConnectionUsable
        Get
            Return _ConnectionUsable
        End Get
    End Property

    Public ReadOnly Property ConnectionInformationEnumValue As enumConnectionInformation Implements IWebsocket.ConnectionInformationEnumValue
        Get
            Return _ConnectionInformation
        End Get
    End Property

    Public Sub InitConnection() Implements IWebsocket.InitConnection
        SetConnectionInformation(If(_InitInfo.isRemoteConnection, enumConnectionInformation.TryingRouterConnection, enumConnectionInformation.TryingLocallyConnect))
        Dim client As New WebSocketClient(_InitInfo.logginObj) With {
            .Network = _InitInfo.networkname,
            .IsHost = _InitInfo.isHost,
            .AllowedNetworks = _InitInfo.AllowedCrossNetworks}
        AddHandler client.TextFrame, AddressOf Client_TextFrame
        AddHandler client.ConnectionClose, AddressOf Client_ConnectionClose
        activeClient = client
        Task.Run(Sub() Connect(client))
    End Sub

    Private Sub Connect(client As WebSocketClient)
        Try
            client.Open(_InitInfo.GetWSURL())
        Catch ex As Exception
            Trace.TraceWarning($"Websocket to {_InitInfo.GetWSURL()} failed: {ex.Message}")
            SetConnected(False, enumConnectionInformation.IsNotConnected)
            Return
        End Try
        If _InitInfo.isRemoteConnection Then
            Dim auth As New JObject()
            auth("m") = "netAuth"
            client.Send(auth.ToString(Formatting.None), False)
        Else
            SetConnected(True, enumConnectionInformation.LocallyConnected)
        End If
    End Sub

    Private Sub Client_TextFrame(sender As Object, e As TextFrameEventArgs)
        ' The client has already taken its id from the router's netAuth answer.
        If _InitInfo.isRemoteConnection AndAlso Not _ConnectionUsable AndAlso
           Not String.IsNullOrEmpty(activeClient.WebSocketServiceID) Then
            SetConnected(True, enumConnectionInformation.RouterConnected)
        End If
        RaiseEvent TextReceived(Me, e)
    End Sub

    Private Sub Client_ConnectionClose(sender As Object, e As EventArgs)
        SetConnected(False, enumConnectionInformation.IsNotConnected)
    End Sub

    Private Sub SetConnected(isConnected As Boolean, information As enumConnectionInformation)
        _ConnectionUsable = isConnected
        RaiseEvent ConnectionStateChanged(Me, isConnected)
        SetConnectionInformation(information)
    End Sub

    Private Sub SetConnectionInformation(information As enumConnectionInformation)
        _ConnectionInformation = information
        RaiseEvent ConnectionInformationAsEnumChanged(Me, information)
    End Sub

    ''' <summary>
    ''' Sends the close frame; the connection ends when the partner answers it.
    ''' </summary>
    Public Sub ManuallyClose() Implements IWebsocket.ManuallyClose
        _ConnectionUsable = False
        activeClient?.Close()
    End Sub

    ''' <summary>
    ''' Encrypted when the client has a key (WebSocketBase.Crypt).
    ''' </summary>
    Public Sub SendWebSocket(message As JObject) Implements IWebsocket.SendWebSocket
        activeClient.Send(message.ToString(Formatting.None), False)
    End Sub

    Public Function GetActiveClient() As WebSocketClient Implements IWebsocket.GetActiveClient
        Return activeClient
    End Function

    Public Function GetWSBase() As clsWSBase Implements IWebsocket.GetWSBase
        Return Me
    End Function

End Class
