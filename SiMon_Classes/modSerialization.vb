Imports Newtonsoft.Json

''' <summary>
''' Writes objects as JSON for the websocket messages; modDeserializeJson reads them back.
''' </summary>
Public Module modSerialization

    Public Function Serialize(Of TIn)(value As TIn) As String
        Return JsonConvert.SerializeObject(value)
    End Function

End Module
