''' <summary>
''' The direction in which a value bar fills.
''' </summary>
Public Enum Orientation
    LeftToRight = 0
    RightToLeft
    TopToBottom
    BottomToTop
End Enum
