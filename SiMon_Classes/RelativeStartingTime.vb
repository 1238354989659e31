''' <summary>
''' Start of a relative diagram date, written "now" or "today".
''' </summary>
Public Enum RelativeStartingTime
    Now = 0
    Today
End Enum
