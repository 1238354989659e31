''' <summary>
''' Which bound of a diagram range a date string gives.
''' </summary>
Public Enum DateIdentifier
    FromDate = 0
    ToDate
End Enum
