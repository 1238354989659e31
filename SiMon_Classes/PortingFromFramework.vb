Public Module PortingFromFramework

    Public Enum DateInterval
        Second
        Minute
        Hour
        Day
        Month
        Year
    End Enum

    ''' <summary>
    ''' DateDiff: Second, Minute, Hour and Day come from the elapsed TimeSpan and are rounded by
    ''' CLng to the nearest whole number (ties go to even), so 90 seconds asked for as Minute gives
    ''' TotalMinutes 1.5, which becomes 2. These results are negative when EndDate is before
    ''' StartDate.
    ''' </summary>
    Public Function DateDiff(ByVal Interval As DateInterval,
                             ByVal StartDate As Date,
                             ByVal EndDate As Date) As Long
        Dim lngDateDiffValue As Long = 0
        Dim objTimeSpan As System.TimeSpan = EndDate.Subtract(StartDate)

        Select Case Interval
            Case DateInterval.Second : lngDateDiffValue =
                     CLng(objTimeSpan.TotalSeconds)
            Case DateInterval.Minute : lngDateDiffValue =
                     CLng(objTimeSpan.TotalMinutes)
            Case DateInterval.Hour : lngDateDiffValue =
                     CLng(objTimeSpan.TotalHours)
            Case DateInterval.Day : lngDateDiffValue =
                     CLng(objTimeSpan.TotalDays)
            ' Month and Year use only the calendar fields, ignore days and time, and are made
            ' non-negative by Math.Abs; e.g. two years later but three months earlier gives 2*12 +
            ' (-3) = 21, and the last day of one month to the first of the next counts as 1 month.
            Case DateInterval.Month : lngDateDiffValue =
                     CLng(Math.Abs(((EndDate.Year - StartDate.Year) * 12) + (EndDate.Month - StartDate.Month)))
            Case DateInterval.Year : lngDateDiffValue =
                     CLng(Math.Abs(EndDate.Year - StartDate.Year))
        End Select
        Return lngDateDiffValue
    End Function

    ''' <summary>
    ''' Count may be negative to go back in time; AddMonths and AddYears clamp the day to the target
    ''' month's length. An Interval value outside the enum returns StartDate unchanged.
    ''' </summary>
    Public Function DateAdd(ByVal Interval As DateInterval,
                            ByVal Count As Integer,
                            ByVal StartDate As Date) As Date
        Dim resultDate As Date = StartDate

        Select Case Interval
            Case DateInterval.Second : resultDate =
                     StartDate.AddSeconds(Count)
            Case DateInterval.Minute : resultDate =
                     StartDate.AddMinutes(Count)
            Case DateInterval.Hour : resultDate =
                     StartDate.AddHours(Count)
            Case DateInterval.Day : resultDate =
                     StartDate.AddDays(Count)
            Case DateInterval.Month : resultDate =
                     StartDate.AddMonths(Count)
            Case DateInterval.Year : resultDate =
                     StartDate.AddYears(Count)
        End Select
        Return resultDate
    End Function

    Public Function IsNothing(sender As Object) As Boolean
        IsNothing = sender Is Nothing
    End Function

    ''' <summary>
    ''' The argument's own Equals is called, so passing Nothing raises a NullReferenceException
    ''' instead of returning False.
    ''' </summary>
    Public Function IsDBNull(sender As Object) As Boolean
        IsDBNull = sender.Equals(DBNull.Value)
    End Function

    ''' <summary>
    ''' True only when Double.TryParse with the current culture accepts the text; Nothing, empty or
    ''' blank input gives False, and the parsed number is discarded.
    ''' </summary>
    Public Function IsNumeric(value As String) As Boolean
        Dim db As Double
        IsNumeric = Double.TryParse(value, db)
    End Function

End Module
