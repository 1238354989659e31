''' <summary>
''' Class to save the router login result, if it was successful and the connected websocket.
''' </summary>
Public Class clsRouterLoginResultArgs

    Public ReadOnly Property WasSuccessful As Boolean
    Public ReadOnly Property ResultingSocket As IWebsocket

    Public Sub New(wasSuccessful As Boolean, Optional resultingSocket As IWebsocket = Nothing)
        Me.WasSuccessful = wasSuccessful
        Me.ResultingSocket = resultingSocket

        ' A successful result must carry a socket. Without one the constructor throws, so no such
        ' instance is ever returned.
        If wasSuccessful = True Then
            If resultingSocket Is Nothing Then Throw New ArgumentNullException(NameOf(resultingSocket))
        End If
    End Sub

End Class
