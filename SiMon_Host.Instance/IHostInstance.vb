Imports SiMon_Classes
Imports Simon_MobileAppWebsocketVBHandler


''' <summary>
''' Provides the definition of the Host instance which represents an instance of the SiMon host.
''' </summary>
Public Interface IHostInstance

    ''' <summary>
    ''' Defines the intended run-time status for the host instance.
    ''' </summary>
    ReadOnly Property Status As HostInstanceStatus

    ReadOnly Property DatabaseSettings As clsIniOutput

    ReadOnly Property HostStartupSettings As HostStartupSettings

    ReadOnly Property HostWebcache As IHostWebsocketCache

    'Event to ALL listeners when the Status changes
    Event StatusChanged As EventHandler(Of HostStatusChangedEventArgs)

    'Event to request ALL listeners to log the entry
    Event HostLog As EventHandler(Of HostLoggingItem)

    ''' <summary>
    ''' A Sub with no Task, so callers cannot await startup.
    ''' </summary>
    Sub StartHostThread()

    Function StopHostAndWaitForFinish() As Task

    ''' <summary>
    ''' The payload may be omitted, in which case it is Nothing.
    ''' </summary>
    Function SendHostCommand(command As HostCommandType, Optional payload As Object = Nothing) As Task

End Interface

''' <summary>
''' Unknown is zero, so a HostCommandType that was never assigned reads as Unknown.
''' </summary>
Public Enum HostCommandType
    Unknown = 0
    Shutdown = 1
    Reload = 2
    TriggerDK = 3
End Enum
