''' <summary>
''' A punch-through connection a host holds to a viewer (PunchThroughInformation.Clients).
''' </summary>
Public Class clsActivePunchThrough
End Class
