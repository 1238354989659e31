''' <summary>
''' Transport of a BACnet connection.
''' </summary>
Public Enum BACNetTransportType
    UDP = 0
End Enum
