''' <summary>
''' Database engine of a configuration. The ini key DBTYPE=1 gives firebird and DBTYPE=2 gives
''' sqlserver. Firebase and MSSQL/MSSQLServer are the names the login screens use for the same two
''' engines; MSSQLXPress is a local SQL Server Express container.
''' </summary>
Public Enum enumDBType
    unknown = 0
    firebird = 1
    sqlserver = 2
    MSSQLXPress = 3
    Firebase = firebird
    MSSQL = sqlserver
    MSSQLServer = sqlserver
End Enum
