''' <summary>
''' Event data carrying one toast message string, set once in the constructor and then only
''' readable.
''' </summary>
Public Class ToastNotificationEventArgs
    Inherits System.EventArgs

#Region "Properties"

    Private _ToastMessage As String

    Public Sub New(toastMessage As String)
        _ToastMessage = toastMessage
    End Sub

    Public ReadOnly Property ToastMessage() As String
        Get
            Return _ToastMessage
        End Get
    End Property

#End Region

End Class
