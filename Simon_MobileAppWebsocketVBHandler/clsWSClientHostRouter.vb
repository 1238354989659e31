''' <summary>
''' A host's websocket to the router (RouterInformation.Client), registered as the host of its
''' network.
''' </summary>
Public Class clsWSClientHostRouter
    Inherits clsWSClient

    Public Sub New(initInfo As clsWSInitInfo)
        MyBase.New(initInfo)
    End Sub

End Class
