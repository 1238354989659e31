' Keeps one host's runtime websocket state. It stores the instance name, type and start time, plus
' one information object for each connection kind: UDP, web server, router, redundancy, websocket
' connectors and punch-through. The information objects are created with the cache and exposed
' through read-only properties, so callers always get the same object and change its contents
' rather than replacing it. The Get functions are shortcuts to the server, client or collection
' held inside those objects. LoadAfterCacheReload refreshes the redundancy master data
' configuration from a reloaded cache.
Imports SiMon_Classes
Imports WebSockets.Client

Public Class HostWebsocketCache
    Implements IHostWebsocketCache

#Region "Host"

    Private _InstanceName As String
    Private _InstanceType As clsSiMonInstanz.InstanzTyp
    Private _StartUpTime As Date
    ''' <summary>
    ''' Each information object is created here, so the read-only properties below never return
    ''' Nothing and no later code has to construct them.
    ''' </summary>
    Private _UDPInfo As UDPInformation = New UDPInformation()
    Private _WebserverInfo As WebserverInformation = New WebserverInformation()
    Private _RouterInfo As RouterInformation = New RouterInformation()
    Private _RedundancyInfo As RedundancyInformation = New RedundancyInformation()
    Private _WebsocketConnectorInfo As WebsocketConnectorsInformation = New WebsocketConnectorsInformation()
    Private _PunchThroughInfo As PunchThroughInformation = New PunchThroughInformation()

    Public Property InstanceName As String Implements IHostWebsocketCache.InstanceName
        Get
            Return _InstanceName
        End Get
        Set
            _InstanceName = Value
        End Set
    End Property

    Public Property InstanceType As clsSiMonInstanz.InstanzTyp Implements IHostWebsocketCache.InstanceType
        Get
            Return _InstanceType
        End Get
        Set
            _InstanceType = Value
        End Set
    End Property

    Public Property StartUpTime As Date Implements IHostWebsocketCache.StartUpTime
        Get
            Return _StartUpTime
        End Get
        Set
            _StartUpTime = Value
        End Set
    End Property

    Public ReadOnly Property UDPInfo As UDPInformation Implements IHostWebsocketCache.UDPInfo
        Get
            Return _UDPInfo
        End Get
    End Property

    Public ReadOnly Property WebserverInfo As WebserverInformation Implements IHostWebsocketCache.WebserverInfo
        Get
            Return _WebserverInfo
        End Get
    End Property

    Public ReadOnly Property RouterInfo As RouterInformation Implements IHostWebsocketCache.RouterInfo
        Get
            Return _RouterInfo
        End Get
    End Property

    Public ReadOnly Property RedundancyInfo As RedundancyInformation Implements IHostWebsocketCache.RedundancyInfo
        Get
            Return _RedundancyInfo
        End Get
    End Property

    Public ReadOnly Property WebsocketConnectorInfo As WebsocketConnectorsInformation Implements IHostWebsocketCache.WebsocketConnectorInfo
        Get
            Return _WebsocketConnectorInfo
        End Get
    End Property

    Public ReadOnly Property PunchThroughInfo As PunchThroughInformation Implements IHostWebsocketCache.PunchThroughInfo
        Get
            Return _PunchThroughInfo
        End Get
    End Property

    ''' <summary>
    ''' Returns whatever server was stored in WebserverInformation.Server, which is Nothing until
    ''' some caller assigns it; the router and redundancy client getters behave the same way.
    ''' </summary>
    Public Function GetWebserver() As WebSockets.Server.WebServer Implements IHostWebsocketCache.GetWebserver
        Return WebserverInfo.Server
    End Function

    Public Function GetRouterClient() As clsWSClientHostRouter Implements IHostWebsocketCache.GetRouterClient
        Return RouterInfo.Client
    End Function

    Public Function GetRedundancyClient() As clsWSClient Implements IHostWebsocketCache.GetRedundancyClient
        Return RedundancyInfo.Client
    End Function

    ''' <summary>
    ''' Returns the live observable collection object, so changes made through it are seen by every
    ''' other holder of the cache.
    ''' </summary>
    Public Function GetWebsocketConnectorClients() As IEnumerable(Of clsWebsocketConnectorMatch) Implements IHostWebsocketCache.GetWebsocketConnectorClients
        Return WebsocketConnectorInfo.Clients
    End Function

    Public Function GetPunchThroughClients() As IEnumerable(Of clsActivePunchThrough) Implements IHostWebsocketCache.GetPunchThroughClients
        Return PunchThroughInfo.Clients
    End Function

    Public Sub LoadAfterCacheReload(cache As clsCacheBase) Implements IHostWebsocketCache.LoadAfterCacheReload
        Dim dk = cache.xNetDKRedundanzIsMaster
        ' A reload without this configuration keeps the previous value instead of clearing it, so
        ' IsRedundancyMaster keeps working with the last known configuration.
        If dk IsNot Nothing Then
            RedundancyInfo.IsRedundancyMasterDK = dk
        End If
    End Sub

#End Region

End Class
