''' <summary>
''' Event data pairing a simonRefreshXAML instance with a XAML content string; both are stored as
''' given in the constructor and exposed read-only, so a handler sees exactly what the raiser
''' passed.
''' </summary>
Public Class RefreshXamlChangeContentEventArgs
    Inherits System.EventArgs

#Region "Properties"

    Private _RefreshControl As simonRefreshXAML
    Private _XamlContent As String

    Public ReadOnly Property RefreshControl() As simonRefreshXAML
        Get
            Return _RefreshControl
        End Get
    End Property

    Public ReadOnly Property XamlContent() As String
        Get
            Return _XamlContent
        End Get
    End Property

#End Region

#Region "Methods"

    Public Sub New(refreshControl As simonRefreshXAML, xamlContent As String)
        _RefreshControl = refreshControl
        _XamlContent = xamlContent
    End Sub

#End Region

End Class
