Imports System.IO
Imports SiMon_Classes

''' <summary>
''' Each test instance gets its own temporary folder, and Dispose deletes it. xUnit builds a fresh
''' instance for every test, so no two tests share files.
''' </summary>
Public Class IniFileServiceTests
    Implements IDisposable

    ''' <summary>
    ''' The folder is created when the instance is constructed. The "simonini" prefix only shapes
    ''' the generated folder name.
    ''' </summary>
    Private ReadOnly _Dir As String = Directory.CreateTempSubdirectory("simonini").FullName

    ''' <summary>
    ''' Writes the text under _Dir, overwriting any file of that name, and returns the full path
    ''' that the reader is then given.
    ''' </summary>
    Private Function WriteFile(name As String, content As String) As String
        Dim path = IO.Path.Combine(_Dir, name)
        File.WriteAllText(path, content)
        Return path
    End Function

    ''' <summary>
    ''' These are key=value lines split by lone line feeds. The "#DBH=old" line comes before the
    ''' real DBH line, and the reads below expect DBNameH to be "simonh", so a line starting with #
    ''' must not set a value.
    ''' </summary>
    Private Const IniText As String = "DBTYPE=2" & vbLf & "DBSERVERC=srvc" & vbLf & "DBSERVERH=srvh" & vbLf &
        "DBC=simonc" & vbLf & "#DBH=old" & vbLf & "DBH=simonh" & vbLf & "DBUserC=userc" & vbLf & "DBUserH=userh" & vbLf &
        "DBPassC=passc" & vbLf & "DBPassH=passh" & vbLf

    <Fact>
    Public Sub ReadsSimonIniAndSimonJini()
        ' One ReadIniFile call reads both the key=value .ini and the JSON .jini. It fills the
        ' ByRef output and returns whether the result is valid.
        Dim service As IIniFileService = New IniFileService()
        Dim ini As clsIniOutput = Nothing
        Dim iniPath = WriteFile("simon.ini", IniText)
        Assert.True(service.ReadIniFile(iniPath, ini))
        ' The file's keys (DBTYPE, DBC, DBH) differ from the property names (DBType, DBNameC,
        ' DBNameH). A DBTYPE of 2 comes out as enumDBType.sqlserver.
        Assert.Equal(enumDBType.sqlserver, ini.GLOBAL.DBType)
        Assert.Equal("simonh", ini.GLOBAL.DBNameH)
        ' The output also records where it came from, here a file and its exact path.
        Assert.Equal(IniFileOrigin.File, ini.OriginType)
        Assert.Equal(iniPath, ini.OriginFilePath)

        ' Marked values (the passwords) are decrypted on Windows only; elsewhere they stay as stored.
        Dim stored = If(OperatingSystem.IsWindows(), clsWinEncryption.Encrypt("secret"), "secret")
        Dim jini As clsIniOutput = Nothing
        ' The JSON form nests every setting under a GLOBAL object. Here a DBType of 1 maps to
        ' enumDBType.firebird.
        Dim jiniPath = WriteFile("simon.jini", "{""GLOBAL"":{""DBType"":1,""DBServerC"":""a"",""DBServerH"":""b"",""DBNameC"":""c"",""DBNameH"":""d""," &
                                 """DBUserC"":""e"",""DBUserH"":""f"",""DBPassC"":""" & stored & """,""DBPassH"":""" & stored & """}}")
        Assert.True(service.ReadIniFile(jiniPath, jini))
        Assert.Equal(enumDBType.firebird, jini.GLOBAL.DBType)
        Assert.Equal("secret", jini.GLOBAL.DBPassC)
        ' Every GLOBAL setting is filled in this file, so IsValidInit accepts it.
        Assert.True(jini.IsValidInit())
    End Sub

    <Fact>
    Public Sub ParserDecryptsOnlyMarkedValues()
        ' DBUserC and DBPassC get the same stored text, so the only difference in how they are
        ' handled is which key is marked.
        Dim stored = If(OperatingSystem.IsWindows(), clsWinEncryption.Encrypt("secret"), "not-decryptable")
        Dim path = WriteFile("marked.jini", "{""GLOBAL"":{""DBUserC"":""" & stored & """,""DBPassC"":""" & stored & """}}")
        Dim result = New IniJSONParser().ParseIni(path, True)
        Assert.Equal(stored, result.GLOBAL.DBUserC)
        ' The marked password field comes back changed from the stored text, while the user field
        ' is passed through unchanged.
        Assert.NotEqual(stored, result.GLOBAL.DBPassC)
        If OperatingSystem.IsWindows() Then Assert.Equal("secret", result.GLOBAL.DBPassC)
    End Sub

    <Fact>
    Public Sub IncompleteOrUntypedSettingsAreInvalid()
        ' The same service and the same ini variable are used for three reads in a row. Each read
        ' replaces what ini held before.
        Dim service As New IniFileService()
        Dim ini As clsIniOutput = Nothing
        ' Without DBPassH the file is read but not valid; the parsed data is still handed out.
        Assert.False(service.ReadIniFile(WriteFile("nopass.ini", IniText.Replace("DBPassH=passh", "")), ini))
        ' Even though the read returned False, the output still holds the values that were parsed.
        Assert.Equal("srvc", ini.GLOBAL.DBServerC)
        ' An unknown DBTYPE leaves the type unknown, which is invalid too.
        Assert.False(service.ReadIniFile(WriteFile("notype.ini", IniText.Replace("DBTYPE=2", "DBTYPE=7")), ini))
        ' DBTYPE=7 matches no known type, so DBType stays unknown.
        Assert.Equal(enumDBType.unknown, ini.GLOBAL.DBType)
        ' Before this call ini still held the previous result. For a missing file the reader sets
        ' it back to Nothing instead of leaving the old data in place.
        Assert.False(service.ReadIniFile(IO.Path.Combine(_Dir, "missing.ini"), ini))
        Assert.Null(ini)
    End Sub

    ''' <summary>
    ''' The recursive delete removes every file the test wrote, along with the folder itself.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_Dir, True)
    End Sub
End Class
