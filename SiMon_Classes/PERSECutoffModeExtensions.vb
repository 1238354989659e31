''' <summary>
''' IsEqual returns True only for EQL, so every other value gives False.
''' </summary>
Public Module PERSECutoffModeExtensions
    <Runtime.CompilerServices.Extension()>
    Public Function IsEqual(cutoffMode As PERSECutoffMode) As Boolean
        Return cutoffMode = PERSECutoffMode.EQL
    End Function
End Module
