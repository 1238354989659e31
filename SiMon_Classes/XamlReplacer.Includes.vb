Partial Public MustInherit Class XamlReplacer

    ''' <summary>
    ''' Replaces every include tag with its expanded schema; each replacer finds the tags its own way.
    ''' </summary>
    Protected MustOverride Function ReplaceIncludes(inputS As String, maybeStatic As Integer, Optional replaceTagArray() As String = Nothing) As ReplaceResult

End Class
