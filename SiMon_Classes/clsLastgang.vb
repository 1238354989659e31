''' <summary>
''' A load profile that the host's macros compute from a reference data point.
''' </summary>
Public Class clsLastgang
    Public Enum CalculationMode
        interval = 0
    End Enum
End Class
