' Writes log entries through a desktop main logger and can also send formatted copies to clients
' through a supplied push callback. Each push is gated by a supplied can-push function unless
' forcePush is set. Pushed text is the message with a type tag such as "[INF]" or "[ERR]",
' optionally prefixed with the local time.
Imports SiMon_Logging


Public Class clsPushLogger

#Region "fields"

  Private ReadOnly _Logger As clsMainLogger
  Private ReadOnly _PushAction As Action(Of String)
  Private ReadOnly _CanPushFunction As Func(Of Boolean)

  ''' <summary>
  ''' Does nothing with the message. Together with the False can-push default, it disables pushing
  ''' when no callbacks are given.
  ''' </summary>
  Public Shared ReadOnly DefaultEmptyPushAction As Action(Of String) = Sub(x)
  End Sub

  Public Shared ReadOnly DefaultEmptyCanPushFunction As Func(Of Boolean) = Function() False

#End Region

#Region "constructor"

  ''' <summary>
  ''' A missing pushAction or canPushFunc replaces both with the empty defaults, so a half-supplied
  ''' pair never takes effect.
  ''' </summary>
  Public Sub New(loggingSystem As String, pushAction As Action(Of String), canPushFunc As Func(Of Boolean),
                 Optional logConsole As Boolean = True,
                 Optional logFile As Boolean = True,
                 Optional WriteStartMessage As Boolean = False)

    ' The main logger is created before the callback check, so local logging works whether or not
    ' pushing is configured.
    _Logger = New clsMainLogger(logConsole, logFile, loggingSystem, clsMainLogger.LoggerPlatform.desktop, WriteStartMessage, Nothing)
    If pushAction Is Nothing OrElse canPushFunc Is Nothing Then
      _PushAction = DefaultEmptyPushAction
      _CanPushFunction = DefaultEmptyCanPushFunction
      Return
    End If

    _PushAction = pushAction
    _CanPushFunction = canPushFunc

  End Sub

#End Region

#Region "methods"

#Region "log info"

  Public Sub LogInfo(info As String, Optional pushToClients As Boolean = False)
    _Logger.LogInfo(info)
    ' Local logging always happens first; pushing still depends on CanPush, so pushToClients alone
    ' does not guarantee delivery.
    If Not pushToClients Then Return

    PushLogInfo(info)
  End Sub


  Public Sub LogInfoAndPush(info As String)
    LogInfo(info, True)
  End Sub

  Public Sub PushLogInfo(info As String, Optional prependDateString As Boolean = True,
                         Optional forcePush As Boolean = False)

    ' forcePush skips the can-push check and sends even when clients are reported unavailable.
    If forcePush OrElse CanPush() Then
      Dim nmsg As String = String.Format("{0} {1}", "[INF]", info)
      ' Example result: "[14:05:09.123]: [INF] started".
      If prependDateString Then nmsg = GetFormattedTime() & ": " & nmsg

      _PushAction.Invoke(nmsg)

    End If

  End Sub

#End Region

#Region "log error"

  Public Sub LogError(ex As Exception, Optional pushToClients As Boolean = False)
    _Logger.LogError(ex)
    If Not pushToClients Then Return

    PushLogError(ex)
  End Sub

  Public Sub LogError(info As String, Optional pushToClients As Boolean = False)
    _Logger.LogError(info)
    If Not pushToClients Then Return

    PushLogError(info)
  End Sub

  Public Sub LogErrorAndPush(ex As Exception)
    LogError(ex, True)
  End Sub

  Public Sub PushLogError(ex As Exception, Optional prependDateString As Boolean = True,
                          Optional forcePush As Boolean = False)

    If forcePush OrElse CanPush() Then
      ' The exception is formatted through its ToString, so the pushed text includes the stack
      ' trace.
      Dim info As String = String.Format("{0} {1}", "[ERR]", ex)
      If prependDateString Then info = $"{GetFormattedTime()}: " & info

      _PushAction.Invoke(info)

    End If

  End Sub

  Public Sub PushLogError(info As String, Optional prependDateString As Boolean = True,
                          Optional forcePush As Boolean = False)

    If forcePush OrElse CanPush() Then

      Dim nmsg As String = String.Format("{0} {1}", "[ERR]", info)
      If prependDateString Then nmsg = $"{GetFormattedTime()}: " & nmsg

      _PushAction.Invoke(nmsg)

    End If

  End Sub

#End Region

  Public Sub PushLogCustom(info As String, Optional prependDateString As Boolean = True,
                           Optional forcePush As Boolean = False, Optional messageIdentifier As String = "[???]")
    If forcePush OrElse CanPush() Then
      ' A Nothing identifier gives a message starting with a space, e.g. " text".
      Dim identifier As String = If(messageIdentifier, "")
      Dim nmsg As String = $"{identifier} {info}"
      If prependDateString Then nmsg = GetFormattedTime() & ": " & nmsg

      _PushAction.Invoke(nmsg)

    End If
  End Sub

  Private Function CanPush() As Boolean
    ' The callback is invoked on every push attempt, so its answer can change between messages.
    Return _CanPushFunction.Invoke
  End Function

  Private Function GetFormattedTime() As String
    ' Local time in 24-hour format with milliseconds, already wrapped in brackets.
    Return DateTime.Now.ToString("[HH:mm:ss.fff]")
  End Function

  Public Sub LogEventLog(input As String)
    _Logger.LogEventLog(input)
  End Sub

#End Region


End Class
