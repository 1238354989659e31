' BackgroundWorker subclass with a maybeBusy flag and a PropertyChanged event; the auto-property
' maybeBusy does not call NotifyPropertyChanged.
Imports System.ComponentModel

Public Class clsBWRegeln
    Inherits BackgroundWorker
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' With no argument the event carries a Nothing property name.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Property maybeBusy As Boolean

End Class
