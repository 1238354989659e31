Imports Newtonsoft.Json

''' <summary>
''' What a macro puts in place of one template placeholder: a data point (Standard) or a constant.
''' </summary>
Public Class clsMacroReplacesMetaData
    Public Enum enumReplacesInputType
        Standard = 0
        Constant = 1
    End Enum

    <JsonProperty(PropertyName:="inputType")>
    <JsonConverter(GetType(Converters.StringEnumConverter))>
    Public Property InputType As enumReplacesInputType

    <JsonProperty(PropertyName:="value")>
    Public Property Value As String
End Class
