''' <summary>
''' Values follow declaration order, so Minutes15 lies between Day and Hour. Numeric order
''' therefore does not follow period length.
''' </summary>
Public Enum DataKonfigTimeperiod
    ''' <summary>
    ''' NoTimePeriod is 0. CutDate leaves a date unchanged for it.
    ''' </summary>
    NoTimePeriod
    ''' <summary>
    ''' 1 day
    ''' </summary>
    Day
    Minutes15
    ''' <summary>
    ''' 1 hour
    ''' </summary>
    Hour
    ''' <summary>
    ''' 1 month
    ''' </summary>
    ''' <remarks>30 days NOT AN ACCURATE NUMBER</remarks>
    Month
    ''' <summary>
    ''' 365 days
    ''' </summary>
    ''' <remarks>365 days NOT AN ACCURATE NUMBER</remarks>
    Year
    ''' <summary>
    ''' 1 min
    ''' </summary>
    Minute
    ''' <summary>
    ''' 1 sec
    ''' </summary>
    Second
    ''' <summary>
    ''' 5 min
    ''' </summary>
    Minutes5
End Enum
