Imports System.Security

''' <summary>
''' Sends a login over a connected websocket and waits for the host's answer.
''' </summary>
Public Interface ILogin
    Inherits IRequestHandler

    ''' <summary>
    ''' The overloads without a socket parameter take no IWebsocket, so the socket they send on
    ''' comes from the implementing handler.
    ''' </summary>
    Function SendAndWaitForLoginRequest(username As String, password As SecureString) As clsHostLoginResultArgs
    Function SendAndWaitForLoginRequest(username As String, password As String) As clsHostLoginResultArgs
    ''' <summary>
    ''' Pass a socket only after ConnectionStateChanged has reported True.
    ''' clsWSClient.InitConnection returns before the connection exists, and through the router the
    ''' socket becomes usable only after the netAuth answer.
    ''' </summary>
    Function SendAndWaitForLoginRequest(socket As IWebsocket, username As String, password As SecureString) As clsHostLoginResultArgs
    Function SendAndWaitForLoginRequest(socket As IWebsocket, username As String, password As String) As clsHostLoginResultArgs
    ''' <summary>
    ''' The async forms give the same clsHostLoginResultArgs as a task instead of blocking the
    ''' caller.
    ''' </summary>
    Function SendAndWaitForLoginRequestAsync(username As String, password As SecureString) As Task(Of clsHostLoginResultArgs)
    Function SendAndWaitForLoginRequestAsync(username As String, password As String) As Task(Of clsHostLoginResultArgs)
    Function SendAndWaitForLoginRequestAsync(socket As IWebsocket, username As String, password As SecureString) As Task(Of clsHostLoginResultArgs)
    Function SendAndWaitForLoginRequestAsync(socket As IWebsocket, username As String, password As String) As Task(Of clsHostLoginResultArgs)

End Interface
