Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent
Imports System.Net.WebSockets
Imports CommunityToolkit.Mvvm.Messaging
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports WebSockets.Client
Imports WebSockets.Common
Imports WebSockets.Events
Imports WebSockets.Server
Imports SiMon_Classes

''' <summary>
''' Is the handler for all request from the server
''' </summary>
Public MustInherit Class clsWebsocketHandlerBase
    Implements IWebsocketHandler
    Protected ReadOnly _AvailableHandler As Dictionary(Of String, WebsocketRequestHandler)
    Protected ReadOnly _Cache As clsCacheBase
    Protected ReadOnly _Socket As IWebsocket
    Protected ReadOnly _Messenger As IMessenger
    Protected ReadOnly _Logger As ILogger
    Protected ReadOnly _Debug As Boolean
    Private _Sender As IWebsocketSender

    ''' <summary>
    ''' Delegat for the handler of the request
    ''' </summary>
    ''' <param name="args"></param>
    Delegate Sub WebsocketRequestHandler(args As clsWebsocketRequestArgs)
    ''' <summary>
    ''' Gets the socket in which requests are handled
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Socket As IWebsocket Implements IWebsocketHandler.Socket
        Get
            Return _Socket
        End Get
    End Property


    ''' <summary>
    ''' Property for the sender of the websocket requests
    ''' </summary>
    ''' <returns></returns>
    Public Property Sender As IWebsocketSender Implements IWebsocketHandler.Sender
        Get
            Return _Sender
        End Get
        Protected Set(value As IWebsocketSender)
            _Sender = value
        End Set
    End Property
    ''' <summary>
    ''' Method to init the sender
    ''' </summary>
    Protected MustOverride Function InitWebsocketSender(cache As clsCacheBase) As IWebsocketSender

    ''' <summary>
    ''' Marks every request type with its specific handler
    ''' </summary>
    Protected MustOverride Function GetRequestHandler() As Dictionary(Of String, WebsocketRequestHandler)

    ''' <summary>
    ''' Handels the sender init done event. 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Protected MustOverride Sub OnInitRequestDone(sender As Object, e As clsWebsocketRequestArgs)

    ''' <summary>
    ''' Constructor for handler
    ''' </summary>
    ''' <param name="cache"></param>
    ''' <param name="socket"></param>
    ''' <param name="logger"></param>
    Public Sub New(cache As clsCacheBase, socket As IWebsocket, messenger As IMessenger, Optional logger As ILogger = Nothing, Optional debug As Boolean = False, Optional initSender As Boolean = True)
        _Cache = cache
        _Socket = socket
        _Messenger = messenger
        _Logger = logger
        _Debug = debug

        ' Runs during the base constructor, before a derived class's own field initialisers and
        ' constructor body, so the override must build its dictionary without relying on derived
        ' instance fields.
        _AvailableHandler = GetRequestHandler()
        ' The host's answer to a saved password change releases SendSaveRequestAndWaitForAnswer,
        ' unless the host refused it ("false").
        _AvailableHandler.TryAdd(clsCacheBase.WebsocketMessageType.SHORTTIMECHANGEPW.GetEnumDescription().ToLower(), Sub(args) If TryReadData(args.DataItem, "d") <> "false" Then _Messenger.Send(New IncreaseImportCountMessage()))


        AddHandler _Socket.TextReceived, AddressOf Socket_TextReceived
        AddHandler _Socket.ConnectionStateChanged, AddressOf OnWebsocketConnectionStateChanged
        AddHandler _Socket.ConnectionInformationAsEnumChanged, AddressOf OnConnectionInformationAsEnumChanged

        ''Initialising the sender too
        If initSender Then InitWebsocketSender()
    End Sub

    ''' <summary>
    ''' Starts the process of initialising the websocket sender
    ''' </summary>
    Protected Sub InitWebsocketSender()
        ' Runs before the sender is created so that whatever the override prepares already exists
        ' when InitWebsocketSender(cache) uses the cache. When reached from the constructor,
        ' derived fields are still unset; passing initSender = False lets a derived class call
        ' this itself later.
        BeforeWebsocketSenderInit()
        Sender = InitWebsocketSender(_Cache)
        AddHandler Sender.InitRequestDone, AddressOf Sender_InitRequestDone
    End Sub

    ''' <summary>
    ''' CLose any active websocket connection
    ''' </summary>
    Public Sub CleanUp()
        If _Socket IsNot Nothing Then
            ' These are the same method/target pairs attached in the constructor, so RemoveHandler
            ' detaches exactly those handlers. They are removed before ManuallyClose, so events
            ' raised while closing are not handled here.
            RemoveHandler _Socket.TextReceived, AddressOf Socket_TextReceived
            RemoveHandler _Socket.ConnectionStateChanged, AddressOf OnWebsocketConnectionStateChanged
            RemoveHandler _Socket.ConnectionInformationAsEnumChanged, AddressOf OnConnectionInformationAsEnumChanged
            _Socket.ManuallyClose()
        End If

        If Sender IsNot Nothing Then
            ' Covers a sender whose init never completed; after completion the handler has already
            ' removed itself.
            RemoveHandler Sender.InitRequestDone, AddressOf Sender_InitRequestDone
        End If

    End Sub


    ''' <summary>
    ''' Can be used, if the websocket connection state changes
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="isConnected"></param>
    Protected Overridable Sub OnWebsocketConnectionStateChanged(sender As Object, isConnected As Boolean)

    End Sub

    ''' <summary>
    ''' Can be used, if the specifc main connection status of the partner changes
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Protected Overridable Sub OnConnectionInformationAsEnumChanged(sender As Object, e As enumConnectionInformation)

    End Sub


    ''' <summary>
    ''' Is called before the initialisation of the websocket sender. Is used to generate some basic concurent dicts.
    ''' </summary>
    Protected Overridable Sub BeforeWebsocketSenderInit()

    End Sub

    ''' <summary>
    ''' Can be used to e.g. throw an argumentconfigexception, which should not be handled normally but in a special case with a note to the user
    ''' </summary>
    ''' <param name="args"></param>
    Protected Overridable Sub BeforeSendingRequestMethod(args As clsWebsocketRequestArgs)

    End Sub

    ''' <summary>
    ''' Tries to launch the right websocket command functionality
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Socket_TextReceived(sender As Object, e As TextFrameEventArgs)
        Try
            Dim rawData = e.Text
            ' DirectCast fails when the text is valid JSON but not an object, such as an array or
            ' a plain value; the catch below handles that.
            Dim args = DirectCast(JsonConvert.DeserializeObject(rawData), JObject)

            Dim callbackID = args.GetValue("c_id")
            Dim cmdName = args.GetValue("m")
            Dim answerItem = New JObject()

            ''Is no realtime data
            If cmdName Is Nothing Then Exit Sub

            ''Is a callback answer to a request from smobileapp
            If callbackID IsNot Nothing Then
                answerItem.Add("c_id", callbackID.ToString())
            End If

            ' The lookup uses the lower-cased command name, so a handler registered under a
            ' lower-case key matches regardless of the casing the server sends.
            Dim requestName As String = cmdName.ToString().ToLower()
            Dim requestArgs = clsWebsocketRequestArgs.GenerateRequestArgs(_Cache, _Socket, args, rawData, answerItem)

            Dim requestHandler As WebsocketRequestHandler = Nothing
            ' Runs for every command, including ones with no registered handler; an exception
            ' thrown here skips the handler and ends up in the catch below.
            BeforeSendingRequestMethod(requestArgs)
            ' Commands with no registered handler are dropped without any log entry.
            If _AvailableHandler.TryGetValue(requestName, requestHandler) Then
                requestHandler(requestArgs)
            End If
        Catch ex As Exception
            ' Every failure is only logged, never rethrown, so one bad message cannot stop later
            ' messages. With no logger the failure is silent.
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Occurs, if the sender is initialized. Is used to connect the handler, if the Sender changed (if the websocket connection is interrupted)
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Sender_InitRequestDone(sender As Object, e As clsWebsocketRequestArgs)
        If sender IsNot Nothing AndAlso TypeOf sender Is clsWebsocketSenderBase Then
            ' Detaches itself so OnInitRequestDone runs once per sender instance. A sender that is
            ' not a clsWebsocketSenderBase never reaches OnInitRequestDone and stays subscribed.
            RemoveHandler CType(sender, clsWebsocketSenderBase).InitRequestDone, AddressOf Sender_InitRequestDone

            OnInitRequestDone(sender, e)
        End If
    End Sub

    Protected Sub LogError(ex As Exception)
        If _Logger IsNot Nothing Then
            _Logger.LogError(ex)
        End If
    End Sub

#Region "Realtime Data Functions from Server"

    ''' <summary>
    ''' Reads the realtimedata and command objects
    ''' </summary>
    ''' <param name="args"></param>
    Protected Shared Sub RealTimeDK(args As clsWebsocketRequestArgs)
        Dim dtDK = TryReadData(args.DataItem, "d")

        Dim foundDK As clsDataKonfig = Nothing
        Dim value As String = Nothing
        Dim time As Date
        Dim cacheAdditionalValueTypesArray As String() = Nothing

        ' A False result means the message did not resolve to a cached data point; it is ignored
        ' and nothing is changed.
        If Not WebsocketDKParser.ParseRealTimeDK(dtDK, args.Cache, foundDK, value, time, cacheAdditionalValueTypesArray) Then
            Exit Sub
        End If
        'only an other way to store value in dk
        Select Case foundDK.valuetyp
            Case clsDataKonfig.DataKonfigTyp._Bool
                ' Booleans arrive as integer text, so "0" or "1" parses and "true" throws.
                foundDK.lastvaluebool(False, 1) = Integer.Parse(value)
            Case clsDataKonfig.DataKonfigTyp._Integer
                foundDK.lastvalueint(False, 1) = Integer.Parse(value)
            Case clsDataKonfig.DataKonfigTyp._Numeric
                ' Parsed with _WebsocketCulture rather than the device culture, so the decimal
                ' separator does not depend on the phone's settings.
                foundDK.lastvaluenumeric(False, 1) = Double.Parse(value, SiMon_Classes._WebsocketCulture)
            Case clsDataKonfig.DataKonfigTyp._String
                foundDK.lastvaluetext(False, 1) = value
            Case clsDataKonfig.DataKonfigTyp._XAML
                foundDK.lastvaluetext(False, 1) = value
            Case clsDataKonfig.DataKonfigTyp._DateTime
                foundDK.lastvaluedatetime(False, 1) = DateTime.Parse(value, SiMon_Classes._WebsocketCulture)
            Case clsDataKonfig.DataKonfigTyp._nix
                Throw New Exception(String.Format("Dk with type: {0}", foundDK.valuetyp))
            Case Else
                Throw New Exception(String.Format("Dk with unknown type: {0}", foundDK.valuetyp))
        End Select

        ' Written only after the value parsed; a parse failure throws earlier and leaves both the
        ' value and the timestamp unchanged.
        foundDK.lastvalueupdate(True, 1) = time

    End Sub

    ''' <summary>
    ''' Reads the realtimedata and command objects and sets a base64 representation inside the dk. (test function)
    ''' </summary>
    ''' <param name="args"></param>
    Protected Shared Sub RealTimeDKBase64(args As clsWebsocketRequestArgs)
        Dim dtDK = TryReadData(args.DataItem, "d")
        ' The payload is Base64 text and is decoded before it is parsed like a normal value.
        dtDK = dtDK.FromBase64()

        Dim datenkonfig As clsDataKonfig = Nothing
        ' Falls back to the current time when "dt" is missing or unparsable. Unlike the value,
        ' "dt" is parsed with the current culture.
        Dim time As Date = DateTime.Now

        ' A message without "dk", or naming an uncached data point, is ignored.
        If args.DataItem.ContainsKey("dk") Then
            Dim nDK = args.DataItem("dk").ToString

            If args.Cache.NewDKCacheDictionary.TryGetValue(nDK, datenkonfig) Then
                If args.DataItem.ContainsKey("dt") Then
                    If Not DateTime.TryParse(args.DataItem("dt").ToString, time) Then
                        time = DateTime.Now
                    End If
                End If

                'only an other way to store value in dk
                Select Case datenkonfig.valuetyp
                    Case clsDataKonfig.DataKonfigTyp._Bool
                        datenkonfig.lastvaluebool(False, 1) = Integer.Parse(dtDK)
                    Case clsDataKonfig.DataKonfigTyp._Integer
                        datenkonfig.lastvalueint(False, 1) = Integer.Parse(dtDK)
                    Case clsDataKonfig.DataKonfigTyp._Numeric
                        datenkonfig.lastvaluenumeric(False, 1) = Double.Parse(dtDK, SiMon_Classes._WebsocketCulture)
                    Case clsDataKonfig.DataKonfigTyp._String
                        datenkonfig.lastvaluetext(False, 1) = dtDK
                    Case clsDataKonfig.DataKonfigTyp._XAML
                        datenkonfig.lastvaluetext(False, 1) = dtDK
                    Case clsDataKonfig.DataKonfigTyp._DateTime
                        datenkonfig.lastvaluedatetime(False, 1) = DateTime.Parse(dtDK, SiMon_Classes._WebsocketCulture)
                    Case clsDataKonfig.DataKonfigTyp._nix
                        Throw New Exception(String.Format("Dk with type: {0}", datenkonfig.valuetyp))
                    Case Else
                        Throw New Exception(String.Format("Dk with unknown type: {0}", datenkonfig.valuetyp))
                End Select

                datenkonfig.lastvalueupdate(True, 1) = time
            End If
        End If

    End Sub
#End Region

#Region "Slave RequestHandler"

    ''' <summary>
    ''' Reads the request of the servr to refresh its components and add the to its own caches
    ''' </summary>
    ''' <param name="args"></param>
    Protected Shared Sub HandleRequestDKsComp(args As clsWebsocketRequestArgs)


        HandleRequestDKsCompRequestReturnCreatedDKs(args)

        ''CallBack defined
        If args.CallBackID IsNot Nothing Then
            Dim cache = args.Cache
            Dim callBackID = args.CallBackID
            Dim callBack As New clsCallBackHandler()
            ' Only a callback already cached under the same id is answered; the new instance above
            ' is replaced by the lookup result or left unused.
            If cache.CachedCallBacks.TryGetValue(callBackID.ToString(), callBack) Then
                callBack.ReturnValue = "123"
            End If
        End If
    End Sub

    ''' <summary>
    ''' <paramref name="args"/> handles the folder request and returns the slaves reference dk
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    Protected Shared Function HandleRequestDKsCompRequestReturnCreatedDKs(args As clsWebsocketRequestArgs) As List(Of clsDataKonfig)

        Dim data = args.DataItem
        Dim cache = args.Cache

        Dim returnList = New List(Of clsDataKonfig)

        ''Reading the DKs in order to implement them into the common dataitem collection managed by the potential subscriber
        Dim dkList As ObservableCollection(Of clsDataKonfig) = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of clsDataKonfig))(data, "datenpunkte")

        ' A missing or empty "datenpunkte" payload merges nothing and returns an empty list.
        If dkList Is Nothing OrElse dkList.Count = 0 Then Return returnList

        For Each dk In dkList
            Dim cachedDK As clsDataKonfig = Nothing
            ' Unknown names are added and returned. Known names keep their existing instance,
            ' which is updated in place so references held elsewhere still see the new values. A
            ' name repeated in one message is added once and then merged into that first entry.
            If Not cache.NewDKCacheDictionary.TryGetValue(dk.sName, cachedDK) Then
                cache.NewDKCacheDictionary.TryAdd(dk.sName, dk)
                returnList.Add(dk)
            Else
                ' The type is copied first so the Select below picks the setter for the server's
                ' type.
                cachedDK.valuetyp = dk.valuetyp
                Select Case cachedDK.valuetyp
                    Case clsDataKonfig.DataKonfigTyp._Bool
                        cachedDK.lastvaluebool(True, 1) = dk.lastvaluebool(True, 1)
                    Case clsDataKonfig.DataKonfigTyp._Integer
                        cachedDK.lastvalueint(True, 1) = dk.lastvalueint(True, 1)
                    Case clsDataKonfig.DataKonfigTyp._Numeric
                        cachedDK.lastvaluenumeric(True, 1) = dk.lastvaluenumeric(True, 1)
                    Case clsDataKonfig.DataKonfigTyp._String
                        ' Text and picture values are taken from LastValue rather than
                        ' lastvaluetext.
                        cachedDK.lastvaluetext(True, 1) = dk.LastValue
                    Case clsDataKonfig.DataKonfigTyp._XAML
                        cachedDK.lastvaluetext(True, 1) = dk.LastValue
                    Case clsDataKonfig.DataKonfigTyp._DateTime
                        cachedDK.lastvaluedatetime(True, 1) = dk.lastvaluedatetime(True, 1)
                    Case clsDataKonfig.DataKonfigTyp._nix
                End Select
                ' The timestamp is copied for every type, including _nix, which copies no value.
                cachedDK.lastvalueupdate(True, 1) = dk.lastvalueupdate(True, 1)
                ' Runs after the value copy, so the remaining properties are merged onto the
                ' updated instance.
                cache.OverrideDKProperties(cachedDK, dk)
            End If
        Next

        Return returnList
    End Function

#End Region

#Region "Handle Dt"

    Friend Shared Sub SetLastValueUpdate(outDK As clsDataKonfig, splittedValues() As String)
        ' The timestamp is expected in the third field, so an array with fewer than 3 entries,
        ' such as {"a", "b"}, always uses the current time.
        Dim hasDateTimeField = splittedValues IsNot Nothing AndAlso splittedValues.Length >= 3
        Dim parsedDatetimeFromField = False

        Dim dtCandidate As DateTime? = Nothing

        If hasDateTimeField Then
            dtCandidate = FromWebsocketToDateTime(splittedValues(2), Nothing)
            If dtCandidate.HasValue Then parsedDatetimeFromField = True
        End If

        ''No valid dt-date present inside the websocket realtimedata, so using the current time
        If Not hasDateTimeField OrElse Not parsedDatetimeFromField Then
            dtCandidate = Date.Now
        End If

        ' dtCandidate always has a value at this point; the Date.Now branch is only a guard.
        outDK.lastvalueupdate(True, 1) = If(dtCandidate.HasValue, dtCandidate.Value, Date.Now)
    End Sub

#End Region


    Protected Shared Sub ChangeWebsocketVersion(args As clsWebsocketRequestArgs)
        ' A missing socket, client, data item or "d" value leaves the partner version unchanged.
        Dim socket = args?.Socket?.GetActiveClient
        Dim jVersion = args?.DataItem?.GetValue("d")

        If socket IsNot Nothing AndAlso jVersion IsNot Nothing Then
            ' CDbl on the token throws for non-numeric content; Socket_TextReceived catches and
            ' logs it.
            socket._partnerWebsocketVersion = CDbl(jVersion)
        End If
    End Sub

#Region "Json Utils"
    ''' <summary>
    ''' These overloads forward their arguments unchanged to modWebsocket.
    ''' </summary>
    Protected Shared Sub UpdateCollectionIfKeyExists(Of T)(targetCollection As ObservableCollection(Of T), dataObject As JObject, dataIdentifier As String, Optional logger As ILogger = Nothing)
        SiMon_Classes.modWebsocket.UpdateCollectionIfKeyExists(targetCollection, dataObject, dataIdentifier, logger)
    End Sub
    Protected Shared Sub UpdateCollectionIfKeyExists(Of T)(targetCollection As ObservableCollection(Of T), dataObject As JObject, dataIdentifier As String, loggingAction As Action(Of String))
        SiMon_Classes.modWebsocket.UpdateCollectionIfKeyExists(targetCollection, dataObject, dataIdentifier, loggingAction)
    End Sub
    Protected Shared Sub UpdateCollectionIfKeyExists(targetCollection As ConcurrentDictionary(Of String, clsDataKonfig), dataObject As JObject, dataIdentifier As String, Optional logger As ILogger = Nothing, Optional isSecondDictionary As Boolean = False)
        SiMon_Classes.modWebsocket.UpdateCollectionIfKeyExists(targetCollection, dataObject, dataIdentifier, logger, isSecondDictionary)
    End Sub

    Protected Shared Sub UpdateCollectionsIfKeyExists(targetCollectionFuncTuples As List(Of (ConcurrentDictionary(Of String, clsDataKonfig), Func(Of String, String))), dataObject As JObject, dataIdentifier As String, Optional logger As ILogger = Nothing)
        SiMon_Classes.modWebsocket.UpdateCollectionsIfKeyExists(targetCollectionFuncTuples, dataObject, dataIdentifier, logger)
    End Sub

    Protected Shared Sub UpdateCollectionIfKeyExists(targetCollection As ConcurrentDictionary(Of String, clsDataKonfig), dataObject As JObject, dataIdentifier As String, loggingAction As Action(Of String))
        SiMon_Classes.modWebsocket.UpdateCollectionIfKeyExists(targetCollection, dataObject, dataIdentifier, loggingAction)
    End Sub

    ''' <summary>
    ''' Updates any collection <paramref name="myTargetCollection" /> with the elements of a <paramref name="mySourceCollection"/>
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="myTargetCollection"></param>
    ''' <param name="mySourceCollection"></param>
    Protected Shared Sub UpdateMyCollection(Of T)(myTargetCollection As BlockingCollection(Of T), mySourceCollection As ObservableCollection(Of T))
        SiMon_Classes.modWebsocket.UpdateMyCollection(myTargetCollection, mySourceCollection)
    End Sub
    ''' <summary>
    ''' Updates any concurrent dictionary <paramref name="myTargetCollection" /> with the elements of a <paramref name="mySourceCollection"/>
    ''' </summary>
    ''' <param name="myTargetCollection"></param>
    ''' <param name="mySourceCollection"></param>
    Protected Shared Sub UpdateMyCollection(myTargetCollection As ConcurrentDictionary(Of String, clsDataKonfig), mySourceCollection As ObservableCollection(Of clsDataKonfig), Optional isSecondDictionary As Boolean = False)
        SiMon_Classes.modWebsocket.UpdateMyCollection(myTargetCollection, mySourceCollection, isSecondDictionary)
    End Sub

    Protected Shared Function TryReadDataDecompressAndDeserialize(Of TOut)(dataItem As JObject, dataIdentifier As String) As TOut
        Return SiMon_Classes.modWebsocket.TryReadDataDecompressAndDeserialize(Of TOut)(dataItem, dataIdentifier)
    End Function

#End Region

End Class
