''' <summary>
''' Service to read and parse ini file in a given location
''' </summary>
''' <remarks>
''' for windows based PCs also a decryption of passwords is supported
''' </remarks>
Public Class IniFileService
    Implements IIniFileService


    ''' <summary>
    ''' Default files live in CommonApplicationData under this subdirectory, e.g.
    ''' CommonApplicationData\simon\simon.jini.
    ''' </summary>
    Public Const StorageLocationDirectoryName As String = "simon"
    Public Const DefaultIniName As String = "simon.ini"
    ''' <summary>
    ''' This is the JSON form of the default file, and it is tried before simon.ini.
    ''' </summary>
    Public Const DefaultJiniName As String = "simon.jini"

#Region "Properties"

    ''' <summary>
    ''' If no ini file can be found, a fail back is available to parse the local application directory (for windows PCs only)
    ''' </summary>
    Private ReadOnly _SearchForLocalIniFile As Boolean


#End Region


#Region "Public properties"
#End Region


#Region "New"

    ''' <summary>
    ''' When True, the default file is looked up only in the assembly directory instead of
    ''' CommonApplicationData. A single call never checks both locations.
    ''' </summary>
    Public Sub New(Optional searchForLocalIniFile As Boolean = False)
        _SearchForLocalIniFile = searchForLocalIniFile
    End Sub

#End Region


#Region "Public functions"

    ''' <summary>
    ''' JSON is tried first, then the key-value format, on the same path. On False, output can still
    ''' hold the last parsed but invalid result.
    ''' </summary>
    Public Function ReadIniFile(filepath As String, ByRef output As clsIniOutput) As Boolean Implements IIniFileService.ReadIniFile
        output = Nothing

        If TryCheckIniFile(filepath, IniType.json, output) Then
            If output IsNot Nothing Then
                Return True
            End If
        End If

        If TryCheckIniFile(filepath, IniType.ini, output) Then
            If output IsNot Nothing Then
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Read the default ini file. This ini file can either reside in the CommonApplicationData path or for an debug application environment in the local application directory
    ''' </summary>
    ''' <param name="output"></param>
    ''' <returns></returns>
    Public Function ReadDefaultIniFile(ByRef output As clsIniOutput) As Boolean Implements IIniFileService.ReadDefaultIniFile
        ' Same order as ReadIniFile, so simon.jini wins over simon.ini when both exist and are
        ' valid.
        output = Nothing

        If TryCheckDefaultIniFile(IniType.json, output) Then
            If output IsNot Nothing Then
                Return True
            End If
        End If

        If TryCheckDefaultIniFile(IniType.ini, output) Then
            If output IsNot Nothing Then
                Return True
            End If
        End If

        Return False
    End Function

#End Region


#Region "Checking functions (default and advanced"

    ''' <summary>
    ''' Basic check function for the default ini file
    ''' </summary>
    ''' <param name="checktype">The type of the ini to check, if more than one type is supported</param>
    ''' <returns></returns>
    Friend Function TryCheckDefaultIniFile(checktype As IniType, ByRef result As clsIniOutput) As Boolean
        Dim iniFile As String
        Dim parser As IniParserBase

        Select Case checktype

            Case IniType.ini
                iniFile = DefaultIniName
                parser = New IniRegexParser

            Case IniType.json
                iniFile = DefaultJiniName
                parser = New IniJSONParser

            Case Else
                Return False
        End Select

        Dim iniFilepath As String
        If _SearchForLocalIniFile Then
            iniFilepath = IO.Path.Combine(AssemblyDirectory, iniFile)
        Else
            iniFilepath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), StorageLocationDirectoryName, iniFile)
        End If

        If String.IsNullOrWhiteSpace(iniFilepath) Then
            Return False
        End If

        ' A missing file returns False without anything being logged.
        If Not IO.File.Exists(iniFilepath) Then
            Return False
        End If


        Return TryParseIniFile(iniFilepath, result, parser)

    End Function

    ''' <summary>
    ''' Basic check function for a available ini file
    ''' </summary>
    ''' <param name="filepath">The path to the ini file to check</param>
    ''' <param name="checktype">The type of the ini to check, if more than one type is supported</param>
    ''' <returns></returns>
    Friend Function TryCheckIniFile(filepath As String, checktype As IniType, ByRef result As clsIniOutput) As Boolean
        ' A missing file returns False before any parser is created, so nothing is logged.
        If Not IO.File.Exists(filepath) Then Return False

        Dim parser As IniParserBase

        Select Case checktype

            Case IniType.ini
                parser = New IniRegexParser

            Case IniType.json
                parser = New IniJSONParser

            Case Else
                Return False
        End Select


        Return TryParseIniFile(filepath, result, parser)

    End Function


    ''' <summary>
    ''' Read ini file, check the validity and output the result if it is a valid ini file
    ''' </summary>
    ''' <param name="inputPath">The path to the file</param>
    ''' <param name="ini">The extracted ini elements</param>
    ''' <param name="parser">The parser</param>
    ''' <returns>True, iff a valid ini file is available at the input path</returns>
    Friend Function TryParseIniFile(inputPath As String, ByRef ini As clsIniOutput, ByRef parser As IniParserBase) As Boolean
        ini = Nothing
        Try
            ' DB passwords are decrypted only on Windows. The Crypt value is decrypted by both
            ' parsers regardless of this flag.
            Dim statusDecrypt As Boolean = IsWindows()

            ' An empty file ends in the Catch with either parser and counts as invalid.
            Dim result As clsIniOutput = parser.ParseIni(inputPath, statusDecrypt)
            result.OriginType = IniFileOrigin.File
            result.OriginFilePath = inputPath
            ' ini is assigned before the validity check, so the caller receives the parsed data
            ' even when False is returned.
            ini = result

            Return result.IsValidInit()
        Catch ex As Exception
            ' Any exception from reading, parsing or decrypting is logged and reported as False
            ' instead of propagating.
            LogError(ex, True)
        End Try
        Return False
    End Function

#End Region

End Class
