''' <summary>
''' Expands schema XAML templates; collects messages about schemas it could not find.
''' </summary>
Public Interface IXamlReplacer
    Function GetErrorMessages() As List(Of String)
    Sub ClearErrorMessages()
    Function ReplaceUserTag(schemaString As String) As String
End Interface
