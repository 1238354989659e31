' BackgroundWorker subclass that adds UniqueID and refMacro strings and a PropertyChanged event;
' the auto-properties do not call NotifyPropertyChanged.
Imports System.ComponentModel

Public Class clsBW
    Inherits BackgroundWorker
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Passing no name sends a Nothing property name, which listeners conventionally read as all
    ''' properties changed.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Property UniqueID As String
    Public Property refMacro As String

End Class
