''' <summary>
''' Lists 37 members without Description attributes, several with German names such as Regeln or
''' Bilder; from 3 on the values differ from DevOpsSaveType, where 3 is Images.
''' </summary>
Public Enum SimonImportType
    ''' <summary>
    ''' Unset is 0 and XNSystem is 1; later members continue implicitly from 2.
    ''' </summary>
    Unset = 0
    XNSystem = 1
    XNSystemHistory
    DataKonfigs
    Schemas
    Users
    Regeln
    Formeln
    Meldungen
    FilterIN
    Bilder
    Macros
    MacroVorlagen
    BasicUDP
    Exports
    MailClients
    CMICGINET
    KNXNet
    KNXr
    KNXw
    UDPCGIDATA
    UDPCMIRead
    UDPCMIWrite
    ApiKeys
    APIClasses
    APIMethods
    BacNetProperty
    BacNetServerProperty
    BacNetTransport
    Beckhoff
    ModBusMaster
    ModBusSlave
    SNMP
    OPCClients
    s7
    NeuralNets
    ''' <summary>
    ''' HostWebsocketConnectors is 36, the last value.
    ''' </summary>
    HostWebsocketConnectors

End Enum
