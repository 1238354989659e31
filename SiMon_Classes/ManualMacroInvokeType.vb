''' <summary>
''' Kind of item a manual macro call names: a macro or a macro template.
''' </summary>
Public Enum ManualMacroInvokeType
    macro = 0
    macrovorlage = 1
End Enum
