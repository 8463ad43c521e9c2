Imports System.ComponentModel

''' <summary>
''' Every value is explicit, 0 through 58 without gaps, so reordering members changes nothing; keep
''' existing numbers and give new entries 59 or later.
''' </summary>
Public Enum DevOpsSaveType
    ''' <summary>
    ''' Unknown is 0, so a default-initialised value reads Unknown.
    ''' </summary>
    <Description("Unknown type")> Unknown = 0
    ''' <summary>
    ''' XNSystem and XNSystemHistory share the values 1 and 2 with SimonImportType, but the two
    ''' enums diverge from 3 on: Images is 3 here, while DataKonfigs is 3 there, so a number from
    ''' one does not name the same kind in the other.
    ''' </summary>
    <Description("XNSystem")> XNSystem = 1
    <Description("XNSystemHistory")> XNSystemHistory = 2
    <Description("Images")> Images = 3
    <Description("Datakonfigs")> Datakonfigs = 4
    <Description("Formulas")> Formulas = 5
    <Description("Macros")> Macros = 6
    <Description("Macro templates")> MacroTemplates = 7
    <Description("Common macro code")> CommonMacroCode = 8
    <Description("Rule")> Rule = 9
    <Description("Rule detail")> RuleDetail = 10
    <Description("Rule result")> RuleResult = 11
    <Description("Users")> Users = 12
    ''' <summary>
    ''' Several descriptions extend the member name rather than repeat it, as XAML reads XAML schema
    ''' and HTML reads HTML schema, so a lookup by description text must use the label, not the
    ''' name.
    ''' </summary>
    <Description("XAML schema")> XAML = 13
    <Description("HTML schema")> HTML = 14
    <Description("Mail")> Mail = 15
    <Description("SMS")> SMS = 16
    <Description("Exports")> Exports = 17
    <Description("ExportDatakonfigs")> ExportDatakonfigs = 18
    <Description("Filter in")> FilterIN = 19
    <Description("Location")> Location = 20
    <Description("Notification")> Notification = 21
    <Description("Evist calc")> EvistCalc = 22
    <Description("CMI UDP")> CMIUDP = 23
    <Description("CMI UDP Read")> CMIUDPRead = 24
    <Description("CMI UDP Write")> CMIUDPWrite = 25
    <Description("CMI CGI Data")> CMICGIData = 26
    <Description("CMI CGI Net")> CMICGINet = 27
    <Description("Basic UDP")> BasicUDP = 28
    ''' <summary>
    ''' REST_API_Classes and REST_API_Methods are plural with underscores, while their labels are
    ''' singular: REST API class and REST API Method.
    ''' </summary>
    <Description("REST API class")> REST_API_Classes = 29
    <Description("REST API Method")> REST_API_Methods = 30
    <Description("BACNet Property")> BACNetProperty = 31
    <Description("BACNet Transport")> BACNetTransport = 32
    <Description("BACNet Server Property")> BACNetServerProperty = 33
    <Description("Beckhoff Net")> BeckhoffNet = 34
    <Description("Beckhoff read/write blocks")> BeckhoffBlock = 35
    <Description("KNX Net")> KNXNet = 36
    <Description("KNX Data")> KNXData = 37
    <Description("Modbus master")> ModbusMaster = 38
    <Description("Modbus slave")> ModbusSlave = 39
    <Description("Modbus read/write entry")> ModbusItem = 40
    <Description("Modbus dk address")> ModbusDkAddress = 41
    <Description("MQTT Broker")> MQTTBroker = 42
    <Description("MQTT Item")> MQTTItem = 43
    <Description("OPC Clients")> OPCClients = 44
    <Description("OPC Item")> OPCItem = 45
    ''' <summary>
    ''' SNMP is labelled SNMP Manager and SNMPItem is labelled SNMP Manager item, so each label
    ''' carries a word the member name lacks.
    ''' </summary>
    <Description("SNMP Manager")> SNMP = 46
    <Description("SNMP Manager item")> SNMPItem = 47
    <Description("Neural Net")> NeuralNet = 48
    <Description("S7")> S7 = 49
    <Description("S7 Base")> S7Base = 50
    ''' <summary>
    ''' S7WriteConfig (51) comes before S7ReadConfig (52) and S7ReadSubConfig (53), and their labels
    ''' drop the Config suffix.
    ''' </summary>
    <Description("S7 Write")> S7WriteConfig = 51
    <Description("S7 Read")> S7ReadConfig = 52
    <Description("S7 Read Sub")> S7ReadSubConfig = 53
    <Description("HostWebSocketConnector")> HostWebSocketConnector = 54
    <Description("HostWebSocketConnector read")> HostWebSocketConnectorRead = 55
    <Description("HostWebSocketConnector write")> HostWebSocketConnectorWrite = 56
    ''' <summary>
    ''' The description Lastgang is German, while the neighbouring descriptions are English.
    ''' </summary>
    <Description("Lastgang")> Lastgang = 57
    ''' <summary>
    ''' ApiKey at 58 closes the gapless run, so the enum holds 59 regular values plus TestSaveType,
    ''' 60 members in all.
    ''' </summary>
    <Description("Api key")> ApiKey = 58
    ''' <summary>
    ''' Set to 666 like TestingType in SavableContent, far above the regular range.
    ''' </summary>
    <Description("Test element")> TestSaveType = 666

End Enum
