''' <summary>
''' A simple Benchmark class which internally uses a stopwatch
''' Can be used like a ton of other implementations and will automatically start the stopwatch on creation and end it when the class is disposed
''' </summary>
Public Class SimpleBenchmark
    Implements IDisposable

    Private ReadOnly myStopWatch As New Stopwatch()
    Private ReadOnly benchmarkName As String
    Private ReadOnly actionWhenStarted As Action(Of String)
    Private ReadOnly actionWhenFinished As Action(Of String, Long)

    ''' <summary>
    ''' The stopwatch starts after actionWhenStarted runs, so the start callback is not timed.
    ''' </summary>
    Public Sub New(name As String, Optional inputActionWhenStarted As Action(Of String) = Nothing, Optional inputActionWhenFinished As Action(Of String, Long) = Nothing, Optional generateBaseOutputsWhenNothing As Boolean = False)
        benchmarkName = name
        actionWhenStarted = inputActionWhenStarted
        actionWhenFinished = inputActionWhenFinished

        ' Console output replaces only the callbacks that were left as Nothing.
        If generateBaseOutputsWhenNothing Then
            If actionWhenStarted Is Nothing Then
                actionWhenStarted = Sub(input As String)
                                        Console.WriteLine($"Starting {input}")
                                    End Sub
            End If

            If actionWhenFinished Is Nothing Then
                actionWhenFinished = Sub(input As String, elapsed As Long)
                                         Console.WriteLine($"{input} elapsed after {elapsed}ms")
                                     End Sub
            End If
        End If

        actionWhenStarted?.Invoke(benchmarkName)
        myStopWatch.Start()
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposing Then
            Return
        End If

        ' A repeated Dispose calls actionWhenFinished again with the same total.
        myStopWatch.Stop()

        ' The elapsed time is reported in whole milliseconds.
        actionWhenFinished?.Invoke(benchmarkName, myStopWatch.ElapsedMilliseconds)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' ruft die obige Dispose(disposing As Boolean)-Methode auf
        Dispose(True)

        ' unterdrückt die Finalisierung
        GC.SuppressFinalize(Me)
    End Sub
End Class
