Imports SiMon_Classes

''' <summary>
''' The token is used only when IsCancellationAllowed is true.
''' </summary>
Partial Public Class clsHostLoginOptions
    ''' <summary>
    ''' Defaults to 30.
    ''' </summary>
    Public Property WaitingTimeInSeconds = 30

    Public Property ForceRouter As Boolean

    ''' <summary>
    ''' Set by the login screens from the profile (port 443 rather than 80). The websocket client
    ''' speaks plain ws://, so this only carries the choice.
    ''' </summary>
    Public Property IsSecureConnection As Boolean

    ''' <summary>
    ''' To set the current state of cancellation allowance by the client information,
    ''' set the <see cref="CancellationToken"/> to change IsCancellationAllowed to true 
    ''' or directly set the <see cref="IsCancellationAllowed"/> boolean to true.
    ''' </summary>
    ''' <returns></returns>
    Public Property IsCancellationAllowed As Boolean

    Public Property CancellationToken As Threading.CancellationToken

    ''' <summary>
    ''' Use this rather than the CancellationToken setter so the two stay in step. Assigning the
    ''' property alone leaves IsCancellationAllowed unchanged.
    ''' </summary>
    Public Sub SetCancellationToken(token As Threading.CancellationToken)
        CancellationToken = token
        IsCancellationAllowed = True
    End Sub

    ''' <summary>
    ''' Define, if the current call is allowed to send information by the status progress to the client.
    ''' </summary>
    ''' <returns></returns>
    Public Property SendStatusMessages As Boolean

    ''' <summary>
    ''' The progress message class, usually used on GUI side to post information 
    ''' for the connection progress back to the user directly.
    ''' </summary>
    ''' <returns></returns>
    Public Property Progress As IProgress(Of clsDateString)

End Class
