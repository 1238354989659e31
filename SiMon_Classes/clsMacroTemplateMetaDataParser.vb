''' <summary>
''' Reads the "'Meta: {json}" line of a macro template's code into clsMacroTemplateMetaData.
''' </summary>
Public Class clsMacroTemplateMetaDataParser
    Implements IMacroTemplateMetaDataParser

    Private ReadOnly _Template As clsMacroVorlage
    Private ReadOnly _LogErrors As Boolean

    Public Sub New(template As clsMacroVorlage, Optional logErrors As Boolean = False)
        _Template = template
        _LogErrors = logErrors
    End Sub

    ''' <summary>
    ''' False, with result Nothing, when the code has no meta line or its JSON cannot be read.
    ''' </summary>
    Public Function TryGetFullMetaData(ByRef result As clsMacroTemplateMetaData) As Boolean Implements IMacroTemplateMetaDataParser.TryGetFullMetaData
        result = clsMacroMetaDataParser.ReadMetaLine(Of clsMacroTemplateMetaData)(_Template?.MacroText, _LogErrors)
        Return result IsNot Nothing
    End Function
End Class
