''' <summary>
''' Two cutoff comparison modes; EQL is zero and is tested by IsEqual.
''' </summary>
Public Enum PERSECutoffMode
    EQL
    UNEQ
End Enum
