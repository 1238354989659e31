''' <summary>
''' Sent on the websocket messenger when the host has taken a saved or imported item; a save
''' request waits for it (clsWebsocketSenderBase.SendSaveRequestAndWaitForAnswer).
''' </summary>
Public Class IncreaseImportCountMessage
End Class
