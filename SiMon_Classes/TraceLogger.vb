''' <summary>
''' Forwards ILogger calls to System.Diagnostics.Trace. Debug messages are written at information
''' level, and errors as the exception's full ToString text.
''' </summary>
Public Class TraceLogger : Implements ILogger


  Public Sub LogInfo(msg As String) Implements ILogger.LogInfo
    Trace.TraceInformation(msg)
  End Sub

  Public Sub LogError(ex As Exception) Implements ILogger.LogError
    Trace.TraceError(ex.ToString())
  End Sub

  Public Sub LogDebug(msg As String) Implements ILogger.LogDebug
    Trace.TraceInformation(msg)
  End Sub
End Class
