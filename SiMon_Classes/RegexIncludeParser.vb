' Parses <SimonVis:simonInclude> tags with regular expressions into IncludeResult values that hold
' the schema name and the raw ReplaceTag text. There are two paths: the full SiMonIncludeRegex is
' used by GetIncludeResults, Replace and GetMatchResults, and the simpler _IncludeRegex, which
' handles only self-closing tags, is used by ReplaceSimple and GetMatchResultSimple. A match must
' be read by the method that belongs to the regex that produced it, because GetMatchResults looks
' groups up by SiMonIncludeRegex's group numbers.
Imports System.Text.RegularExpressions
Public Class RegexIncludeParser
    Private Const _ReplacesAGroupName As String = "replacesA"
    Private Const _ReplacesBGroupName As String = "replacesB"
    Private Const _IncludeAGroupName As String = "includeA"
    Private Const _IncludeBGroupName As String = "includeB"
    ''' <summary>
    ''' Accepts ReplaceTag either before IncludeSchema (A groups) or after it (B groups). The tag
    ''' may be self-closing or closed by &lt;/SimonVis:simonInclude&gt; with any content in between.
    ''' Schema names are limited to letters, digits and _ . % $ # -, so a name containing ':' does
    ''' not match.
    ''' </summary>
    Public Shared ReadOnly SiMonIncludeRegex As New Regex("\<SimonVis:simonInclude\s*(((ReplaceTag=""(?<replacesA>.*?)"")?\s+IncludeSchema=""(?<includeA>[A-Za-z0-9_\.%$#\-]+)"")|(IncludeSchema=""(?<includeB>[A-Za-z0-9_\.%$#\-]+)""\s+(ReplaceTag=""(?<replacesB>.*?)"")?))\s*((\/)|(\>[\s\S]*?\<\/SimonVis:simonInclude))\>")
    ''' <summary>
    ''' Group 1 holds all attribute text, newlines included, up to the first "/&gt;".
    ''' </summary>
    Private Shared ReadOnly _IncludeRegex As New Regex("<SimonVis:simonInclude([\s\S]+?)\/>")
    ''' <summary>
    ''' A literal space must come before the attribute name; group 1 of _IncludeRegex starts with
    ''' the separator after the tag name.
    ''' </summary>
    Private Shared ReadOnly _IncludeSchemaRegex As New Regex(" IncludeSchema=""(.+?)""")
    Private Shared ReadOnly _ReplaceTagRegex As New Regex(" ReplaceTag=""(.*?)""")

    Public Shared Function GetIncludeResults(input As String) As List(Of IncludeResult)
        Dim includes As New List(Of IncludeResult)
        If String.IsNullOrWhiteSpace(input) Then Return includes
        Dim matches As MatchCollection = SiMonIncludeRegex.Matches(input)
        If matches.Count = 0 Then Return includes
        For Each match As Match In matches.OfType(Of Match)()
            If match.Success Then
                includes.Add(GetMatchResults(match))
            End If
        Next

        Return includes
    End Function

    Public Shared Function ReplaceSimple(input As String, evaluator As MatchEvaluator) As String
        Return _IncludeRegex.Replace(input, evaluator)
    End Function

    Public Shared Function GetMatchResultSimple(match As Match) As IncludeResult
        If Not match.Success Then Return Nothing
        Dim tagAttributes = match.Groups(1).ToString()
        Dim schemaMatch = _IncludeSchemaRegex.Match(tagAttributes)
        Dim replaceTagMatch = _ReplaceTagRegex.Match(tagAttributes)
        Dim schemaName As String = ""
        Dim replaceTags As String = ""
        ' A tag without IncludeSchema yields Nothing, while a missing ReplaceTag leaves Replaces
        ' empty.
        If Not schemaMatch.Success Then Return Nothing
        schemaName = schemaMatch.Groups(1).ToString()
        If replaceTagMatch.Success Then
            replaceTags = replaceTagMatch.Groups(1).ToString()
        End If
        Return New IncludeResult(schemaName, replaceTags)
    End Function
    Public Shared Function Replace(input As String, evaluator As MatchEvaluator) As String
        Return SiMonIncludeRegex.Replace(input, evaluator)
    End Function
    Public Shared Function GetMatchResults(match As Match) As IncludeResult
        If Not match.Success Then Return Nothing
        Dim groups = match.Groups
        Dim includeA As String = GetGroupValueByGroupName(groups, _IncludeAGroupName)
        Dim includeB As String = GetGroupValueByGroupName(groups, _IncludeBGroupName)
        Dim replacesA As String = GetGroupValueByGroupName(groups, _ReplacesAGroupName)
        Dim replacesB As String = GetGroupValueByGroupName(groups, _ReplacesBGroupName)
        Dim anyAsHasValue As Boolean = Not String.IsNullOrWhiteSpace(includeA)
        Dim anyBsHasValue As Boolean = Not String.IsNullOrWhiteSpace(includeB)
        Dim anyA_ReplacesHasValue As Boolean = Not String.IsNullOrWhiteSpace(replacesA)
        Dim anyB_ReplacesHasValue As Boolean = Not String.IsNullOrWhiteSpace(replacesB)
        Dim schemaName As String = ""
        ' Only one alternation branch takes part in a match, so at most one of the A and B values
        ' is set. Whitespace-only values count as absent and leave the result empty.
        If anyAsHasValue Then
            schemaName = includeA
        End If
        If anyBsHasValue Then
            schemaName = includeB
        End If
        Dim replaces As String = ""
        If anyA_ReplacesHasValue Then
            replaces = replacesA
        End If
        If anyB_ReplacesHasValue Then
            replaces = replacesB
        End If
        Return New IncludeResult(schemaName, replaces)
    End Function

    Private Shared Function GetGroupValueByGroupName(groups As GroupCollection, groupName As String) As String
        ' If groupName is not valid, GroupNumberFromName returns -1.
        Dim groupNumber As Integer = SiMonIncludeRegex.GroupNumberFromName(groupName)
        If groupNumber = -1 Then Return ""
        ' Group numbers come from SiMonIncludeRegex, so the groups passed in must come from a
        ' match of that regex.
        Dim groupByName As Group = groups(groupNumber)
        If groupByName Is Nothing Then Return ""
        Return groupByName.Value()

    End Function
End Class
