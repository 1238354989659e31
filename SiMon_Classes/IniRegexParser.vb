' Turns a classic key=value settings file into clsIniOutput by running one shared,
' case-insensitive regex per key over the whole text. Each getter takes the first match whose key
' is not commented out by a preceding '#' and trims the captured rest of the line. If nothing
' matches, it falls back to an empty string, to unknown for the database type, or to Nothing for
' the Crypt key. ParseIniContent calls every getter and assembles the results into a single
' clsIniOutputData under GLOBAL, so a file missing every key still yields a complete object with
' empty values.
Imports System.Security
Imports System.Text.RegularExpressions
Imports CryptoLib


Public Class IniRegexParser
    Inherits IniParserBase


    ''' <summary>
    ''' Value returned by every string getter when its key is missing or not captured.
    ''' </summary>
    Private Const _StringDefaultValue As String = ""

    'Regex expression for the database type 1 = Firebird, 2 = SQLServer
    Private Shared ReadOnly _DBTypeRegex As New Regex("(?<!\s*#\s*)DBTYPE=([12]{1})", RegexOptions.IgnoreCase)
    ''' <summary>
    ''' Each pattern's negative lookbehind rejects a key preceded by '#' and optional whitespace, so
    ''' "# DBSUBTYPE=x" is skipped. "#note DBSUBTYPE=x" still matches, because text other than
    ''' whitespace sits between '#' and the key. The patterns are not anchored to line starts, and
    ''' (.*) stops at a newline but keeps a trailing carriage return, which the getters' Trim
    ''' removes.
    ''' </summary>
    Private Shared ReadOnly _DBSubTypeRegex As New Regex("(?<!\s*#\s*)DBSUBTYPE=(.*)", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Server keys use the suffixes C, H and D; the same three suffixes recur in the name, user and
    ''' password keys below.
    ''' </summary>
    Private Shared ReadOnly _DBServerCRegex As New Regex("(?<!\s*#\s*)DBSERVERC=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBServerHRegex As New Regex("(?<!\s*#\s*)DBSERVERH=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBServerDRegex As New Regex("(?<!\s*#\s*)DBSERVERD=(.*)", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Shared and read-only, so each pattern is built once per type and reused by every parser
    ''' instance.
    ''' </summary>
    Private Shared ReadOnly _DBCRegex As New Regex("(?<!\s*#\s*)DBC=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBHRegex As New Regex("(?<!\s*#\s*)DBH=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBDRegex As New Regex("(?<!\s*#\s*)DBD=(.*)", RegexOptions.IgnoreCase)

    Private Shared ReadOnly _DBUserCRegex As New Regex("(?<!\s*#\s*)DBUserC=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBUserHRegex As New Regex("(?<!\s*#\s*)DBUserH=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBUserDRegex As New Regex("(?<!\s*#\s*)DBUserD=(.*)", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Password keys; their values are decrypted only when ParseIniContent is asked to.
    ''' </summary>
    Private Shared ReadOnly _DBPassCRegex As New Regex("(?<!\s*#\s*)DBPassC=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBPassHRegex As New Regex("(?<!\s*#\s*)DBPassH=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBPassDRegex As New Regex("(?<!\s*#\s*)DBPassD=(.*)", RegexOptions.IgnoreCase)

    Private Shared ReadOnly _DBCryptRegex As New Regex("(?<!\s*#\s*)Crypt=(.*)", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Key for the logging directory, read without any decryption.
    ''' </summary>
    Private Shared ReadOnly _LoggingLocationRegex As New Regex("(?<!\s*#\s*)LoggingDirectory=(.*)", RegexOptions.IgnoreCase)


    ''' <summary>
    ''' Holds no state; all patterns are shared, so one instance can parse any number of files.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Read the ini file and parse it to an data structure if the inipath leads to an existing file. 
    ''' </summary>
    ''' <param name="iniPath">The path to the ini file</param>
    ''' <param name="decryptPasswords">Defined if the passwords should be decrypted</param>
    ''' <returns>If a ini filepath is given, which does not lead to an ini file, an empty output data structure will be returned. Otherwise an parsed ini file as output data structure. If some values are empty, some default values will be applied</returns>
    Public Overrides Function ParseIni(iniPath As String, decryptPasswords As Boolean) As clsIniOutput
        ' A missing file gives an empty clsIniOutput, whereas empty file content makes
        ' ParseIniContent return Nothing.
        If Not IO.File.Exists(iniPath) Then
            Return New clsIniOutput
        End If

        Dim iniContent As String = IO.File.ReadAllText(iniPath)

        ' Delegates to ParseIniContent, which holds all the parsing so it can also be called on
        ' text that did not come from a file.
        Return ParseIniContent(iniContent, decryptPasswords)
    End Function

    ''' <summary>
    ''' Parse the content of the ini file if the ini content is non empty, not nothing and not a whitespace. If all values are not valid, an ini output object will be generated with default values.
    ''' </summary>
    ''' <param name="iniContent">The content to parse</param>
    ''' <param name="decryptPasswords">Defined if the passwords should be decrypted</param>
    ''' <returns>If the content is empty, whitespace or nothing, nothing will be returned. An parsed ini file as output data structure. If some values are empty, some default values will be applied</returns>
    Friend Function ParseIniContent(iniContent As String, decryptPasswords As Boolean) As clsIniOutput
        ' With Nothing here, IniFileService.TryParseIniFile fails when it sets OriginType, so that
        ' caller ends up logging and returning False.
        If String.IsNullOrWhiteSpace(iniContent) Then
            Return Nothing
        End If

        ' Each getter scans the entire text on its own, so key order in the file is irrelevant and
        ' duplicate keys resolve to the first uncommented occurrence.
        Dim dbType As enumDBType = GetDBType(iniContent)
        Dim dbSubType As String = GetDBSubType(iniContent)

        Dim dbServerC As String = GetDBServerC(iniContent)
        Dim dbServerH As String = GetDBServerH(iniContent)
        Dim dbServerD As String = GetDBServerD(iniContent)

        ' Name values come from the short keys DBC, DBH and DBD.
        Dim dbNameC As String = GetDBNameC(iniContent)
        Dim dbNameH As String = GetDBNameH(iniContent)
        Dim dbNameD As String = GetDBNameD(iniContent)

        Dim dbUserC As String = GetDBUserC(iniContent)
        Dim dbUserH As String = GetDBUserH(iniContent)
        Dim dbUserD As String = GetDBUserD(iniContent)

        ' Only these three values depend on decryptPasswords; the Crypt key below is decrypted
        ' regardless.
        Dim dbPassC As String = GetDBPassC(iniContent, decryptPasswords)
        Dim dbPassH As String = GetDBPassH(iniContent, decryptPasswords)
        Dim dbPassD As String = GetDBPassD(iniContent, decryptPasswords)

        Dim pw As SecureString = GetCrypt(iniContent)

        Dim loggingPath As String = GetLoggingDirectory(iniContent)

        ' This parser does not copy Crypt into GLOBAL.Crypt; its decrypted form goes only to
        ' CryptPW.
        Dim result = New clsIniOutput With {
            .GLOBAL = New clsIniOutputData With {
                .DBType = dbType,
                .DBSubType = dbSubType,
                .DBServerC = dbServerC,
                .DBServerH = dbServerH,
                .DBServerD = dbServerD,
                .DBUserC = dbUserC,
                .DBUserH = dbUserH,
                .DBUserD = dbUserD,
                .DBPassC = dbPassC,
                .DBPassH = dbPassH,
                .DBPassD = dbPassD,
                .DBNameC = dbNameC,
                .DBNameH = dbNameH,
                .DBNameD = dbNameD,
                .LoggingDirectory = loggingPath
            }
        }

        ' A missing Crypt key leaves CryptPW at whatever clsIniOutput sets by default.
        If pw IsNot Nothing Then
            result.CryptPW = pw
        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns unknown for a missing, commented or non-1/2 value.
    ''' </summary>
    Friend Function GetDBType(iniContent As String) As enumDBType
        Dim result As enumDBType = enumDBType.unknown

        ' Example: "DBTYPE=2" captures "2" and gives sqlserver. "dbtype=12" still matches,
        ' captures only "1" and gives firebird. "DBTYPE=3" fails the pattern and gives unknown.
        Dim dbMatch = _DBTypeRegex.Match(iniContent)

        If Not dbMatch.Success Then
            Return result
        End If

        ' Every pattern has exactly one capture group, so a successful match has two groups and
        ' index 1 is safe to read.
        If dbMatch.Groups.Count <= 1 Then
            Return result
        End If

        Dim typeString As String = dbMatch.Groups(1).Value

        Select Case typeString
            Case "1"
                Return enumDBType.firebird
            Case "2"
                Return enumDBType.sqlserver
        End Select

        Return result
    End Function

    Friend Function GetDBSubType(iniContent As String) As String
        Dim errorOutput As String = _StringDefaultValue

        Dim dbMatch = _DBSubTypeRegex.Match(iniContent)

        If Not dbMatch.Success Then
            Return errorOutput
        End If

        If dbMatch.Groups.Count <= 1 Then
            Return errorOutput
        End If

        Dim typeString As String = dbMatch.Groups(1).Value

        ' A value of only spaces collapses to the empty default, the same as a missing key.
        If String.IsNullOrWhiteSpace(typeString) Then
            Return errorOutput
        End If

        ' Trimmed, so "DBSUBTYPE= x " returns "x".
        Return typeString.Trim
    End Function

    Friend Function GetDBServerC(iniContent As String) As String
        Dim errorOutput As String = _StringDefaultValue

        Dim dbMatchC = _DBServerCRegex.Match(iniContent)

        If Not dbMatchC.Success Then
            Return errorOutput
        End If

        If dbMatchC.Groups.Count <= 1 Then
            Return errorOutput
        End If

        ' Example: "DBServerC=  host1 " followed by CR LF captures "  host1 " plus CR, and Trim
        ' returns "host1".
        Return dbMatchC.Groups(1).Value.Trim()
    End Function

    Friend Function GetDBServerH(iniContent As String) As String
        Dim errorOutput As String = _StringDefaultValue


        Dim dbMatchH = _DBServerHRegex.Match(iniContent)

        If Not dbMatchH.Success Then
            Return errorOutput
        End If

        If dbMatchH.Groups.Count <= 1 Then
            Return errorOutput
        End If

        Return dbMatchH.Groups(1).Value.Trim()
    End Function

    Friend Function GetDBServerD(iniContent As String) As String
        Dim errorOutput As String = _StringDefaultValue

        Dim dbMatchD = _DBServerDRegex.Match(iniContent)

        If Not dbMatchD.Success Then
            Return errorOutput
        End If

        If dbMatchD.Groups.Count <= 1 Then
            Return errorOutput
        End If

        Return dbMatchD.Groups(1).Value.Trim()
    End Function

    ''' <summary>
    ''' Matches the key DBC=, not the longer DBServerC= or DBUserC= keys, whose text does not
    ''' contain "DBC=".
    ''' </summary>
    Friend Function GetDBNameC(iniContent As String) As String
        Dim errorOutput As String = _StringDefaultValue

        Dim match = _DBCRegex.Match(iniContent)
        If Not match.Success Then
            Return errorOutput
        End If

        If match.Groups.Count <= 1 Then
            Return errorOutput
        End If

        Return match.Groups(1).Value.Trim()

    End Function

    Friend Function GetDBNameH(iniContent As String) As String
        Dim errorOutput As String = _StringDefaultValue

        Dim match = _DBHRegex.Match(iniContent)
        If Not match.Success Then
            Return errorOutput
        End If

        If match.Groups.Count <= 1 Then
            Return errorOutput
        End If

        Return match.Groups(1).Value.Trim()

    End Function

    Friend Function GetDBNameD(iniContent As String) As String
        Dim errorOutput As String = _StringDefaultValue

        Dim match = _DBDRegex.Match(iniContent)
        If Not match.Success Then
            Return errorOutput
        End If

        If match.Groups.Count <= 1 Then
            Return errorOutput
        End If

        Return match.Groups(1).Value.Trim()

    End Function

    Friend Function GetDBUserC(iniContent As String) As String
        Dim errorOutput As String = _StringDefaultValue

        ' User keys are matched case-insensitively, so "dbuserc=" in the file counts too.
        Dim match = _DBUserCRegex.Match(iniContent)
        If Not match.Success Then
            Return errorOutput
        End If

        If match.Groups.Count <= 1 Then
            Return errorOutput
        End If

        Return match.Groups(1).Value.Trim()

    End Function

    Friend Function GetDBUserH(iniContent As String) As String
        Dim errorOutput As String = _StringDefaultValue

        Dim match = _DBUserHRegex.Match(iniContent)
        If Not match.Success Then
            Return errorOutput
        End If

        If match.Groups.Count <= 1 Then
            Return errorOutput
        End If

        Return match.Groups(1).Value.Trim()

    End Function

    Friend Function GetDBUserD(iniContent As String) As String
        Dim errorOutput As String = _StringDefaultValue

        Dim match = _DBUserDRegex.Match(iniContent)
        If Not match.Success Then
            Return errorOutput
        End If

        If match.Groups.Count <= 1 Then
            Return errorOutput
        End If

        Return match.Groups(1).Value.Trim()

    End Function

    ''' <summary>
    ''' The captured value is trimmed before decryption, so padding around the stored text is
    ''' ignored.
    ''' </summary>
    Friend Function GetDBPassC(iniContent As String, decryptPassword As Boolean) As String
        Dim errorOutput As String = _StringDefaultValue

        Dim match = _DBPassCRegex.Match(iniContent)
        If Not match.Success Then
            Return errorOutput
        End If

        If match.Groups.Count <= 1 Then
            Return errorOutput
        End If

        ' With decryption off, the raw stored text is returned unchanged apart from trimming.
        If Not decryptPassword Then
            Return match.Groups(1).Value.Trim()
        End If

        Return DecryptPasswordString(match.Groups(1).Value.Trim())

    End Function

    Friend Function GetDBPassH(iniContent As String, decryptPassword As Boolean) As String
        Dim errorOutput As String = _StringDefaultValue

        Dim match = _DBPassHRegex.Match(iniContent)
        If Not match.Success Then
            Return errorOutput
        End If

        If match.Groups.Count <= 1 Then
            Return errorOutput
        End If

        If Not decryptPassword Then
            Return match.Groups(1).Value.Trim()
        End If

        Return DecryptPasswordString(match.Groups(1).Value.Trim())

    End Function

    Friend Function GetDBPassD(iniContent As String, decryptPassword As Boolean) As String
        Dim errorOutput As String = _StringDefaultValue

        Dim match = _DBPassDRegex.Match(iniContent)
        If Not match.Success Then
            Return errorOutput
        End If

        If match.Groups.Count <= 1 Then
            Return errorOutput
        End If

        If Not decryptPassword Then
            Return match.Groups(1).Value.Trim()
        End If

        Return DecryptPasswordString(match.Groups(1).Value.Trim())

    End Function

    ''' <summary>
    ''' Returns Nothing when the key is absent; otherwise the trimmed value is decrypted and wrapped
    ''' in a SecureString, independent of any decryption flag.
    ''' </summary>
    Friend Function GetCrypt(iniContent As String) As SecureString
        Dim errorOutput As SecureString = Nothing

        Dim match = _DBCryptRegex.Match(iniContent)
        If Not match.Success Then
            Return errorOutput
        End If

        If match.Groups.Count <= 1 Then
            Return errorOutput
        End If

        Return SecureStrings.ConvertToSecureString(DecryptPasswordString(match.Groups(1).Value.Trim()))

    End Function

    ''' <summary>
    ''' Same lookup as the other string keys; a missing LoggingDirectory key yields an empty path,
    ''' not a default folder.
    ''' </summary>
    Friend Function GetLoggingDirectory(iniContent As String) As String
        Dim errorOutput As String = _StringDefaultValue

        Dim match = _LoggingLocationRegex.Match(iniContent)
        If Not match.Success Then
            Return errorOutput
        End If

        If match.Groups.Count <= 1 Then
            Return errorOutput
        End If

        Return match.Groups(1).Value.Trim()
    End Function

End Class
