Imports SiMon_Classes

''' <summary>
''' The websocket side of a running host: its webserver, router, redundancy and connector clients.
''' </summary>
Public Interface IHostWebsocketCache

    Property InstanceName As String
    Property InstanceType As clsSiMonInstanz.InstanzTyp
    Property StartUpTime As Date
    ReadOnly Property UDPInfo As UDPInformation
    ReadOnly Property WebserverInfo As WebserverInformation
    ReadOnly Property RouterInfo As RouterInformation
    ReadOnly Property RedundancyInfo As RedundancyInformation
    ReadOnly Property WebsocketConnectorInfo As WebsocketConnectorsInformation
    ''' <summary>
    ''' PunchThroughInfo.Clients holds clsActivePunchThrough entries, the same type that
    ''' GetPunchThroughClients yields.
    ''' </summary>
    ReadOnly Property PunchThroughInfo As PunchThroughInformation

    Function GetWebserver() As WebSockets.Server.WebServer
    ''' <summary>
    ''' The router client has its own type, clsWSClientHostRouter, while the redundancy link is a
    ''' plain clsWSClient that connects on the channel its clsWSInitInfo gives.
    ''' </summary>
    Function GetRouterClient() As clsWSClientHostRouter
    Function GetRedundancyClient() As clsWSClient
    Function GetWebsocketConnectorClients() As IEnumerable(Of clsWebsocketConnectorMatch)
    Function GetPunchThroughClients() As IEnumerable(Of clsActivePunchThrough)
    ''' <summary>
    ''' Takes the cache after it has been reloaded, so it belongs after the reload has finished.
    ''' </summary>
    Sub LoadAfterCacheReload(cache As clsCacheBase)

End Interface
