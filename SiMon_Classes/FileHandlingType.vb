''' <summary>
''' File handling modes; OpenMode is value zero, the default.
''' </summary>
Public Enum FileHandlingType
    OpenMode
    SaveMode
    DirectConversion
End Enum
