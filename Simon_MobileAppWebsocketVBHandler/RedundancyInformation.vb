' Holds the redundancy peer IPs, the client and the master flag configuration; IsRedundancyMaster
' needs IsRedundancyMasterDK set, as HostWebsocketCache.LoadAfterCacheReload does.
Imports SiMon_Classes
Imports WebSockets.Client

Public Class RedundancyInformation

    Public Property IPs() As String
    Public Property IsRedundancyMasterDK() As clsDataKonfig
    Public Property Client() As clsWSClient = Nothing

    Public Function IsRedundancyMaster() As Boolean
        Return 1 = IsRedundancyMasterDK.lastvaluebool(Nullval:=1)
    End Function

End Class
