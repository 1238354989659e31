''' <summary>
''' Observable collection of websocket connector matches, created empty with each instance.
''' </summary>
Public Class WebsocketConnectorsInformation

    Public Property Clients As New System.Collections.ObjectModel.ObservableCollection(Of clsWebsocketConnectorMatch)

End Class
