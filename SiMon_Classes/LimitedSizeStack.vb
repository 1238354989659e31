''' <summary>
''' Keeps the newest items up to a size limit: each new item goes to the front of the linked list,
''' and once the count passes the limit the oldest item at the back is dropped. Push, OverrideLast,
''' Pop and ReturnCopyedList share one lock, but inherited LinkedList members called directly do not
''' take it.
''' </summary>
Public Class LimitedSizeStack(Of T)
    Inherits LinkedList(Of T)

    ''' <summary>
    ''' Lowering this does not trim existing items, and each later Push removes at most one.
    ''' </summary>
    Public _maxSize As Integer
    Private ReadOnly _LockObject As New Object

    Public Sub New(maxSize As Integer)
        _maxSize = maxSize
    End Sub

    Public Sub Resetmaxsize(maxSize As Integer)
        _maxSize = maxSize
    End Sub

    Public Sub Push(item As T)

        SyncLock _LockObject
            MyBase.AddFirst(item)

            ' Example with limit 3: pushing A, B, C, D leaves D, C, B.
            If Count > _maxSize Then
                MyBase.RemoveLast()
            End If

        End SyncLock
    End Sub

    ''' <summary>
    ''' Replaces the front item, which is the one pushed most recently; on an empty list it acts
    ''' like Push.
    ''' </summary>
    Public Sub OverrideLast(item As T)

        SyncLock _LockObject
            If Count > 0 Then
                RemoveFirst()
            End If
            MyBase.AddFirst(item)

            If Count > _maxSize Then
                MyBase.RemoveLast()
            End If

        End SyncLock
    End Sub

    Public Function Pop() As T

        SyncLock _LockObject
            If Me IsNot Nothing AndAlso Count > 0 Then
                Dim obj As T = First.Value
                MyBase.RemoveFirst()

                Return obj
            End If

            ' An empty list yields Nothing, which for a value type T is its default, such as 0.
            Return Nothing
        End SyncLock

    End Function

    Public Function ReturnCopyedList() As List(Of T)
        Dim _returnList As New List(Of T)

        Try
            SyncLock _LockObject
                For Each element In Me
                    _returnList.Add(element)
                Next
            End SyncLock
        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return _returnList
    End Function
End Class
