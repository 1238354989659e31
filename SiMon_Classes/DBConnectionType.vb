''' <summary>
''' Which of the host's database connections a database wrapper call uses.
''' </summary>
Public Enum DBConnectionType
    normal = 0
End Enum
