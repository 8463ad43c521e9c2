''' <summary>
''' Lists the content categories of a DevOps export, each with a fixed explicit number, so
''' reordering the members cannot change any existing value.
''' </summary>
Public Enum DevOpsExportType
    BaseInformation = 0
    XNSystem = 1
    XNSystemHistory = 2
    XAMLSchemas = 3
    Images = 4
    Users = 5
    FilterIn = 6
    DataKonfigs = 7
    MailClients = 8
    Macros = 9
    MacroTemplates = 10
    Exports = 11
    UDPCMIWrite = 12
    UDPCMIRead = 13
    CMICGIData = 14
    CMICGINet = 15
    ModBusIO = 16
    BasicUDP = 17
    KNX = 18
    BACNet = 19
    Beckhoff = 20
    SNMP = 21
    API = 22
    HostWebSocketConnectors = 23
    OPC = 24
    Formel = 25
    Meldung = 26
    NeuralNet = 27
    S7 = 28

End Enum
