' Expands self-closing <SimonVis:simonInclude> tags in a single Regex.Replace pass and collects
' the schema names it pulls in. A MatchEvaluator closure parses each tag and fetches its markup
' from the base class. It also updates the captured maybeStatic and include set as the matches are
' visited.
Imports System.Text.RegularExpressions

Public Class RegexXamlReplacer
    Inherits XamlReplacer
    Public Sub New(cache As clsCacheBase, userTag As String)
        MyBase.New(cache, userTag, False)
    End Sub

    Protected Overrides Function ReplaceIncludes(inputS As String, maybeStatic As Integer, Optional replaceTagArray() As String = Nothing) As ReplaceResult
        Dim returnS As String = inputS
        Dim myIncludes As New HashSet(Of String)
        Try
            Dim myReplacer As New MatchEvaluator(Function(match As Match) As String
                                                     Dim parsedInclude = RegexIncludeParser.GetMatchResultSimple(match)
                                                     ' A tag with no IncludeSchema becomes an XML comment
                                                     ' instead of being dropped.
                                                     If parsedInclude Is Nothing Then Return "<!-- missing include -->"
                                                     Dim schemaName = parsedInclude.Schema
                                                     ' Split always returns an array: an absent
                                                     ' ReplaceTag gives one empty string, and a value
                                                     ' without '|' gives one element.
                                                     Dim replaceTags = parsedInclude.Replaces.Split("|"c)
                                                     Dim replaceResult As ReplaceResult
                                                     If schemaName.Contains("DK:") Then
                                                         replaceResult = HandleDKAsNewSchema(schemaName, replaceTags)
                                                         ' A "DK:" include forces maybeStatic to 0 and is not
                                                         ' added to the include set.
                                                         maybeStatic = 0
                                                     Else
                                                         replaceResult = ReplaceCachedSchema(schemaName, maybeStatic, replaceTags)
                                                         maybeStatic = SetStaticVariable(maybeStatic, replaceResult.MayBeStatic)
                                                         myIncludes.Add(schemaName)
                                                         For Each s As String In replaceResult.Includes
                                                             myIncludes.Add(s)
                                                         Next
                                                     End If

                                                     Return replaceResult.Replacement
                                                 End Function)
            ' Regex.Replace matches only the original input, so include tags inside a replacement
            ' are not expanded by this pass.
            returnS = RegexIncludeParser.ReplaceSimple(returnS, myReplacer)
        Catch ex As Exception
            LogError(ex, True)
        End Try

        ' After a logged exception, returnS still holds the unchanged input, but the includes
        ' gathered so far are still returned.
        Return New ReplaceResult(returnS, maybeStatic, myIncludes)
    End Function


End Class
