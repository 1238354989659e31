''' <summary>
''' Settings shared by the whole viewer library.
''' </summary>
Public Class AppSettings

    ''' <summary>
    ''' The debugger version logs more and shows the XAML debug information (ViewerControl's
    ''' StartUpParamDebug sets it).
    ''' </summary>
    Public Shared _DebuggerVersion As Boolean = False

End Class
