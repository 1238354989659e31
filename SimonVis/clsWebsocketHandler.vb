Imports System.Collections.Concurrent
Imports CommunityToolkit.Mvvm.Messaging
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Classes

''' <summary>
''' The viewer's handler of the messages from its host. The init answer fills the cache: data
''' points ("datenpunkte"), images ("bilder"), schemas ("schemas"), system values ("xnsystem") and
''' users ("user", for the login gate of protected controls).
''' Later messages push data point values (RealTimeDK, RealTimeDKBase64), resend the data points
''' (GetDKs) or the schemas (REQUESTVIEWERXAMLS), and answer the sender's waiting requests: their
''' data becomes the ReturnValue of the callback registered under the message's "c_id".
''' </summary>
Public Class clsWebsocketHandler
    Inherits clsWebsocketHandlerBase
    Implements IViewerWebsocketHandler

    Public Event WebsocketConnectionChanged As EventHandler(Of Boolean) Implements IViewerWebsocketHandler.WebsocketConnectionChanged
    Public Event HostVersionReceived(hostVersion As String) Implements IViewerWebsocketHandler.HostVersionReceived

    Public Sub New(cache As clsCache, socket As IWebsocket, messenger As IMessenger, Optional logger As ILogger = Nothing, Optional debug As Boolean = False, Optional initSender As Boolean = True)
        MyBase.New(cache, socket, messenger, logger, debug, initSender)
    End Sub

    Protected Overrides Function InitWebsocketSender(cache As clsCacheBase) As IWebsocketSender
        Return New clsWebsocketSender(cache, _Socket, _Logger, _Messenger)
    End Function

    Protected Overrides Function GetRequestHandler() As Dictionary(Of String, WebsocketRequestHandler)
        Return New Dictionary(Of String, WebsocketRequestHandler) From {
            {"realtimedk", AddressOf RealTimeDK},
            {"realtimedkbase64", AddressOf RealTimeDKBase64},
            {GetRequestName(clsCacheBase.WebsocketMessageType.GetDKs), AddressOf HandleRequestDKsComp},
            {GetRequestName(clsCacheBase.WebsocketMessageType.GetDKValue), AddressOf HandleValueDates},
            {GetRequestName(clsCacheBase.WebsocketMessageType.GetValue), AddressOf HandleValueDates},
            {GetRequestName(clsCacheBase.WebsocketMessageType.GetBinaries), AddressOf HandleBinaries},
            {GetRequestName(clsCacheBase.WebsocketMessageType.GETLIMITEDVALUELIST), AddressOf HandleValueList},
            {GetRequestName(clsCacheBase.WebsocketMessageType.REQUESTVIEWERXAMLS), AddressOf HandleSchemas},
            {GetRequestName(clsCacheBase.WebsocketMessageType.REQUESTVERSION), AddressOf HandleHostVersion}
        }
    End Function

    ''' <summary>
    ''' The base looks handlers up by the lower-cased method.
    ''' </summary>
    Private Shared Function GetRequestName(messageType As clsCacheBase.WebsocketMessageType) As String
        Return messageType.GetEnumDescription().ToLower()
    End Function

    ''' <summary>
    ''' Runs where the init request was awaited (the UI thread in the viewer), before the sender
    ''' reports the init as done.
    ''' </summary>
    Protected Overrides Sub OnInitRequestDone(sender As Object, e As clsWebsocketRequestArgs)
        Dim data = e.DataItem
        UpdateCollectionIfKeyExists(_Cache.NewDKCacheDictionary, data, "datenpunkte", _Logger)
        UpdateCollectionIfKeyExists(_Cache.CachedImages, data, "bilder", _Logger)
        UpdateCollectionIfKeyExists(_Cache.CachedSchemaXAML, data, "schemas", _Logger)
        UpdateCollectionIfKeyExists(_Cache.CachedXNSystem, data, "xnsystem", _Logger)
        UpdateCollectionIfKeyExists(_Cache.CachedUser, data, "user", _Logger)
        Dim viewerCache = TryCast(_Cache, clsCache)
        If viewerCache IsNot Nothing Then viewerCache.DataReceivedFromHost = True
    End Sub

    Protected Overrides Sub OnWebsocketConnectionStateChanged(sender As Object, isConnected As Boolean)
        RaiseEvent WebsocketConnectionChanged(Me, isConnected)
    End Sub

    Public Function GetConnectionInformation() As String Implements IViewerWebsocketHandler.GetConnectionInformation
        Return _Socket.ConnectionInformationEnumValue.GetEnumDescription()
    End Function

#Region "Request handlers"

    ''' <summary>
    ''' Hands the answer to the callback that waits under the message's "c_id"; an answer nobody
    ''' waits for is dropped.
    ''' </summary>
    Private Shared Sub SetCallBackReturnValue(args As clsWebsocketRequestArgs, value As Object)
        If args.CallBackID Is Nothing Then Return
        Dim callBack As clsCallBackHandler = Nothing
        If args.Cache.CachedCallBacks.TryGetValue(args.CallBackID.ToString(), callBack) Then
            callBack.ReturnValue = value
        End If
    End Sub

    ''' <summary>
    ''' A diagram's values ("d"), for GetDKValue and GetValue.
    ''' </summary>
    Private Shared Sub HandleValueDates(args As clsWebsocketRequestArgs)
        Dim values = TryReadDataDecompressAndDeserialize(Of List(Of clsValueDate))(args.DataItem, "d")
        SetCallBackReturnValue(args, New ConcurrentQueue(Of clsValueDate)(If(values, New List(Of clsValueDate))))
    End Sub

    Private Shared Sub HandleBinaries(args As clsWebsocketRequestArgs)
        SetCallBackReturnValue(args, TryReadDataDecompressAndDeserialize(Of List(Of clsBilder))(args.DataItem, "bilder"))
    End Sub

    Private Shared Sub HandleValueList(args As clsWebsocketRequestArgs)
        SetCallBackReturnValue(args, TryReadDataDecompressAndDeserialize(Of List(Of clsWertMig))(args.DataItem, "d"))
    End Sub

    ''' <summary>
    ''' The schemas the host sent anew; the collection is changed on the UI thread, where the
    ''' XamlDisplay watching it runs.
    ''' </summary>
    Private Shared Sub HandleSchemas(args As clsWebsocketRequestArgs)
        Dim viewerCache = TryCast(args.Cache, clsCache)
        If viewerCache Is Nothing OrElse viewerCache.DispatcherService Is Nothing Then
            UpdateCollectionIfKeyExists(args.Cache.CachedSchemaXAML, args.DataItem, "schemas")
        Else
            viewerCache.DispatcherService.Invoke(Sub() UpdateCollectionIfKeyExists(args.Cache.CachedSchemaXAML, args.DataItem, "schemas"))
        End If
    End Sub

    Private Sub HandleHostVersion(args As clsWebsocketRequestArgs)
        Dim version = TryReadData(args.DataItem, "d")
        If version IsNot Nothing Then RaiseEvent HostVersionReceived(version)
    End Sub

#End Region

End Class
