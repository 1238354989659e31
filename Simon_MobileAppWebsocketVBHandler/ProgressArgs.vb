''' <summary>
''' A progress report of a websocket request: an information text, or an error with its text.
''' </summary>
Public Class ProgressArgs

    Private Sub New(message As String, [error] As Exception)
        Me.Message = message
        Me.Error = [error]
    End Sub

    Public ReadOnly Property Message As String
    Public ReadOnly Property [Error] As Exception

    Public Shared Function InfoMessage(message As String) As ProgressArgs
        Return New ProgressArgs(message, Nothing)
    End Function

    ''' <summary>
    ''' Without a message the exception's own message is the text.
    ''' </summary>
    Public Shared Function ErrorMessage([error] As Exception, Optional message As String = "") As ProgressArgs
        Return New ProgressArgs(If(String.IsNullOrEmpty(message), [error]?.Message, message), [error])
    End Function

End Class
