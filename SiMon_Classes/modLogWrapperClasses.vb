' Sends this library's errors and info messages to a push logger and to an optional callback.
' InitialiseLogger swaps the default logger for one with push hooks, InitInfoLoggingCallback sets
' the callback, and each log call goes to the logger first and then to the callback.
Imports SiMon_Logging
Friend Module modLogWrapperClasses
    Private Const _SystemName As String = "SiMonClasses"
    ''' <summary>
    ''' Starts as a do-nothing lambda so log calls made before a callback is set still work.
    ''' </summary>
    Private Dim _InfoCallback As Action(Of HostLoggingItem) = Sub(message As HostLoggingItem) Return
    ''' <summary>
    ''' Default logger with no push action and console and file output on, used until
    ''' InitialiseLogger replaces it.
    ''' </summary>
    Private _LogWrapper As New clsPushLogger(_SystemName, Nothing, Nothing, True, True, False)

    Public Sub InitialiseLogger(pushAction As Action(Of String), canPushFunc As Func(Of Boolean), Optional logConsole As Boolean = True, Optional logFile As Boolean = True)
        _LogWrapper = New clsPushLogger(_SystemName, pushAction, canPushFunc, logConsole, logFile, False)
    End Sub

    Public Sub InitInfoLoggingCallback(infoCallback As Action(Of HostLoggingItem))
        ' Nothing is ignored, so the current callback stays and a set callback cannot be cleared
        ' through here.
        If infoCallback IsNot Nothing Then
            _InfoCallback = infoCallback
        End If
    End Sub

    Public Sub LogError(ex As Exception, Optional pushToClients As Boolean = True)
        ' The callback gets the exception wrapped with the system name and the local time of the
        ' call.
        _LogWrapper.LogError(ex, pushToClients)

        ' wrap data in safe object
        _InfoCallback?.Invoke(New HostLoggingItem(_SystemName, ex, DateTime.Now))
    End Sub

    Public Sub LogInfo(info As String, Optional pushToClients As Boolean = True)
        _LogWrapper.LogInfo(info, pushToClients)

        ' wrap data in safe object
        _InfoCallback?.Invoke(New HostLoggingItem(_SystemName, info, DateTime.Now, False))
    End Sub

End Module
