''' <summary>
''' The logger that services and handlers are given.
''' </summary>
Public Interface ILogger
    Sub LogInfo(msg As String)
    Sub LogError(ex As Exception)
    Sub LogDebug(msg As String)
End Interface
