' Stand-in for the SiMon host, the monitoring server that viewers log in to. The real host (field
' devices, databases, macros) is not part of this repository and is not rebuilt here: this plain
' program answers what the client handler (Simon_MobileAppWebsocketVBHandler) sends, so that logging in and the viewer's
' requests run against a host on this machine, directly and through the router.

Imports System.Collections.Concurrent
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports Simon_MobileAppWebsocketVBHandler
Imports WebSockets.Common
Imports WebSockets.Common.Events
Imports WebSockets.Events
Imports WebSockets.Server
Imports MessageType = SiMon_Classes.clsCacheBase.WebsocketMessageType

''' <summary>
''' Listens on 127.0.0.1 for viewers (channel "simon") and can register at a router as the host of
''' its network through clsRouterLogin, and answer the viewers' LAN search (AnswerHelloRequests).
''' It answers userlogin against its user list with
''' "1|schema|tag" or "false", the init request with its data points ("datenpunkte"), images,
''' schemas ("schemas"), network ("xnsystem", tdb) and users ("user"), GetDKs with the data points,
''' REQUESTVIEWERXAMLS with the schemas, GetBinaries with the images ("bilder"), GetDKValue and
''' GetValue with the values it recorded ("d"), GETLIMITEDVALUELIST with the latest of them ("d"),
''' REQUESTVERSION with its settings' version ("d"), takes
''' PostDK/PostDKBase64 and pushes the new value to every viewer as RealTimeDK(Base64), answers
''' readDK with a push of each value, reloads on ReloadHost and then pushes "@OnStartUp" = 1, and
''' saves a password change (SHORTTIMECHANGEPW). Answers carry the request's "m", "c_id" and
''' "clientID"; collections are compressed JSON (modWebsocket.CompressString).
''' </summary>
Public Class HostStandIn
    Implements IDisposable

    Private Const OnStartUpDK As String = "@OnStartUp"

    Private ReadOnly _SettingsFile As String
    Private ReadOnly _DataKonfigs As New ConcurrentDictionary(Of String, clsDataKonfig)
    Private ReadOnly _History As New ConcurrentDictionary(Of String, ConcurrentQueue(Of clsValueDate))
    Private ReadOnly _Viewers As New ConcurrentDictionary(Of HostWebSocketService, Boolean)
    Private ReadOnly _Logger As IWebSocketLogger = New WebSocketLogger()
    Private _Settings As HostSettings
    Private _Server As WebServer
    Private _Router As IWebsocket
    Private _RouterPing As Timers.Timer
    Private _HelloListener As Sockets.UdpClient

    ''' <summary>
    ''' With a settings file, ReloadHost reads it again.
    ''' </summary>
    Public Sub New(settings As HostSettings, Optional settingsFile As String = Nothing)
        _Settings = settings
        _SettingsFile = settingsFile
        LoadDataKonfigs()
    End Sub

    Public Sub Start()
        AddHandler WebSocketService.MyReceived, AddressOf Service_MyReceived
        _Server = New WebServer(New HostServiceFactory(Me, _Logger), _Logger)
        _Server.Listen(IPAddress.Loopback, _Settings.Port)
    End Sub

    ''' <summary>
    ''' Connects to the router as the host of the settings' network. Viewers of that network then
    ''' reach this host through the router, which forwards by clientID.
    ''' </summary>
    Public Async Function RegisterAtRouterAsync(Optional timeoutInMs As Integer = 10000) As Task(Of Boolean)
        Dim login As New clsRouterLogin(_Settings.RouterUrl, _Settings.RouterPort, "router", _Settings.Network, timeoutInMs)
        Dim result = Await login.TryConnect()
        If Not result.WasSuccessful Then Return False
        _Router = result.ResultingSocket
        AddHandler _Router.TextReceived, AddressOf Router_TextReceived
        ' The router drops a connection that is idle for five minutes.
        _RouterPing = New Timers.Timer(60000)
        AddHandler _RouterPing.Elapsed, Sub() _Router.SendWebSocket(NewMessage("hostrouterpingreq", "", ""))
        _RouterPing.Start()
        Return True
    End Function

    ''' <summary>
    ''' Answers the viewers' Find connections: a "@requesthello" to UDP port 18977 gets this host's
    ''' "@hello" on port 18978 of its sender, both encrypted with the viewers' key
    ''' (clsCacheBase.AES_Pass/AES_Salt). False when the port is taken.
    ''' </summary>
    Public Function AnswerHelloRequests() As Boolean
        Dim crypt As New CryptoLib.CryptWithSalt(clsCacheBase.AES_Pass, clsCacheBase.AES_Salt)
        Try
            _HelloListener = New Sockets.UdpClient(New IPEndPoint(IPAddress.Any, 18977))
        Catch ex As Sockets.SocketException
            _Logger.Error(ex)
            Return False
        End Try
        Task.Run(Async Function()
                     While True
                         Try
                             Dim received = Await _HelloListener.ReceiveAsync()
                             ' "name|type|@requesthello|SiMon"
                             Dim parts = crypt.Decrypt(Text.Encoding.ASCII.GetString(received.Buffer)).Split("|"c)
                             If parts.Length > 2 AndAlso parts(2) = "@requesthello" Then
                                 modNetwork.SendUDP(Environment.MachineName, clsSiMonInstanz.InstanzTyp._Host, received.RemoteEndPoint.Address, 18978,
                                                    New List(Of String) From {"@hello"}, crypt)
                             End If
                         Catch ex As ObjectDisposedException
                             Return
                         Catch ex As Exception
                             _Logger.Error(ex)
                         End Try
                     End While
                 End Function)
        Return True
    End Function

    Friend Sub AddViewer(viewer As HostWebSocketService)
        _Viewers.TryAdd(viewer, True)
    End Sub

    Friend Sub RemoveViewer(viewer As HostWebSocketService)
        _Viewers.TryRemove(viewer, Nothing)
    End Sub

    Private Sub Service_MyReceived(sender As Object, e As TextEventArgs)
        Dim viewer = TryCast(e.Data(2), HostWebSocketService)
        If viewer Is Nothing OrElse Not _Viewers.ContainsKey(viewer) Then Return
        Handle(CType(e.Data(1), JObject), Sub(answer) viewer.Send(answer.ToString(Formatting.None), False))
    End Sub

    Private Sub Router_TextReceived(sender As Object, e As TextFrameEventArgs)
        Handle(JObject.Parse(e.Text), Sub(answer) _Router.SendWebSocket(answer))
    End Sub

    Private Shared Function NewMessage(method As String, clientID As String, callbackID As String) As JObject
        Return SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(clientID, method, "", callbackID, allowNoReceiver:=True)
    End Function

    Private Shared Function IsMessage(method As String, type As MessageType) As Boolean
        Return String.Equals(method, type.GetEnumDescription(), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub Handle(request As JObject, reply As Action(Of JObject))
        Dim method = request.Value(Of String)("m")
        Dim value = request.Value(Of String)("value")
        Dim clientID = request.Value(Of String)("clientID")
        Dim answer = NewMessage(method, clientID, request.Value(Of String)("c_id"))

        If String.Equals(method, "userlogin", StringComparison.OrdinalIgnoreCase) Then
            Dim user = FindUser(request.Value(Of String)("username"))
            answer("d") = If(user IsNot Nothing AndAlso user.Password = request.Value(Of String)("passwort"),
                             $"1|{user.StartupSchema}|{user.XamlTag}", "false")
        ElseIf IsMessage(method, MessageType.REQUESTVIEWERINIT) Then
            answer("datenpunkte") = Compress(_DataKonfigs.Values)
            answer("bilder") = Compress(_Settings.Images.Select(Function(x) New clsBilder With {.ID = x.ID, .Orgname = x.Orgname}))
            answer("schemas") = Compress(_Settings.Schemas)
            answer("xnsystem") = Compress({New clsXNSystem With {.ID = 1, .BEZ = "tdb", .WERTTEXT = _Settings.Network}})
            answer("user") = Compress(_Settings.Users.Select(Function(x, i) New clsUser With {.ID = i + 1, .Benutzername = x.Username}))
        ElseIf IsMessage(method, MessageType.REQUESTVIEWERXAMLS) Then
            answer("schemas") = Compress(_Settings.Schemas)
        ElseIf IsMessage(method, MessageType.GetDKs) Then
            answer("datenpunkte") = Compress(_DataKonfigs.Values)
        ElseIf IsMessage(method, MessageType.GetBinaries) Then
            Dim ids = value.Split("|"c)
            answer("bilder") = Compress(_Settings.Images.Where(Function(x) ids.Contains(x.ID.ToString())))
        ElseIf IsMessage(method, MessageType.GetDKValue) OrElse IsMessage(method, MessageType.GetValue) Then
            ' "dk|from|to", dates as the websocket writes them
            Dim parts = value.Split("|"c)
            Dim fromDate = parts(1).FromWebsocketToDateTime(Date.MinValue).Value
            Dim toDate = parts(2).FromWebsocketToDateTime(Date.MaxValue).Value
            answer("d") = Compress(Recorded(parts(0)).Where(Function(x) x.Datum >= fromDate AndAlso x.Datum <= toDate))
        ElseIf IsMessage(method, MessageType.GETLIMITEDVALUELIST) Then
            ' "dk|count": the latest recorded values, newest first
            Dim parts = value.Split("|"c)
            answer("d") = Compress(Recorded(parts(0)).Reverse().Take(CInt(parts(1))).Select(Function(x) New clsWertMig With {.Wert = x.WertAsString, .Datum = x.Datum}))
        ElseIf IsMessage(method, MessageType.REQUESTVERSION) Then
            answer("d") = _Settings.Version
        ElseIf IsMessage(method, MessageType.PostDK) Then
            ' "dk|value" or "dk|value|time"
            Dim parts = request.Value(Of String)("d").Split("|"c)
            SetValue(parts(0), parts(1), If(parts.Length > 2, parts(2).FromWebsocketToDateTime(), Nothing))
            Return
        ElseIf String.Equals(method, "PostDKBase64", StringComparison.OrdinalIgnoreCase) Then
            SetValue(request.Value(Of String)("dk"), SiMonWebSocketJObjectHelpers.FromBase64(request.Value(Of String)("d")), request.Value(Of Date?)("dt"))
            Return
        ElseIf IsMessage(method, MessageType.readDK) Then
            For Each dk In _DataKonfigs.Values
                reply(RealTimeDK(dk, clientID))
            Next
            Return
        ElseIf IsMessage(method, MessageType.ReloadHost) Then
            If _SettingsFile IsNot Nothing Then _Settings = HostSettings.Load(_SettingsFile)
            LoadDataKonfigs()
            SetValue(OnStartUpDK, "1", Nothing)
            Return
        ElseIf IsMessage(method, MessageType.SHORTTIMECHANGEPW) Then
            ' "user|simonsplit|password"
            Dim parts = value.Split({"|simonsplit|"}, StringSplitOptions.None)
            Dim user = FindUser(parts(0))
            If user IsNot Nothing Then user.Password = parts(1)
            answer("d") = If(user IsNot Nothing, "1", "false")
        Else
            Return
        End If
        reply(answer)
    End Sub

    Private Function Recorded(sName As String) As IEnumerable(Of clsValueDate)
        Dim history As ConcurrentQueue(Of clsValueDate) = Nothing
        _History.TryGetValue(sName, history)
        Return If(history, Enumerable.Empty(Of clsValueDate)())
    End Function

    Private Function FindUser(username As String) As HostUser
        Return _Settings.Users.FirstOrDefault(Function(x) String.Equals(x.Username, username, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Takes the value of a known data point, records it for diagram requests and pushes it to every
    ''' viewer. Unknown names are dropped.
    ''' </summary>
    Private Sub SetValue(sName As String, value As String, time As Date?)
        Dim dk As clsDataKonfig = Nothing
        If sName Is Nothing OrElse Not _DataKonfigs.TryGetValue(sName, dk) Then Return
        dk.LastValue = value
        dk.lastvalueupdate = If(time, Date.Now)
        _History.GetOrAdd(sName, Function(x) New ConcurrentQueue(Of clsValueDate)).Enqueue(New clsValueDate With {
            .refID = dk.ID, .DataType = dk.valuetyp, .Datum = dk.lastvalueupdate, .WertAsString = dk.SerialisationLastValue,
            .WertNumeric = dk.lastvaluenumeric, .WertInt = dk.lastvalueint, .WertBool = dk.lastvaluebool,
            .WertText = dk.lastvaluetext, .WertDateTime = dk.lastvaluedatetime})

        Dim push = RealTimeDK(dk, "")
        For Each viewer In _Viewers.Keys
            viewer.Send(push.ToString(Formatting.None), False)
        Next
        ' Without a clientID the router hands it to every viewer of the network.
        _Router?.SendWebSocket(push)
    End Sub

    ''' <summary>
    ''' "dk|value"; a value holding "|" goes as RealTimeDKBase64 (the helper's swapper).
    ''' </summary>
    Private Shared Function RealTimeDK(dk As clsDataKonfig, clientID As String) As JObject
        Return SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(clientID, "RealTimeDK", $"{dk.sName}|{dk.SerialisationLastValue}", "", "d", Nothing, Nothing, True, True)
    End Function

    ''' <summary>
    ''' Each load gives new instances, so the settings keep their values.
    ''' </summary>
    Private Sub LoadDataKonfigs()
        _DataKonfigs.Clear()
        For Each dk In _Settings.DataKonfigs
            Dim copy = DeserializeJson(Of clsDataKonfig)(Serialize(dk))
            _DataKonfigs(copy.sName) = copy
        Next
    End Sub

    Private Shared Function Compress(Of T)(items As IEnumerable(Of T)) As String
        Return modWebsocket.CompressString(Serialize(items.ToList()))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler WebSocketService.MyReceived, AddressOf Service_MyReceived
        _Server?.Dispose()
        For Each viewer In _Viewers.Keys
            viewer.Dispose()
        Next
        _RouterPing?.Dispose()
        _HelloListener?.Dispose()
        _Router?.ManuallyClose()
    End Sub

End Class
