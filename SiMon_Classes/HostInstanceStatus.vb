''' <summary>
''' Run-time state of a host instance.
''' </summary>
Public Enum HostInstanceStatus
    Stopped = 0
    Starting
    Running
    Stopping
End Enum
