''' <summary>
''' A <see cref="ComponentModel.PropertyChangingEventArgs"/> with a ValueAboutToBeChanged, <see cref="ComponentModel.INotifyPropertyChanging"/>
''' </summary>
Public Class PropertyChangingWithValueEventArgs
    Inherits ComponentModel.PropertyChangingEventArgs
    ''' <summary>
    ''' Gets the property value that is about to be changed
    ''' </summary>
    Public ReadOnly Property ValueAboutToBeChanged As Object

    Public Sub New(propertyName As String, valueAboutToBeChanged As Object)
        MyBase.New(propertyName)
        ' Holds the value as it was before the change, so handlers can still read the old value.
        _ValueAboutToBeChanged = valueAboutToBeChanged
    End Sub
End Class
