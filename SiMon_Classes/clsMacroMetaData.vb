Imports Newtonsoft.Json

''' <summary>
''' Metadata of a macro, read from its "'Meta: {json}" line: the template it uses, extra trigger
''' data points and, per template placeholder (PName), what replaces it.
''' </summary>
Public Class clsMacroMetaData
    <JsonProperty(PropertyName:="macroTemplate")>
    Public Property MacroTemplate As String = ""

    <JsonProperty(PropertyName:="triggerDK")>
    Public Property MacroTriggerDKs As New List(Of String)

    <JsonProperty(PropertyName:="replaces")>
    Public Property Replaces As New Dictionary(Of String, clsMacroReplacesMetaData)
End Class
