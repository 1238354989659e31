Imports Newtonsoft.Json

''' <summary>
''' Reads the "'Meta: {json}" line of a macro's code into clsMacroMetaData.
''' </summary>
Public Class clsMacroMetaDataParser
    Public Const MetaLinePrefix As String = "'Meta:"

    Private ReadOnly _Macro As clsMacro
    Private ReadOnly _LogErrors As Boolean

    Public Sub New(macro As clsMacro, Optional logErrors As Boolean = False)
        _Macro = macro
        _LogErrors = logErrors
    End Sub

    Public Function TryGetFullMetaData(ByRef result As clsMacroMetaData) As Boolean
        result = GetFullMetaData()
        Return result IsNot Nothing
    End Function

    ''' <summary>
    ''' Nothing when the code has no meta line or its JSON cannot be read.
    ''' </summary>
    Public Function GetFullMetaData() As clsMacroMetaData
        Return ReadMetaLine(Of clsMacroMetaData)(_Macro?.MacroText, _LogErrors)
    End Function

    ''' <summary>
    ''' Deserialises the text after the first line that starts with "'Meta:".
    ''' </summary>
    Friend Shared Function ReadMetaLine(Of T As Class)(code As String, logErrors As Boolean) As T
        If String.IsNullOrWhiteSpace(code) Then Return Nothing
        Dim metaLine = code.Split(ControlChars.Lf).Select(Function(l) l.Trim()).FirstOrDefault(Function(l) l.StartsWith(MetaLinePrefix))
        If metaLine Is Nothing Then Return Nothing
        Try
            Return JsonConvert.DeserializeObject(Of T)(metaLine.Substring(MetaLinePrefix.Length))
        Catch ex As JsonException
            If logErrors Then LogError(ex, True)
            Return Nothing
        End Try
    End Function
End Class
