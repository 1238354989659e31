''' <summary>
''' Observable list of active punch-throughs, with a semaphore admitting one holder at a time.
''' </summary>
Public Class PunchThroughInformation

    Public Property Clients As New System.Collections.ObjectModel.ObservableCollection(Of clsActivePunchThrough)

    Public Property Semaphore As New Threading.SemaphoreSlim(1, 1)

End Class
