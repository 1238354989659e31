' Provides shared machinery for handlers that send a request and block until an answer, a timeout
' or a cancellation ends the wait. A derived class calls ResetStatusVariables, then
' SetCancellationToken, starts the timer with RestartTimer and waits on _ResetEvent.
' TimeoutTimerElapsedHandler and the derived class's answer handler both take _RequestSemaphore
' before touching the flags, so whichever runs first decides the outcome and the other backs off.
' Progress text goes out through SendMessage.
Imports SiMon_Classes
Imports SiMon_Logging

Public MustInherit Class RequestHandlerBase
    Implements IRequestHandler

#Region "Properties"

    Protected ReadOnly _LogWrapper As ILogger
    Protected ReadOnly _ResetEvent As Threading.ManualResetEventSlim
    Protected ReadOnly _RequestLock As Object = New Object()
    ''' <summary>
    ''' Guards the status flags between the timer thread and the answer handler.
    ''' </summary>
    Protected ReadOnly _RequestSemaphore As Threading.SemaphoreSlim = New Threading.SemaphoreSlim(1, 1)
    Protected _SendMessages As Boolean
    Protected _Progress As IProgress(Of clsDateString)
    Protected _TimeoutTimer As Timers.Timer
    Protected _TimeoutInterval As Integer
    Protected _CanCancel As Boolean
    Protected _CancellationToken As Threading.CancellationToken = Nothing
    Protected _WebsocketAnswerWasReceived As Boolean
    Protected _TimeoutHasHappened As Boolean
    Protected _CurrentCallback As String

#End Region

#Region "Events"

    Public Event StatusMessage(sender As IRequestHandler, statusMessage As String) Implements IRequestHandler.StatusMessage

    ''' <summary>
    ''' Must run before each request; it also clears the token, so SetCancellationToken has to
    ''' follow it, not precede it.
    ''' </summary>
    Protected Overridable Sub ResetStatusVariables()
        _WebsocketAnswerWasReceived = False
        _TimeoutHasHappened = False
        _CurrentCallback = Nothing
        _CanCancel = False
        _CancellationToken = Nothing
        _ResetEvent.Reset()
    End Sub

#End Region

#Region "ctor"

    Public Sub New(timeoutInterval As Integer, sendMessages As Boolean, loggingSystem As String)
        _LogWrapper = New clsSimpleLogger(loggingSystem)
        _TimeoutInterval = timeoutInterval
        _SendMessages = sendMessages
        ' No interval or Elapsed handler is set here; derived classes attach
        ' TimeoutTimerElapsedHandler and set the interval through RestartTimer.
        _TimeoutTimer = New Timers.Timer()
        Me._ResetEvent = New Threading.ManualResetEventSlim()
    End Sub

#End Region

#Region "Eventhandling"

    Protected Sub TimeoutTimerElapsedHandler(sender As Object, e As Timers.ElapsedEventArgs)

        Try
            Me._RequestSemaphore.Wait()
            ' An answer recorded first wins, so a late timer tick cannot turn a success into a
            ' timeout.
            If Me._WebsocketAnswerWasReceived Then
                'Already received correct answer
                Exit Sub
            End If
            ' A cancellation is reported by WasOperationCancelled itself, so the timeout flag
            ' stays unset.
            If WasOperationCancelled() Then
                Exit Sub
            End If
            ' The flag is set before the waiter wakes, so the evaluation after Wait sees the
            ' timeout.
            Me._TimeoutHasHappened = True
            Me._ResetEvent.Set()
            Me._TimeoutTimer?.Stop()
        Finally
            Me._RequestSemaphore.Release()
        End Try

    End Sub

#End Region

#Region "Methods"

    Protected Sub RestartTimer()
        If Me._TimeoutTimer IsNot Nothing Then
            RestartTimer(Me._TimeoutTimer, _TimeoutInterval)
        End If
    End Sub

    Protected Sub RestartTimer(timer As Timers.Timer, interval As Integer)
        If timer IsNot Nothing Then
            timer.Stop()
            ' Stopping before setting Interval and starting again makes the countdown begin anew
            ' from the full interval, e.g. 10000 ms from now.
            timer.Interval = interval
            timer.Start()
        End If
    End Sub

    Protected Sub SetCancellationToken(options As clsHostLoginOptions)
        ' Without options, or with cancellation not allowed, the previous cancellation state is
        ' left untouched.
        If options IsNot Nothing AndAlso options.IsCancellationAllowed Then
            SetCancellationToken(options.CancellationToken)
        End If
    End Sub

    Protected Sub SetCancellationToken(token As Threading.CancellationToken)
        _CanCancel = True
        _CancellationToken = token
    End Sub

    Protected Function WasOperationCancelled() As Boolean

        If Not _CanCancel Then Return False
        Return _CancellationToken.IsCancellationRequested

    End Function

    ''' <summary>
    ''' Progress receives the plain message with its time and priority, while the event gets the
    ''' time-stamped text, e.g. "[14:03:07.250] Timeout".
    ''' </summary>
    Protected Sub SendMessage(message As String, Optional priority As MessagePriority = MessagePriority.Medium)
        Dim time = DateTime.Now
        Dim timeString = $"[{time:HH:mm:ss.fff}]"
        Dim messageWithTime = $"{timeString} {message}"
        _Progress?.Report(New clsDateString(message, time, priority))
        RaiseStatusMessage(messageWithTime)
    End Sub

    Protected Sub RaiseStatusMessage(message As String)
        ' With sendMessages False from the constructor no event is raised, though SendMessage
        ' still reports progress.
        If _SendMessages Then RaiseEvent StatusMessage(Me, message)
    End Sub

    Protected Sub LogError(ex As Exception)
        _LogWrapper?.LogError(ex)
    End Sub

    Protected Sub LogInfo(info As String)
        _LogWrapper?.LogInfo(info)
    End Sub

#End Region

End Class
