Imports System.Globalization


''' <summary>
''' Helpers that format and parse in fixed cultures. Both cultures are de-DE, regardless of the
''' machine culture.
''' </summary>
Public Module modCultureExtensions


    ''' <summary>
    ''' The Culture-info used when any type is parsed for the Websocket Communication.
    ''' VERY IMPORTANT AND SHOULD NOT BE CHANGED.
    ''' OTHERWISE WE RUN INTO ERRORS
    ''' </summary>
    ''' <remarks>It is readonly because it is only required that  we have a standardisized format</remarks>
    Public ReadOnly _WebsocketCulture As CultureInfo = New CultureInfo("de-DE")

    ''' <summary>
    ''' The culture for parsing all viewer inputs (to be made generic, since you still have smth. like power which with a different language is abrevated differently.
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly _ViewerInputCulture As CultureInfo = New CultureInfo("de-DE")

    ''' <summary>
    ''' The output uses the German decimal comma, so 1234.5 becomes "1234,5".
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ToWebsocketString(value As Double) As String
        Return value.ToString(_WebsocketCulture)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function ToWebsocketString(value As Date) As String
        ' The output is day.month.year with a 24-hour time, in the de-DE general format.
        Return value.ToString(_WebsocketCulture)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function ToViewerInputString(value As Double) As String
        Return value.ToString(_WebsocketCulture)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function ToViewerInputString(value As Date) As String
        Return value.ToString(_WebsocketCulture)
    End Function

    ''' <summary>
    ''' NumberStyles.Any accepts the de-DE thousands dot, so "1.234,5" gives 1234.5 and "1.5"
    ''' gives 15. Nothing, empty or unparsable text returns defaultIfNotParsable.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function FromWebsocketToDouble(value As String, Optional defaultIfNotParsable As Double = 0.0) As Double
        Dim v As Double = defaultIfNotParsable
        If Double.TryParse(value, Globalization.NumberStyles.Any, _WebsocketCulture, v) Then
            Return v
        Else
            Return defaultIfNotParsable
        End If
    End Function

    ''' <summary>
    ''' Text that is not a de-DE date returns defaultIfNotParsable, which is Nothing unless one
    ''' is supplied.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function FromWebsocketToDateTime(value As String, Optional defaultIfNotParsable As Date? = Nothing) As Date?
        Dim d As Date = Date.MinValue
        If Date.TryParse(value, _WebsocketCulture, Globalization.DateTimeStyles.None, d) Then
            Return d
        Else
            Return defaultIfNotParsable
        End If
    End Function

    ''' <summary>
    ''' Nothing, empty or whitespace input returns False with resultValue set to 0.
    ''' </summary>
    Public Function TryParseDoubleForViewerCulture(stringValue As String, ByRef resultValue As Double) As Boolean
        resultValue = 0.0
        If String.IsNullOrWhiteSpace(stringValue) Then
            Return False
        End If

        Return Double.TryParse(stringValue, Globalization.NumberStyles.Any, _ViewerInputCulture, resultValue)
    End Function

    ''' <summary>
    ''' Blank input returns False with resultValue at Date.Now. A failed TryParse instead leaves
    ''' it at Date.MinValue.
    ''' </summary>
    Public Function TryParseDateTimeForViewerCulture(stringValue As String, ByRef resultValue As Date) As Boolean
        resultValue = Date.Now
        If String.IsNullOrWhiteSpace(stringValue) Then
            Return False
        End If

        Return Date.TryParse(stringValue, _ViewerInputCulture, Globalization.DateTimeStyles.None, resultValue)
    End Function

End Module
