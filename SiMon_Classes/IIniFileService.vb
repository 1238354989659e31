''' <summary>
''' Reads the database settings (simon.jini or simon.ini) into a clsIniOutput.
''' </summary>
Public Interface IIniFileService
    Function ReadIniFile(filepath As String, ByRef output As clsIniOutput) As Boolean
    Function ReadDefaultIniFile(ByRef output As clsIniOutput) As Boolean
End Interface
