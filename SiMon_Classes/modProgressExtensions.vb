''' <summary>
''' Builds a clsDateString from the message, timestamp and priority and reports it. A Nothing
''' progress is ignored, and an omitted timestamp, which arrives as Date.MinValue, becomes Date.Now.
''' </summary>
Public Module modProgressExtensions
    <Runtime.CompilerServices.Extension()>
    Public Sub Report(progress As IProgress(Of clsDateString), message As String, Optional priority As MessagePriority = MessagePriority.Default, Optional timestamp As Date = Nothing)
        If progress Is Nothing Then
            Return
        End If

        If timestamp = Date.MinValue Then
            timestamp = Date.Now
        End If

        Dim reportEntry As New clsDateString(message, timestamp, priority)
        progress.Report(reportEntry)
    End Sub
End Module
