Imports Newtonsoft.Json.Linq

Imports SiMon_Classes

''' <summary>
''' Carries one incoming websocket request. Everything except AnswerItem is fixed at construction,
''' so a handler can only decide the answer.
''' </summary>
Public Class clsWebsocketRequestArgs

    Public Sub New(cache As clsCacheBase, socket As IWebsocket, dataItem As JObject, originalRequestText As String,
                   method As JToken, callBackID As JToken, answerItem As JObject)
        _Cache = cache
        _Socket = socket
        _OriginalRequestText = originalRequestText
        _DataItem = dataItem
        _Method = method
        _CallBackID = callBackID
        ' Nothing means no direct answer is set.
        Me.AnswerItem = answerItem
    End Sub

    Public ReadOnly Property Cache As clsCacheBase
    Public ReadOnly Property Socket As IWebsocket
    Public ReadOnly Property OriginalRequestText As String
    Public ReadOnly Property DataItem As JObject
    Public ReadOnly Property Method As JToken
    Public ReadOnly Property CallBackID As JToken

    ''' <summary>
    ''' If an Answer item is used, the current message is not forwarded to the client
    ''' and instead the generate answer is sent back directly.
    ''' 
    ''' Use the generator for a predefined message type to get a fast and easy way
    ''' to create an answer to that call.
    ''' 
    ''' E.g. <code>Return clsWebsocketRequestArgs.GenerateRequestArgs(cache, socket, data)</code>
    ''' </summary>
    ''' <returns></returns>
    Public Property AnswerItem As JObject

    ''' <summary>
    ''' Pulls the "m" and "c_id" fields that GenerateJObjectForSiMonWebsocket writes. A missing
    ''' field or a Nothing dataItem leaves Method or CallBackID as Nothing.
    ''' </summary>
    Public Shared Function GenerateRequestArgs(cache As clsCacheBase, socket As IWebsocket, dataItem As JObject, Optional originalRequestText As String = "", Optional answerItem As JObject = Nothing) As clsWebsocketRequestArgs

        Dim tCallbackID = dataItem?.GetValue("c_id")
        Dim tMethod = dataItem?.GetValue("m")

        Return New clsWebsocketRequestArgs(cache, socket, dataItem, originalRequestText, tMethod, tCallbackID, answerItem)
    End Function
End Class
