''' <summary>
''' Sends the init request and awaits its result, with info and error logging.
''' </summary>
Public Interface IInitRequest

    Function SendAndWaitForInitRequestAsync() As Task(Of clsInitRequestResultArgs)
    Sub LogInfo(info As String)
    Sub LogError(ex As Exception, Optional message As String = "")

End Interface
