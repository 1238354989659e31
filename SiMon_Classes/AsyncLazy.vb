Imports System.Runtime.CompilerServices

''' <summary>
''' Provides support for asynchronous lazy initialization.This type is fully threadsafe.
''' </summary>
''' <typeparam name="T">The type of object that is being asynchronously initialized.</typeparam>
''' <remarks> https://stackoverflow.com/questions/18013523/asynclazyt-class-implementation-for-synchronized-lazy-initialization</remarks>
Public Class AsyncLazy(Of T)
    ''' <summary>
    ''' The underlying lazy task.
    ''' </summary>
    Private ReadOnly _Instance As Lazy(Of Task(Of T))

    ''' <summary>
    ''' Initializes a new instance of the <see cref="AsyncLazy(Of T)"/> class.
    ''' </summary>
    ''' <param name="factory">The delegate that is invoked on a background thread to produce the value when it is needed.</param>
    Public Sub New(factory As Func(Of T))
        ' Task.Run moves the factory off the caller's thread. Lazy's default thread-safe mode
        ' creates the task at most once, so a faulted task stays cached and every await
        ' rethrows.
        _Instance = New Lazy(Of Task(Of T))(Function() Task.Run(Of T)(factory))
    End Sub


    ''' <summary>
    ''' Initializes a new instance of the <see cref="AsyncLazy(Of T)"/> class.
    ''' </summary>
    ''' <param name="factory">The asynchronous delegate that is invoked on a background thread to produce the value when it is needed.</param>
    Public Sub New(factory As Func(Of Task(Of T)))
        ' This Task.Run overload unwraps the inner task, so awaiting yields T, not a nested
        ' task.
        _Instance = New Lazy(Of Task(Of T))(Function() Task.Run(Of T)(factory))
    End Sub
    ''' <summary>
    ''' Asynchronous infrastructure support. This method permits instances of <see cref="Lazy(Of T)"/> to be await'ed.
    ''' </summary>
    ''' <returns></returns>
    Public Function GetAwaiter() As TaskAwaiter(Of T)
        ' The first await starts the factory. Later awaits share the same task and result.
        Return _Instance.Value.GetAwaiter()
    End Function
End Class
