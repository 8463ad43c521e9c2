''' <summary>
''' Holds the message keys and separators used within this assembly, since a Module without a
''' modifier is Friend. Also holds the public enums for module dependency mode, result and identity.
''' </summary>
Module RequestConstants
    Public Const MethodKey As String = "m"
    Public Const ClientIDKey As String = "clientID"
    Public Const CallbackIDKey As String = "c_id"
    Public Const RegularSeparator As Char = "|"c
    Public Const ExportSeparator As Char = "%"c
    ''' <summary>
    ''' Unlike the two Char separators this is a multi-character String, so splitting on it needs a
    ''' string-separator Split overload.
    ''' </summary>
    Public Const AdvancedSeparator As String = "|simonsplit|"
End Module

Public Enum SiMonModuleDependencyMode
    unknown
    independent
    dependent
End Enum

Public Enum SiMonModuleResult
    unknown
    fail
    success
End Enum

''' <summary>
''' The enum is backed by Long because OneSignal (2147483648) exceeds Int32.MaxValue and Redundanz
''' (4294967296) needs bit 32. unknown = 0 is the empty combination.
''' </summary>
<Flags>
Public Enum SiMonModuleID As Long
    unknown = 0
    Communication = 1
    CMI_CGI_ReadNew = 2
    CMI_UDP_Read = 4
    CMI_UDP_Write = 8
    DBCleaner = 16
    DBStack = 32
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
    IO_KNX = 131072
    Lastgang = 262144
    Macros = 524288
    Mailing = 1048576
    NeuralNet = 2097152
    RegelnNew = 4194304
    RESTApi = 8388608
    S7 = 16777216
    SiMon_UDP = 33554432
    IO_MQTT = 67108864
    SolarInfo = 134217728
    WetterSammler = 268435456
    BasicUDP = 536870912
    SystemUsage = 1073741824
    OneSignal = 2147483648
    Redundanz = 4294967296
End Enum
