''' <summary>
''' Event data carrying one environment variable name and its value.
''' </summary>
Public Class clsEnvironmentVariableArgs
  Inherits EventArgs

  Public Sub New()

  End Sub

  Public Property Variable As String
  Public Property Value As String

End Class
