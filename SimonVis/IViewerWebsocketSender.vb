Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Classes

''' <summary>
''' The requests of the viewer to its host, beyond those every websocket sender has.
''' </summary>
Public Interface IViewerWebsocketSender
    Inherits IWebsocketSender

    Sub SendPasswordChange(username As String, password As String)
    Sub SendViewerMacro(macro As clsMacro)
    Sub RequestXamls()
    Sub RequestHostVersion()
    Function RequestValueListAndWaitForAnswer(datakonfigSName As String, numberOfRequestValues As Integer, token As Threading.CancellationToken, Optional waitingInterval As Double = 60) As List(Of clsWertMig)

End Interface
