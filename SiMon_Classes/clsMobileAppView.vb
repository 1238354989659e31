Public Class clsMobileAppView

    ''' <summary>
    ''' Gets or sets the name of NetViewer
    ''' </summary>
    Public Property Name As String
    ''' <summary>
    ''' Gets or sets the name of the control with which the NetViewer is saved
    ''' </summary>
    Public Property ControlName As String
    ''' <summary>
    ''' Gets or sets the type of the control
    ''' </summary>
    Public Property ControlType As System.Type

    Private _dataKonfigString As String

    ''' <summary>
    ''' Gets or sets the string with semicolon concatenated Datakonfigs used in the view
    ''' </summary>
    Public Property DataKonfigString As String
        Get
            Return _dataKonfigString
        End Get
        Set(value As String)
            _dataKonfigString = value
            ' Setting the string rebuilds DataKonfigs, so "a;;b;" gives ["a","b"]. Assigning
            ' Nothing throws.
            DataKonfigs = _dataKonfigString.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries).ToList()
        End Set
    End Property

    ''' <summary>
    ''' Public field that can be changed directly and then no longer match DataKonfigString.
    ''' </summary>
    Public DataKonfigs As New List(Of String)

    ''' <summary>
    ''' Gets or sets a view
    ''' </summary>
    Public Property SavedView As Object

End Class
