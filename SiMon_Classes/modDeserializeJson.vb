' Generic wrapper that turns a JSON string into a TOut using Json.NET.
Imports Newtonsoft.Json

Public Module modDeserializeJson

    Public Function DeserializeJson(Of TOut)(value As String) As TOut
        Return JsonConvert.DeserializeObject(Of TOut)(value)
    End Function
End Module
