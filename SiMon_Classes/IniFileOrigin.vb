''' <summary>
''' Where a database configuration came from: a simon.ini/simon.jini file or a SQL Server container.
''' </summary>
Public Enum IniFileOrigin
    File = 0
    FromSQLSVR = 1
End Enum
