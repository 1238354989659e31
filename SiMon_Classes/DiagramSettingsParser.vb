' Turns diagram date-limit strings into three kinds of result: a concrete Date for filtering, a
' readable preview text, or a clsDiagramDate. A string is either empty, a single start token, or
' start|offset|unit joined by pipes. The start is the Today or Now enum description or a date
' parsed with _ViewerInputCulture, the offset is a number, and the unit is an OffsetUnit
' description. All three public functions lower-case the input and compare it with lower-cased
' descriptions, so matching ignores case. Each one catches any exception, logs it through LogError
' and returns a fallback instead of throwing.
Imports System.Text

Public Module DiagramSettingsParser
    ''' <summary>
    ''' Output format for absolute dates in the preview: two-digit day and month, four-digit year
    ''' and 24-hour time with seconds.
    ''' </summary>
    Private ReadOnly _DisplayDateTimeStringFormat As String = "dd.MM.yyyy HH:mm:ss"

    ''' <summary>
    ''' Converts a date string to a <see cref="DateTime"/> object.
    ''' Supports extended date strings like "today|-3|days".
    ''' </summary>
    ''' <param name="dateString">string to parse</param>
    ''' <param name="dateIdentifier">Flag to specify how this function should handle empty strings</param>
    Public Function ParseDateStringToDate(dateString As String, dateIdentifier As DateIdentifier) As Date
        ' Fallback for empty or unparseable input. It is Date.MinValue for a FromDate and
        ' Date.MaxValue for anything else, so a missing limit leaves that side of the range open.
        Dim defaultDate As Func(Of Date) = Function()
            If dateIdentifier = DateIdentifier.FromDate Then
                Return Date.MinValue
            End If
            Return Date.MaxValue
        End Function
        If String.IsNullOrWhiteSpace(dateString) Then
            Return defaultDate.Invoke()
        End If
        Dim today As Date = Date.Now.Date
        Dim now As Date = Date.Now
        Dim currentHour As Date = Date.Now
        currentHour = currentHour.Date
        currentHour.AddHours(Date.Now.Hour)

        Dim temp As String = dateString.ToLower()
        ' Resolves the start token on its own. For a ToDate, Today maps to midnight of the next
        ' day so that the upper bound includes all of today. Now maps to the current instant. Any
        ' other text is tried as a date and otherwise falls back to defaultDate.
        Dim convertFromString As Func(Of String, Date) = Function(startDateString As String)
            Dim lowerDateString As String = startDateString.ToLower()
            Dim parsedDate As Date = Date.MinValue
            If lowerDateString.Equals(RelativeStartingTime.Today.GetEnumDescription().ToLower()) Then
                If dateIdentifier = DateIdentifier.ToDate Then
                    Return today.AddDays(1)
                Else
                    Return today
                End If
            ElseIf lowerDateString.Equals(RelativeStartingTime.Now.GetEnumDescription().ToLower()) Then
                Return now
            ElseIf Date.TryParse(lowerDateString, _ViewerInputCulture, Globalization.DateTimeStyles.None, parsedDate) Then
                Return parsedDate
            Else
                Return defaultDate.Invoke()
            End If
        End Function

        Try
            ' Example: "today|-3|days", where the third item equals the Days description, yields
            ' midnight today minus three days for a FromDate and midnight tomorrow minus three
            ' days for a ToDate.
            If temp.Contains("|"c) Then
                Dim items() As String = temp.Split("|"c)
                Dim startDate As Nullable(Of Date) = Date.MinValue
                startDate = convertFromString(items(0))
                ' Hours is the unit when the third item is missing or matches no OffsetUnit
                ' description.
                Dim offsetFunction As Func(Of Date, Double, Date) = Function(dt, offset) dt.AddHours(offset)
                Dim offsetValue As Double = 0
                If items.Count > 1 Then
                    ' A non-numeric offset leaves offsetValue at 0, so the start date comes back
                    ' unchanged.
                    Double.TryParse(items(1), offsetValue)
                    If items.Count > 2 Then
                        Select Case items(2).ToLower()
                            Case OffsetUnit.Minutes.GetEnumDescription().ToLower()
                                offsetFunction = Function(dt As Date, offset As Double) dt.AddMinutes(offset)
                            Case OffsetUnit.Hours.GetEnumDescription().ToLower()
                                offsetFunction = Function(dt As Date, offset As Double) dt.AddHours(offset)
                            Case OffsetUnit.Days.GetEnumDescription().ToLower()
                                offsetFunction = Function(dt As Date, offset As Double) dt.AddDays(offset)
                            Case OffsetUnit.Months.GetEnumDescription().ToLower()
                                ' CInt rounds a fractional month or year offset to the nearest
                                ' integer, with halves going to the even number, so 1.5 becomes 2
                                ' and 2.5 also becomes 2.
                                offsetFunction = Function(dt As Date, offset As Double) dt.AddMonths(CInt(offset))
                            Case OffsetUnit.Years.GetEnumDescription().ToLower()
                                offsetFunction = Function(dt As Date, offset As Double) dt.AddYears(CInt(offset))
                        End Select
                    End If
                End If
                If Not startDate.HasValue Then
                    Exit Try
                End If
                Return If(offsetFunction Is Nothing, startDate.Value, offsetFunction.Invoke(startDate.Value, offsetValue))
            Else
                Return convertFromString(temp)
            End If
        Catch ex As Exception
            ' An exception is logged and control falls through to the default date below.
            LogError(ex, True)
        End Try
        Return defaultDate.Invoke()
    End Function

    ''' <summary>
    ''' Converts a date string to a preview string which can be displayed in the UI.
    ''' </summary>
    ''' <param name="dateString">string to parse</param>
    Public Function ParseDateStringToPreviewDateString(dateString As String) As String
        ' The preview is the readable start, followed by a space and the signed offset when the
        ' offset is non-zero. An unrecognised start still yields the no-limit text, with any
        ' offset appended after it.
        Dim builder As New StringBuilder()
        Dim defaultValue As String = "Kein Limit (alle Werte)"
        If String.IsNullOrWhiteSpace(dateString) Then
            Return defaultValue
        End If
        Dim temp As String = dateString.ToLower()
        Try
            Dim items As String() = temp.Split("|"c)
            Dim dateValue As String = items(0)
            Dim offsetValue As Double = 0
            Dim offsetUnitString As String = Nothing

            builder.Append(GetReadableDate(dateValue, defaultValue))

            If items.Length > 1 Then
                If Not Double.TryParse(items(1), offsetValue) Then
                    offsetValue = 0
                End If

                If items.Length > 2 Then
                    ' The unit string is already lower-case here, which the lower-cased
                    ' descriptions in GetReadableOffset rely on to match.
                    offsetUnitString = items(2)
                End If
            End If

            Dim readableOffset As String = GetReadableOffset(offsetValue, offsetUnitString)
            If Not String.IsNullOrWhiteSpace(readableOffset) Then
                builder.Append(" "c).Append(readableOffset)
            End If

            Return builder.ToString()
        Catch ex As Exception
            LogError(ex, True)
        End Try
        Return defaultValue
    End Function

    ''' <summary>
    ''' Returns the Today or Now description in its own casing, an absolute date reformatted with
    ''' _DisplayDateTimeStringFormat, or defaultValue when the token is neither.
    ''' </summary>
    Private Function GetReadableDate(value As String, defaultValue As String) As String
        Dim dateString As String = value.ToLower()
        Dim parsedDate As Date = Date.MinValue
        If dateString.Equals(RelativeStartingTime.Today.GetEnumDescription().ToLower()) Then
            Return RelativeStartingTime.Today.GetEnumDescription()
        ElseIf dateString.Equals(RelativeStartingTime.Now.GetEnumDescription().ToLower()) Then
            Return RelativeStartingTime.Now.GetEnumDescription()
        ElseIf Date.TryParse(dateString, _ViewerInputCulture, Globalization.DateTimeStyles.None, parsedDate) Then
            Return parsedDate.ToString(_DisplayDateTimeStringFormat)
        Else
            Return defaultValue
        End If
    End Function

    ''' <summary>
    ''' Maps a lower-case unit string to an OffsetUnit. A Nothing or unmatched string leaves
    ''' timeUnit at Nothing, which the other overload treats as Hours.
    ''' </summary>
    Private Function GetReadableOffset(value As Double, Optional unitString As String = Nothing) As String
        Dim timeUnit As OffsetUnit? = Nothing
        If unitString IsNot Nothing Then
            Select Case unitString
                Case OffsetUnit.Minutes.GetEnumDescription().ToLower()
                    timeUnit = OffsetUnit.Minutes
                Case OffsetUnit.Hours.GetEnumDescription().ToLower()
                    timeUnit = OffsetUnit.Hours
                Case OffsetUnit.Days.GetEnumDescription().ToLower()
                    timeUnit = OffsetUnit.Days
                Case OffsetUnit.Months.GetEnumDescription().ToLower()
                    timeUnit = OffsetUnit.Months
                Case OffsetUnit.Years.GetEnumDescription().ToLower()
                    timeUnit = OffsetUnit.Years
            End Select
        End If
        ' timeUnit is an OffsetUnit?, so this call binds to the nullable overload rather than
        ' calling this one again.
        Return GetReadableOffset(value, timeUnit)
    End Function

    ''' <summary>
    ''' Formats the offset as sign, space, magnitude and unit, and turns zero into an empty string.
    ''' Example: -2 with no unit gives "- 2 " followed by the Hours description.
    ''' </summary>
    Private Function GetReadableOffset(value As Double, unit As OffsetUnit?) As String
        Dim timeUnit As String = unit.GetValueOrDefault(OffsetUnit.Hours).GetEnumDescription()
        Dim sign As Integer = Math.Sign(value)
        Dim readableSign As String = If(sign > 0, "+", If(sign < 0, "-", ""))
        Dim absoluteValue As Double = Math.Abs(value)

        If absoluteValue = 0.0 Then
            Return ""
        End If

        If absoluteValue = 1.0 Then
            ' A magnitude of exactly 1 drops the last character of the unit description to form
            ' the singular.
            Dim unitDescriptionShortcut As String = timeUnit.Substring(0, timeUnit.Length - 1)
            Return $"{readableSign} {absoluteValue} {unitDescriptionShortcut}"

        Else
            Return $"{readableSign} {absoluteValue} {timeUnit}"
        End If
    End Function

    ''' <summary>
    ''' Classifies the start as Unset, Absolute or Relative and builds a clsDiagramDate from it,
    ''' always passing the original dateString before lower-casing. Offset and unit are read only
    ''' for a Relative start, so any suffix after an absolute date is ignored.
    ''' </summary>
    Public Function ParseDateStringToDiagramDate(dateString As String) As clsDiagramDate
        Dim now As Date = Date.Now
        Dim today As Date = Date.Now.Date
        Dim defaultValue = Function() New clsDiagramDate(dateString, DateRange.Unset)
        Dim result As clsDiagramDate
        If String.IsNullOrWhiteSpace(dateString) Then
            Return defaultValue()
        End If

        Dim temp As String = dateString.ToLower()
        Try
            Dim range As DateRange = DateRange.Unset
            Dim timeRelativeToStartPoint As RelativeStartingTime = RelativeStartingTime.Now
            Dim offsetValue As Double = 0
            Dim unit As OffsetUnit = OffsetUnit.Hours
            Dim absoluteValue As Date = Date.MinValue

            Dim items As String() = temp.Split("|"c)
            If items.Length > 0 Then
                Dim dateValue As String = items(0).ToLower()
                Dim parsedDate As Date = Date.MinValue

                If dateValue.Equals(RelativeStartingTime.Today.GetEnumDescription().ToLower()) Then
                    range = DateRange.Relative
                    timeRelativeToStartPoint = RelativeStartingTime.Today
                ElseIf dateValue.Equals(RelativeStartingTime.Now.GetEnumDescription().ToLower()) Then
                    range = DateRange.Relative
                    timeRelativeToStartPoint = RelativeStartingTime.Now
                ElseIf Date.TryParse(dateValue, _ViewerInputCulture, Globalization.DateTimeStyles.None, parsedDate) Then
                    range = DateRange.Absolute
                    absoluteValue = parsedDate
                Else
                    range = DateRange.Unset
                End If
            End If

            If range = DateRange.Relative AndAlso items.Length > 1 Then
                ' An unparseable offset is stored as 0, and an unknown unit resolves to Hours.
                Double.TryParse(items(1), offsetValue)
                If items.Length > 2 Then
                    Select Case items(2).ToLower()
                        Case OffsetUnit.Minutes.GetEnumDescription().ToLower()
                            unit = OffsetUnit.Minutes
                        Case OffsetUnit.Hours.GetEnumDescription().ToLower()
                            unit = OffsetUnit.Hours
                        Case OffsetUnit.Days.GetEnumDescription().ToLower()
                            unit = OffsetUnit.Days
                        Case OffsetUnit.Months.GetEnumDescription().ToLower()
                            unit = OffsetUnit.Months
                        Case OffsetUnit.Years.GetEnumDescription().ToLower()
                            unit = OffsetUnit.Years
                        Case Else
                            unit = OffsetUnit.Hours
                    End Select
                End If
            End If

            ' Unset covers an unrecognised start token and returns the same default object as
            ' empty input.
            Select Case range
                Case DateRange.Unset
                    Return defaultValue()
                Case DateRange.Absolute
                    Return New clsDiagramDate(dateString, range, absoluteValue)
                Case DateRange.Relative
                    Return New clsDiagramDate(dateString, range, timeRelativeToStartPoint, unit, offsetValue)
            End Select
        Catch ex As Exception
            ' An exception is logged and the default object is returned below.
            LogError(ex, True)
        End Try
        Return defaultValue()
    End Function
End Module
