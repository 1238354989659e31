''' <summary>
''' Every member has an empty body, so calls to begin, advance, end or print do nothing.
''' </summary>
Public Class XamlParserStopwatch
    Public Sub BeginTracking()

    End Sub

    Public Sub AdvanceTracking(trackSectionKey As String)

    End Sub

    Public Sub EndTracking(trackSectionKey As String)

    End Sub

    Public Sub PrintResults()

    End Sub

End Class
