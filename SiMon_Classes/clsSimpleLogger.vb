' Adapts the main logger to ILogger with a chosen platform, and a start message is always written
' on creation. Info and error calls are forwarded, while debug messages are discarded.
Imports SiMon_Logging


Public Class clsSimpleLogger
    Implements ILogger

#Region "fields"

    Private ReadOnly _Logger As clsMainLogger

#End Region

#Region "constructor"

    Public Sub New(loggingSystem As String, Optional logConsole As Boolean = True, Optional logFile As Boolean = True,
                   Optional platform As clsMainLogger.LoggerPlatform = clsMainLogger.LoggerPlatform.desktop)

        _Logger = New clsMainLogger(logConsole, logFile, loggingSystem, platform, True, Nothing)

    End Sub

#End Region

#Region "methods"

    Public Sub LogInfo(msg As String) Implements ILogger.LogInfo

        _Logger?.LogInfo(msg)

    End Sub

    Public Sub LogError(ex As Exception) Implements ILogger.LogError

        _Logger?.LogError(ex)

    End Sub

    ''' <summary>
    ''' Intentionally empty, so debug output never reaches the main logger.
    ''' </summary>
    Public Sub LogDebug(msg As String) Implements ILogger.LogDebug

    End Sub

#End Region

End Class
