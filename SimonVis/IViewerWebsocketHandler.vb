Imports Simon_MobileAppWebsocketVBHandler

''' <summary>
''' The viewer's handler of the messages from its host.
''' </summary>
Public Interface IViewerWebsocketHandler
    Inherits IWebsocketHandler

    ''' <summary>
    ''' Raised with True when the connection to the host is usable again, with False when it is lost.
    ''' </summary>
    Event WebsocketConnectionChanged As EventHandler(Of Boolean)

    ''' <summary>
    ''' Raised with the host's version when it answers the version request.
    ''' </summary>
    Event HostVersionReceived(hostVersion As String)

    ''' <summary>
    ''' The readable state of the connection (the description of its enumConnectionInformation).
    ''' </summary>
    Function GetConnectionInformation() As String

End Interface
