''' <summary>
''' TimeIsUp is True only when startingTime plus the span falls strictly before upConditionDate.
''' </summary>
Public Module modDateTimeExtensions
    <Runtime.CompilerServices.Extension()>
    Public Function TimeIsUp(startingTime As Date, time As TimeSpan, upConditionDate As Date) As Boolean
        Return (startingTime + time) < upConditionDate
    End Function
End Module
