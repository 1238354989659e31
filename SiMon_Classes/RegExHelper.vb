' Regex helpers that split a server:port string and read or strip XML comment blocks from XAML
' text.
Imports System.Text.RegularExpressions

Public Module RegExHelper
    ''' <summary>
    ''' Returns True with both outputs set only when a colon is followed by two to five digits. The
    ''' greedy server group takes everything before the last such colon, so "a:b:8080" gives server
    ''' "a:b" and port 8080.
    ''' </summary>
    Public Function ServerPortSplit(_line As String, ByRef _server As String, ByRef _port As Integer) As Boolean

        ' with the parseint applied, the default value is 0
        Dim regexServerPort As New Regex("(?<server>.*):(?<port>\d{2,5})")

        If String.IsNullOrEmpty(_line) Then
            Return False
        End If

        Dim match As Match = regexServerPort.Match(_line)

        If Not match.Success Then
            Return False
        End If

        Dim group As Group = match.Groups("port")

        If group Is Nothing Then
            Return False
        End If

        If Not Integer.TryParse(group.Value, _port) Then
            Return False
        End If

        group = match.Groups("server")
        If group Is Nothing Then
            Return False
        End If

        _server = group.Value
        Return True
    End Function

    ''' <summary>
    ''' Returns the trimmed text of the first comment only, or empty when there is none; Singleline
    ''' lets a comment span lines.
    ''' </summary>
    Public Function ExtractCommentContent(xaml As String) As String
        Dim pattern As String = "<!--(.*?)-->"

        Dim matches As MatchCollection = Regex.Matches(xaml, pattern, RegexOptions.Singleline)

        If matches.Count > 0 Then
            Return matches(0).Groups(1).Value.Trim()
        End If

        Return String.Empty
    End Function

    Public Function RemoveComments(xaml As String) As String
        Dim pattern As String = "<!--.*?-->"

        Return Regex.Replace(xaml, pattern, String.Empty, RegexOptions.Singleline)
    End Function

End Module
