''' <summary>
''' Category of a database wrapper function.
''' </summary>
Public Enum DBWFunctionType
    none = 0
End Enum
