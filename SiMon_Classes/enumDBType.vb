''' <summary>
''' Database engine of a configuration. The ini key DBTYPE=1 gives firebird and DBTYPE=2 gives
''' sqlserver; MSSQLXPress is a local SQL Server Express container.
''' </summary>
Public Enum enumDBType
    unknown = 0
    firebird = 1
    sqlserver = 2
    MSSQLXPress = 3
End Enum
