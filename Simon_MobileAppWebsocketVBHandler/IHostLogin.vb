Imports System.Net
Imports System.Security
Imports SiMon_Classes

''' <summary>
''' Connects a websocket to a host, directly or through the router, and logs a user in.
''' </summary>
Public Interface IHostLogin
    Inherits IRequestHandler

    ''' <summary>
    ''' isRemote picks a path through the router over a direct connection; options carries the wait
    ''' time (30 by default), ForceRouter, cancellation and progress.
    ''' </summary>
    Function TryLogin(hostname As String, isRemote As Boolean, username As String, password As SecureString, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs
    Function TryLogin(hostname As String, isRemote As Boolean, username As String, password As String, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs
    ''' <summary>
    ''' The IP overloads take an address instead of a hostname, so they have no remote flag.
    ''' </summary>
    Function TryLogin(ip As IPAddress, username As String, password As SecureString, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs
    Function TryLogin(ip As IPAddress, username As String, password As String, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs
    ''' <summary>
    ''' The socket overloads take an IWebsocket the caller has already made, such as a clsWSClient,
    ''' instead of a host to connect to.
    ''' </summary>
    Function TryLogin(socket As IWebsocket, username As String, password As SecureString, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs
    Function TryLogin(socket As IWebsocket, username As String, password As String, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs
    ''' <summary>
    ''' The login screens fill options from the profile, setting IsSecureConnection for port 443
    ''' rather than 80.
    ''' </summary>
    Function TryLoginAsync(profile As clsUserProfile, password As String, Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs)
    Function TryLoginAsync(profile As clsUserProfile, password As SecureString, Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs)
    ''' <summary>
    ''' A token in options counts only when IsCancellationAllowed is true, and SetCancellationToken
    ''' sets both. A failed login comes back as a reason and a detail reason, e.g. CouldNotLogin
    ''' with the detail Timeout.
    ''' </summary>
    Function TryLoginAsync(hostname As String, isRemote As Boolean, username As String, password As SecureString, Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs)
    Function TryLoginAsync(hostname As String, isRemote As Boolean, username As String, password As String, Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs)

End Interface
