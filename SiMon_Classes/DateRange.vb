''' <summary>
''' Kind of a diagram date: not set, an absolute date or a date relative to now or today.
''' </summary>
Public Enum DateRange
    Unset = 0
    Absolute
    Relative
End Enum
