' Shares one module-wide logger, created on first use of the module, and forwards exceptions and
' info text to it.
Imports SiMon_Classes
Imports SiMon_Logging

Friend Module Logging
    Private _Logger As ILogger = New clsSimpleLogger("SiMonViewerLibrary", True, True, clsMainLogger.LoggerPlatform.Windows)

    Public Function GetGlobalViewerLogger() As ILogger
        Return _Logger
    End Function

    Public Sub LogError(ex As Exception)
        _Logger.LogError(ex)
    End Sub

    Public Sub LogInfo(info As String)
        _Logger.LogInfo(info)
    End Sub

End Module
