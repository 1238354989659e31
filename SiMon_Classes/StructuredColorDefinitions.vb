''' <summary>
''' Color identifiers with explicit values, accentGray 3 and systemDefault -1; the default zero has
''' no named member.
''' </summary>
Public Enum StructuredColorDefinitions
    accentGray = 3
    systemDefault = -1
End Enum
