' Holds router connection state and settings for mobile interface viewers, including the router
' client and allowed networks.
Imports WebSockets.Client

Public Class RouterInformation

    Public Property RouterIsActive As Boolean
    Public Property LastReceivedViewerPing As Double
    Public Property Client As clsWSClientHostRouter
    Public Property AllowedCrossNetworks As String
    'Properties/Infos for MobileInterface-Viewers
    Public Property TargetNetwork As String
    Public Property TargetRouter As String
    Public Property IP As String
    Public Property Port As String
    Public Property Channel As String

    Private m_router_allowednetworks As String
    Public Property AllowedRouterNetworks As Object
        Get

            ' Builds a new list on each read, splitting on "|" and dropping empties, e.g. "A||B|"
            ' gives A and B; the setter stores any value via ToString.
            Return New List(Of String)(m_router_allowednetworks.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries))

        End Get
        Set(value As Object)

            m_router_allowednetworks = value.ToString

        End Set
    End Property

End Class
