Imports System.Collections.Concurrent
Imports System.Threading
Imports CommunityToolkit.Mvvm.Messaging
Imports SiMon_Classes
Imports Simon_MobileAppWebsocketVBHandler
Imports MessageType = SiMon_Classes.clsCacheBase.WebsocketMessageType

''' <summary>
''' A viewer's requests after login, against the host stand-in, through Simon_MobileAppWebsocketVBHandler's sender and handler.
''' </summary>
Public Class WebsocketSenderTests

    <Fact>
    Public Async Function InitRequestAndDKRequestFillTheCache() As Task
        ' Both objects are disposed when the block ends, viewer first because the resources are
        ' nested, which cleans up the handler before the servers stop.
        Using servers As New HostStandInServers(), viewer As New Viewer(servers)
            Dim initDone As clsWebsocketRequestArgs = Nothing
            ' The handler stores the event arguments, so the test can see that the event was
            ' raised before the awaited call returned.
            AddHandler viewer.Sender.InitRequestDone, Sub(sender, e) initDone = e
            ' The trailing 5 limits how long the call waits for the host's answer.
            Assert.True(Await viewer.Sender.SendInitRequestAndWaitForAnswerAsync(CancellationToken.None, 5))
            Assert.NotNull(initDone)
            ' The init answer created three points. Ordinal sorting places "@OnStartUp" first
            ' because "@" (0x40) comes before the capital letters.
            Assert.Equal({"@OnStartUp", "Message", "Temperature"}, viewer.Cache.NewDKCacheDictionary.Keys.OrderBy(Function(x) x, StringComparer.Ordinal))
            ' The images come from the answer's "bilder" item, which OnInitRequestDone copies into
            ' CachedImages.
            Assert.Equal("logo.png", viewer.Cache.CachedImages.Single().Orgname)

            ' The cache is cleared first, so the count afterwards proves the DK request refilled
            ' it rather than leaving the init's points in place.
            viewer.Cache.NewDKCacheDictionary.Clear()
            Assert.True(viewer.Sender.RequestDKsAndWaitForAnswer(CancellationToken.None, 5))
            Assert.Equal(3, viewer.Cache.NewDKCacheDictionary.Count)

            ' A request the host leaves unanswered ends by its token and says so.
            Using cancellation As New CancellationTokenSource(300)
                ' The token source cancels after 300 ms. That cancellation ends the wait and is
                ' reported as the reason the request failed.
                Dim unanswered = Await New clsInitRequest(viewer.Socket, MessageType.REQUESTTEMPLATE, cancellation.Token).SendAndWaitForInitRequestAsync()
                Assert.Equal(clsInitRequestResultArgs.UnsuccessfulInitRequestReason.Cancelled, unanswered.UnsuccessfulReason)
            End Using
        End Using
    End Function

    <Fact>
    Public Async Function PostedValuesComeBackAsRealtimeUpdates() As Task
        Using servers As New HostStandInServers(), viewer As New Viewer(servers)
            Assert.True(Await viewer.Sender.SendInitRequestAndWaitForAnswerAsync(CancellationToken.None, 5))
            Dim temperature = viewer.Cache.NewDKCacheDictionary("Temperature")
            Dim message = viewer.Cache.NewDKCacheDictionary("Message")

            ' The host sends the posted value back as a realtimedk message. RealTimeDK then
            ' updates this same cached object, and WaitUntil polls until that happens.
            viewer.Sender.PostDKToWebsocket("Temperature", 23.25)
            HostStandInServers.WaitUntil(Function() temperature.lastvaluenumeric = 23.25)
            ' A value holding the separator goes as PostDKBase64 and comes back as RealTimeDKBase64.
            viewer.Sender.PostDKToWebsocket("Message", "a|b")
            HostStandInServers.WaitUntil(Function() message.lastvaluetext = "a|b")
        End Using
    End Function

    <Fact>
    Public Async Function DiagramDataAndImageBinariesAreAnswered() As Task
        Using servers As New HostStandInServers(), viewer As New Viewer(servers)
            Assert.True(Await viewer.Sender.SendInitRequestAndWaitForAnswerAsync(CancellationToken.None, 5))
            Dim temperature = viewer.Cache.NewDKCacheDictionary("Temperature")
            ' Each value is confirmed before the next is posted, so both are stored on the host in
            ' order.
            For Each value In {20.0, 22.0}
                viewer.Sender.PostDKToWebsocket("Temperature", value)
                HostStandInServers.WaitUntil(Function() temperature.lastvaluenumeric = value)
            Next

            ' The window reaches one minute either side of now and covers both posts. The answer
            ' comes back through the getdkvalue entry and its callback.
            Dim values = viewer.Sender.RequestDiagramDataAndWaitForResult("Temperature", Date.Now.AddMinutes(-1), Date.Now.AddMinutes(1), CancellationToken.None, 5)
            Assert.Equal({20.0, 22.0}, values.Select(Function(x) x.WertNumeric))

            ' Only the ID is set. The request writes Binary into this same list element.
            Dim images As New List(Of clsBilder) From {New clsBilder With {.ID = 7}}
            Assert.True(viewer.Sender.RequestImageBinariesAndWaitForAnswer(images, CancellationToken.None, 5))
            Assert.Equal(New Byte() {1, 2, 3}, images(0).Binary)
        End Using
    End Function

    <Fact>
    Public Async Function SaveAndReloadRequestsAreAnswered() As Task
        Using servers As New HostStandInServers(), viewer As New Viewer(servers)
            Assert.True(Await viewer.Sender.SendInitRequestAndWaitForAnswerAsync(CancellationToken.None, 5))
            ' The payload is the user and the new password, separated by the literal "simonsplit".
            ' The login check that follows confirms the change took effect.
            Assert.True(viewer.Sender.SendSaveRequestAndWaitForAnswer(MessageType.SHORTTIMECHANGEPW, "alice|simonsplit|pw-new", CancellationToken.None, 5))
            Assert.True(viewer.Sender.CheckLoginDataAndWaitForAnswer("alice", "pw-new", CancellationToken.None, 5))
            ' A change the host refuses is no save: the wait ends by its time.
            Assert.False(viewer.Sender.SendSaveRequestAndWaitForAnswer(MessageType.SHORTTIMECHANGEPW, "nobody|simonsplit|pw", CancellationToken.None, 1))

            ' The reload wait watches xNetDKOnStartUp, so it must be the cached point that the
            ' host's push updates.
            viewer.Cache.xNetDKOnStartUp = viewer.Cache.NewDKCacheDictionary("@OnStartUp")
            Dim watch = Stopwatch.StartNew()
            Assert.True(viewer.Sender.SendReloadHostRequestAndWaitUntilFinished(CancellationToken.None, 10))
            ' Finished by the host's "@OnStartUp" push, not by the waiting time.
            Assert.True(watch.Elapsed < TimeSpan.FromSeconds(5))
            ' The host's push set the start-up point to 1.
            Assert.Equal(1, viewer.Cache.xNetDKOnStartUp.lastvalueint)

            ' A reload whose end is never reported fails by its time.
            viewer.Cache.xNetDKOnStartUp = New clsDataKonfig With {.sName = "@Unreported"}
            Assert.False(viewer.Sender.SendReloadHostRequestAndWaitUntilFinished(CancellationToken.None, 1))
        End Using
    End Function

    ''' <summary>
    ''' A viewer logged in to the stand-in, with the handler and sender as a viewer program derives
    ''' them: the host's answers go to the base class's handlers and to the waiting callbacks.
    ''' </summary>
    Private NotInheritable Class Viewer
        Implements IDisposable

        ''' <summary>
        ''' Each viewer owns its own cache, which the handler and sender fill.
        ''' </summary>
        Public ReadOnly Cache As New clsCacheBase()
        Public ReadOnly Socket As IWebsocket
        Private ReadOnly _Handler As ViewerHandler

        Public Sub New(servers As HostStandInServers)
            Dim login = servers.NewLogin().TryLogin("127.0.0.1", False, "alice", "pw-alice")
            Assert.True(login.WasSuccessful)
            Socket = login.ResultingSocket
            ' A new messenger per viewer keeps messages from one test away from the others.
            _Handler = New ViewerHandler(Cache, Socket, New StrongReferenceMessenger())
        End Sub

        Public ReadOnly Property Sender As IWebsocketSender
            Get
                ' The sender is the one the handler obtained through InitWebsocketSender.
                Return _Handler.Sender
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            ' CleanUp on the handler is the only teardown the viewer does.
            _Handler.CleanUp()
        End Sub
    End Class

    ''' <summary>
    ''' Maps incoming message keys to handlers. getbinaries and getdkvalue unpack the payload item
    ''' and pass it to the waiting callback through Answer.
    ''' </summary>
    Private Class ViewerHandler
        Inherits clsWebsocketHandlerBase

        Public Sub New(cache As clsCacheBase, socket As IWebsocket, messenger As IMessenger)
            MyBase.New(cache, socket, messenger)
        End Sub

        ''' <summary>
        ''' Supplies the sender that the base class exposes as Sender, built on the base's protected
        ''' socket and messenger.
        ''' </summary>
        Protected Overrides Function InitWebsocketSender(cache As clsCacheBase) As IWebsocketSender
            Return New ViewerSender(cache, _Socket, _Messenger)
        End Function

        ''' <summary>
        ''' The keys are lower-case message names. realtimedk and realtimedkbase64 reuse the base
        ''' class's handlers.
        ''' </summary>
        Protected Overrides Function GetRequestHandler() As Dictionary(Of String, WebsocketRequestHandler)
            Return New Dictionary(Of String, WebsocketRequestHandler) From {
                {"realtimedk", AddressOf RealTimeDK},
                {"realtimedkbase64", AddressOf RealTimeDKBase64},
                {"getdks", AddressOf HandleRequestDKsComp},
                {"getbinaries", Sub(args) Answer(args, TryReadDataDecompressAndDeserialize(Of List(Of clsBilder))(args.DataItem, "bilder"))},
                {"getdkvalue", Sub(args) Answer(args, New ConcurrentQueue(Of clsValueDate)(TryReadDataDecompressAndDeserialize(Of List(Of clsValueDate))(args.DataItem, "d")))}}
        End Function

        ''' <summary>
        ''' After init, the points are created from the answer and the images are updated from its
        ''' "bilder" item when that item is present.
        ''' </summary>
        Protected Overrides Sub OnInitRequestDone(sender As Object, e As clsWebsocketRequestArgs)
            HandleRequestDKsCompRequestReturnCreatedDKs(e)
            UpdateCollectionIfKeyExists(e.Cache.CachedImages, e.DataItem, "bilder")
        End Sub

        ''' <summary>
        ''' The waiting callback is found by the message's CallBackID as text. An answer with no
        ''' matching callback is dropped.
        ''' </summary>
        Private Shared Sub Answer(args As clsWebsocketRequestArgs, value As Object)
            Dim callBack As clsCallBackHandler = Nothing
            If args.Cache.CachedCallBacks.TryGetValue(args.CallBackID.ToString(), callBack) Then callBack.ReturnValue = value
        End Sub
    End Class

    Private Class ViewerSender
        Inherits clsWebsocketSenderBase

        Public Sub New(cache As clsCacheBase, socket As IWebsocket, messenger As IMessenger)
            MyBase.New(cache, socket, messenger)
        End Sub

        ''' <summary>
        ''' Chooses the message this sender uses as its init request, here the viewer's.
        ''' </summary>
        Protected Overrides Function GetInitRequest() As clsCacheBase.WebsocketMessageType
            Return clsCacheBase.WebsocketMessageType.REQUESTVIEWERINIT
        End Function
    End Class

End Class
