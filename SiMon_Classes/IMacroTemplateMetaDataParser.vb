''' <summary>
''' Reads the metadata of a macro template.
''' </summary>
Public Interface IMacroTemplateMetaDataParser
    Function TryGetFullMetaData(ByRef result As clsMacroTemplateMetaData) As Boolean
End Interface
