''' <summary>
''' The token is used only when IsCancellationAllowed is true.
''' </summary>
Partial Public Class clsHostLoginOptions
End Class
