Imports Newtonsoft.Json

''' <summary>
''' Whether the profile connects to its host over a secure (TLS) connection. The login screens set
''' and read it, and the login hands it to the host login options.
''' </summary>
Partial Public Class clsUserProfile

    <JsonProperty()>
    Public Property IsSecureConnection As Boolean
        Get
            Return _IsSecureConnection
        End Get
        Set(value As Boolean)
            SetProperty(_IsSecureConnection, value)
        End Set
    End Property
    Private _IsSecureConnection As Boolean

End Class
