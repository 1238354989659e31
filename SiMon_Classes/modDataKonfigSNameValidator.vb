' Accepts only identifier-like names by checking them against one precompiled regular expression.
Imports System.Text.RegularExpressions

Public Module modDataKonfigSNameValidator

    ''' <summary>
    ''' At least two characters: a letter or underscore, then one or more letters, digits or
    ''' underscores; "a" fails, "_1" and "ab2" pass.
    ''' </summary>
    Private Const _ValidSNamePattern As String = "^[A-Za-z_][A-Za-z0-9_]+$"
    Private ReadOnly _ValidSNameRegex As Regex = New Regex(_ValidSNamePattern)
    Public Function IsValidSName(dksname As String) As Boolean

        If String.IsNullOrWhiteSpace(dksname) Then Return False

        Return _ValidSNameRegex.IsMatch(dksname)
    End Function

End Module
