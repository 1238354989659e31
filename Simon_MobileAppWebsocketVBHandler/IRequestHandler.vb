' Contract for handlers that report progress as status text events.
Imports SiMon_Classes

Public Interface IRequestHandler

    Event StatusMessage(sender As IRequestHandler, statusMessage As String)

End Interface
