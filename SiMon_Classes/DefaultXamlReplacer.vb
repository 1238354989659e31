''' <summary>
''' Expands every &lt;SimonVis:simonInclude&gt; tag in a XAML string by plain string searching until
''' no such tag is left. ReplaceIncludes cuts each tag out with GetReplaceString and reads its
''' ReplaceTag list with GetArrayOfReplaceTags and its IncludeSchema value with GetSchemaName. It
''' then gets the markup from the base class: through HandleDKAsNewSchema for names containing
''' "DK:", otherwise through ReplaceCachedSchema. Each search restarts from the start of the
''' rewritten text, so include tags brought in by a replacement are expanded on later passes.
''' </summary>
Public Class DefaultXamlReplacer
    Inherits XamlReplacer

    Public Sub New(cache As clsCacheBase, userTag As String)
        MyBase.New(cache, userTag, False)
    End Sub

    Protected Overrides Function ReplaceIncludes(inputS As String, maybeStatic As Integer, Optional replaceTagArray() As String = Nothing) As ReplaceResult
        Dim returnS As String = inputS
        Try

            If returnS Is Nothing Then
                returnS = ""
            End If
            Dim startPos = returnS.IndexOf("<SimonVis:simonInclude")
            While startPos >= 0
                replaceTagArray = Nothing
                Dim searchString = GetReplaceString(returnS, startPos)

                Dim replacement As String = ""
                replaceTagArray = GetArrayOfReplaceTags(searchString)
                'common search string
                startPos = searchString.IndexOf("IncludeSchema=""")
                If startPos > 0 Then
                    Dim schemaName = GetSchemaName(searchString, startPos)
                    Dim replaceResult As ReplaceResult
                    If schemaName.Contains("DK:") Then
                        replaceResult = HandleDKAsNewSchema(schemaName, replaceTagArray)
                    Else
                        replaceResult = ReplaceCachedSchema(schemaName, maybeStatic, replaceTagArray)
                    End If
                    replacement = replaceResult.Replacement
                    ' Each include overwrites maybeStatic, so the returned value comes from the
                    ' last include processed.
                    maybeStatic = replaceResult.MayBeStatic
                End If
                ' String.Replace swaps every copy of this exact tag text at once. A tag without
                ' IncludeSchema is replaced by an empty string.
                returnS = returnS.Replace(searchString, replacement)
                startPos = returnS.IndexOf("<SimonVis:simonInclude")
            End While
        Catch ex As Exception
            LogError(ex, True)
        End Try
        Return New ReplaceResult(returnS, maybeStatic, Nothing)
    End Function

    Friend Function GetReplaceString(returnValue As String, startIndex As Integer) As String
        If String.IsNullOrWhiteSpace(returnValue) OrElse startIndex < 0 OrElse startIndex >= returnValue.Length Then
            Return ""
        End If
        Dim idxEnd = returnValue.IndexOf(">", startIndex + 1)
        If idxEnd < 0 Then Return ""
        ' idxEnd is at least startIndex + 1, so reading from idxEnd - 1 stays inside the string. A
        ' self-closing tag ends at its first '>'; otherwise the cut runs to the second '>' after
        ' the start.
        If returnValue.Substring(idxEnd - 1, 2) = "/>" Then
            Return returnValue.Substring(startIndex, idxEnd - startIndex + 1)
        End If
        idxEnd = returnValue.IndexOf(">", idxEnd + 1)
        If idxEnd < 0 Then Return ""
        Return returnValue.Substring(startIndex, idxEnd - startIndex + 1)
    End Function

    Friend Function GetArrayOfReplaceTags(replaceString As String) As String()
        If replaceString Is Nothing Then Return Nothing
        Dim replTagIdxStart = replaceString.IndexOf("ReplaceTag=""")
        If replTagIdxStart > 0 Then
            ' 12 is the length of ReplaceTag=" so the value starts after the quote. For example,
            ' ReplaceTag="a | b" gives {"a","b"}, while a value without '|', such as "a", gives
            ' Nothing.
            Dim replTagIdxEnd = replaceString.IndexOf("""", replTagIdxStart + 12)
            If replTagIdxEnd < 0 Then Return Nothing
            Dim strReplaceTagArray As String = replaceString.Substring(replTagIdxStart + 12, replTagIdxEnd - replTagIdxStart - 12)
            If Not String.IsNullOrWhiteSpace(strReplaceTagArray) AndAlso strReplaceTagArray.Contains("|") Then
                Dim replaceTagArrayOfStrings = strReplaceTagArray.Split("|"c)
                Return replaceTagArrayOfStrings.Select(Function(tag) tag.Trim()).ToArray()
            End If
        End If
        Return Nothing
    End Function
    Friend Function GetSchemaName(replaceString As String, startIndex As Integer) As String
        If String.IsNullOrWhiteSpace(replaceString) OrElse startIndex < 0 OrElse startIndex > replaceString.Length OrElse replaceString.Length < 15 Then Return ""
        ' 15 is the length of IncludeSchema=" so startIndex must point at the attribute name. The
        ' schema name runs up to the next quote.
        Dim idxEnd = replaceString.IndexOf("""", startIndex + 15)
        If idxEnd < 0 Then Return ""
        Return replaceString.Substring(startIndex + 15, idxEnd - startIndex - 15)
    End Function
End Class
