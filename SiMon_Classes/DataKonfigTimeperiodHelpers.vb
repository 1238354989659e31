''' <summary>
''' Rounds dates down to period boundaries and gives the length of one period. CutDate snaps a
''' timestamp to the start of its bucket, and GetTimespanDiff supplies the span between consecutive
''' buckets.
''' </summary>
Public Class DataKonfigTimeperiodHelpers

    ''' <summary>
    ''' Truncates _Datum in place to the start of its period. Every listed branch also drops
    ''' milliseconds, and the rebuilt date has the Unspecified kind.
    ''' </summary>
    Public Shared Sub CutDate(timePeriod As DataKonfigTimeperiod, ByRef _Datum As Date)
        Select Case timePeriod
            Case DataKonfigTimeperiod.Minutes15
                ' Picks the quarter-hour start, e.g. 10:37:42 becomes 10:30:00.
                Select Case _Datum.Minute
                    Case 0 To 14
                        _Datum = New Date(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, 0, 0)
                    Case 15 To 29
                        _Datum = New Date(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, 15, 0)
                    Case 30 To 44
                        _Datum = New Date(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, 30, 0)
                    Case 45 To 59
                        _Datum = New Date(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, 45, 0)
                End Select
            Case DataKonfigTimeperiod.Hour
                _Datum = New Date(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, 0, 0)
            Case DataKonfigTimeperiod.Day
                _Datum = New Date(_Datum.Year, _Datum.Month, _Datum.Day)
            Case DataKonfigTimeperiod.Month
                _Datum = New Date(_Datum.Year, _Datum.Month, 1)
            Case DataKonfigTimeperiod.Year
                _Datum = New Date(_Datum.Year, 1, 1)
            Case DataKonfigTimeperiod.Minute
                _Datum = New Date(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, _Datum.Minute, 0)
            Case DataKonfigTimeperiod.Second
                _Datum = New Date(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, _Datum.Minute, _Datum.Second)
            Case DataKonfigTimeperiod.Minutes5
                ' Integer division floors to a multiple of five: minute 37 gives 37 \ 5 = 7, and 7
                ' times 5 = 35.
                Dim roundedMinute As Integer = _Datum.Minute \ 5 * 5
                _Datum = New Date(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, roundedMinute, 0)
            ' NoTimePeriod and any other value leave the date untouched.
            Case Else
                _Datum = _Datum
        End Select
    End Sub

    ''' <summary>
    ''' Returns a boxed TimeSpan for one period; an override entry for the period wins over the
    ''' built-in table.
    ''' </summary>
    Public Shared Function GetTimespanDiff(_timeperiod As DataKonfigTimeperiod, Optional _overrides As Dictionary(Of DataKonfigTimeperiod, TimeSpan) = Nothing) As Object
        Dim diff As TimeSpan = Nothing

        If _overrides IsNot Nothing AndAlso _overrides.TryGetValue(_timeperiod, diff) Then
            Return diff
        End If

        Select Case _timeperiod
            Case DataKonfigTimeperiod.Day
                diff = New TimeSpan(1, 0, 0, 0)
            ' NoTimePeriod yields one second, the same as Second.
            Case DataKonfigTimeperiod.NoTimePeriod
                diff = New TimeSpan(0, 0, 1)
            Case DataKonfigTimeperiod.Minutes15
                diff = New TimeSpan(0, 15, 0)
            Case DataKonfigTimeperiod.Hour
                diff = New TimeSpan(1, 0, 0)
            Case DataKonfigTimeperiod.Month
                ' Month and Year lengths follow the current month and year from Date.Now, so they
                ' range from 28 to 31 days or are 365 or 366 days, regardless of any data point.
                Dim monthStart As New Date(Date.Now.Year, Date.Now.Month, 1)
                diff = monthStart.AddMonths(1) - monthStart
            Case DataKonfigTimeperiod.Year
                Dim yearStart As New Date(Date.Now.Year, 1, 1)
                diff = yearStart.AddYears(1) - yearStart
            Case DataKonfigTimeperiod.Minute
                diff = New TimeSpan(0, 1, 0)
            Case DataKonfigTimeperiod.Second
                diff = New TimeSpan(0, 0, 1)
            Case DataKonfigTimeperiod.Minutes5
                diff = New TimeSpan(0, 5, 0)
            Case Else
                ' Enum values outside the listed cases throw NotImplementedException.
                Throw New NotImplementedException(String.Format("No Value of {0} is set for {1}", NameOf(DataKonfigTimeperiod), _timeperiod))
        End Select

        Return diff
    End Function

End Class
