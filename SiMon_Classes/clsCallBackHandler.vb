Imports System.ComponentModel

''' <summary>
''' One pending websocket request. It is cached under its CallBackID, which travels as "c_id"; the
''' handler of the answer sets ReturnValue, which raises PropertyChanged("ReturnValue") for the
''' waiting caller.
''' </summary>
Public Class clsCallBackHandler
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _ReturnValue As Object

    Public ReadOnly Property CallBackID As String = Guid.NewGuid().ToString()

    ''' <summary>
    ''' What was requested, e.g. the DK of a diagram request.
    ''' </summary>
    Public Property Info As String
    Public Property UsedVonDate As Date
    Public Property UsedBisDate As Date

    Public Property ReturnValue As Object
        Get
            Return _ReturnValue
        End Get
        Set(value As Object)
            _ReturnValue = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ReturnValue)))
        End Set
    End Property

End Class
