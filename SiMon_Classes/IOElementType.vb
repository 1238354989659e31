''' <summary>
''' Whether a template IO definition is an input or an output of the macro.
''' </summary>
Public Enum IOElementType
    Input = 0
    Output = 1
End Enum
