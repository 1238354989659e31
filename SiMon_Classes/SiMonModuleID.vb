''' <summary>
''' Module identifiers as bit flags on a Long: each named module has its own power of two, so IDs
''' can be combined with Or and tested with And, while unknown (0) sets no bit. OneSignal (2^31) and
''' Redundanz (2^32) exceed the Int32 range, which the Long base type allows.
''' </summary>
<Flags()>
Public Enum SiMonModuleID As Long
    ''' <summary>
    ''' Initial value
    ''' </summary>
    unknown = 0

    Calc = 1
    CMI_CGI_ReadNew = 2
    CMI_UDP_Read = 4
    CMI_UDP_Write = 8
    DBCleaner = 16
    DBStackNew = 32
    Devcon = 64
    Formel = 128
    HostWebSocket = 256
    HostWebsocketConnector = 512
    IO_BACnet = 1024
    IO_Beckhoff = 2048
    IO_NModBus_Master = 4096
    IO_NModbus_Slave = 8192
    IO_NModbusConverter = 16384
    IO_OPC_Client = 32768
    IO_SNMPManager = 65536
    KNX = 131072
    Lastgang = 262144
    Macros = 524288
    Mailing = 1048576
    NeuralNet = 2097152
    RegelnNew = 4194304
    RESTApi = 8388608
    S7 = 16777216
    SiMon_UDP = 33554432
    SMSSender = 67108864
    SolarInfo = 134217728
    WetterSammler = 268435456
    BasicUDP = 536870912
    SystemUsage = 1073741824
    OneSignal = 2147483648
    Redundanz = 4294967296
End Enum
