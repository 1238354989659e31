Imports System.Collections.Concurrent
Imports System.Collections.Specialized
Imports System.ComponentModel

''' <summary>
''' A ConcurrentDictionary that tells bound views when entries are added or removed. Changes made
''' through the base type's own members raise nothing.
''' </summary>
Public Class clsObservableConcurrentDictionary(Of TKey, TValue)
    Inherits ConcurrentDictionary(Of TKey, TValue)
    Implements INotifyCollectionChanged, INotifyPropertyChanged

    Public Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Returns False and raises nothing when the key is already present, so listeners hear only of
    ''' entries that were really added.
    ''' </summary>
    Public Shadows Function TryAdd(key As TKey, value As TValue) As Boolean
        If Not MyBase.TryAdd(key, value) Then Return False
        OnCollectionChanged()
        Return True
    End Function

    ''' <summary>
    ''' As with TryAdd, only a real removal notifies; the base call fills value with the removed
    ''' entry.
    ''' </summary>
    Public Shadows Function TryRemove(key As TKey, ByRef value As TValue) As Boolean
        If Not MyBase.TryRemove(key, value) Then Return False
        OnCollectionChanged()
        Return True
    End Function

    ''' <summary>
    ''' Clear notifies even when the dictionary was already empty.
    ''' </summary>
    Public Shadows Sub Clear()
        MyBase.Clear()
        OnCollectionChanged()
    End Sub

    ''' <summary>
    ''' Reset makes views re-read the whole collection instead of applying one item's change; Count
    ''' is announced first for bindings on it. Both events run synchronously on whatever thread made
    ''' the change.
    ''' </summary>
    Private Sub OnCollectionChanged()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Count"))
        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
    End Sub
End Class
