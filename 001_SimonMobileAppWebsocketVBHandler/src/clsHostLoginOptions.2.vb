''' <summary>
''' The token is used only when IsCancellationAllowed is true.
''' </summary>
Public Class clsHostLoginOptions

    Public Property IsCancellationAllowed As Boolean
    Public Property CancellationToken As System.Threading.CancellationToken


End Class
