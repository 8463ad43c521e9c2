''' <summary>
''' Kinds of savable content, with Unspecified as the zero default.
''' </summary>
Public Enum SavableContent
    Unspecified
    DK
    CommonMacroCode
    MacroEditorConfiguration
    MacroTemplate
    Macro
    Rule
    Formula
    XamlSchema
    HtmlSchema
    Image
    User
    IO_APIClasses
    IO_APIMethods
    IO_KNX
    IO_ModBusMaster
    IO_ModBusSlave
    IO_MQTT
    IO_TAInput
    IO_TAOutput
    IO_HostWebsocketConnector
    UDP_Input
    IO_BacNetServerProp
    IO_BacNetProp
    IO_BacNetTransport
    Beckhoff
    CMICGIDATA
    CMICGINET
    OPCClients
    SNMP
    CMIUDP
    export
    FilterIN
    mail
    Notification
    NeuralNet
    S7
    BasicUDP
    XNSystemHistory
    XNSystemConfig
    ApiKeys
    ''' <summary>
    ''' This is the only member with an explicit value; all the others are implicit, so inserting a
    ''' member shifts the numbers of every member after it.
    ''' </summary>
    TestingType = 666

End Enum
