''' <summary>
''' A system setting of the host that the database wrapper can read.
''' </summary>
Public Enum XNSystemValue
    None = 0
End Enum
