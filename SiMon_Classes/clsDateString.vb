' Holds a string stamped with a time and a priority. The Add helper builds one of these objects
' from its arguments and appends it to a list in a single call.
Imports Microsoft.VisualBasic

Public Class clsDateString

    Public ReadOnly Property Timestamp As Date

    Public ReadOnly Property StringValue As String

    Public ReadOnly Property Priority As MessagePriority

    Public Sub New(stringValue As String,
                   Optional timestamp As Date? = Nothing,
                   Optional priority As MessagePriority = MessagePriority.Default)

        ' An omitted or Nothing timestamp becomes the local time at construction, so entries added
        ' in quick succession can share a timestamp.
        _Timestamp = If(timestamp, Date.Now)
        _StringValue = stringValue
        _Priority = priority

    End Sub

    ''' <summary>
    ''' Priority is not assigned here, so it keeps the zero value of MessagePriority, which need not
    ''' equal MessagePriority.Default.
    ''' </summary>
    Public Sub New()
        _Timestamp = Date.Now
        _StringValue = ""
    End Sub
End Class

Public Module clsDateStringExtensions

    Public Sub Add(collection As List(Of clsDateString),
             stringValue As String,
             Optional timestamp As Date? = Nothing,
             Optional priority As MessagePriority = MessagePriority.Default)

        collection.Add(New clsDateString(stringValue, timestamp, priority))

    End Sub

End Module
