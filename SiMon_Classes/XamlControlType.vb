''' <summary>
''' Control types that a SimonControlName attribute can name.
''' </summary>
Public Enum XamlControlType
    None = 0
End Enum
