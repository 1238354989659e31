''' <summary>
''' One issue of a XamlDisplay (a schema that did not load, a missing include), as the debug
''' window lists it.
''' </summary>
Public Class LoggingHelper

    Public ReadOnly Property Timestamp As Date
    Public ReadOnly Property Message As String
    Public ReadOnly Property Exception As Exception

    ''' <summary>
    ''' The message, then the exception's text when there is one.
    ''' </summary>
    Public ReadOnly Property FullMessage As String
        Get
            If Exception Is Nothing Then Return Message
            Return Message & Environment.NewLine & Exception.ToString()
        End Get
    End Property

    Public Sub New(message As String, Optional exception As Exception = Nothing)
        Me.Timestamp = Date.Now
        Me.Message = message
        Me.Exception = exception
    End Sub

End Class
