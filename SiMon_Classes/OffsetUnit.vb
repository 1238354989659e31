''' <summary>
''' Unit of a relative diagram date offset, as written in "today|-3|days".
''' </summary>
Public Enum OffsetUnit
    Minutes = 0
    Hours
    Days
    Months
    Years
End Enum
