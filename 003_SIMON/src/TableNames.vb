Imports SIMON
Namespace Global.SIMON

Public Module TableNames

    ''' <summary>
    ''' Never throws to the caller. Any type other than config or history, log included, is logged
    ''' and yields the fallback name.
    ''' </summary>
    Public Function getXNSystemNameByConnType(ConnType As SiMon_Classes.DBConnectionType) As String
        ' Same value as XNSystemTables.Fallback. It stays in place whenever the type is not
        ' matched.
        Dim XNSystemName = "xnsystem"
        Try
            Select Case ConnType
                Case SiMon_Classes.DBConnectionType.Config
                    XNSystemName = "xnsystemconfig"
                Case SiMon_Classes.DBConnectionType.History
                    XNSystemName = "xnsystemhistory"
                Case Else
                    ' Thrown only to reach the Catch below, which logs it and keeps the fallback
                    ' name.
                    Throw New Exception(
                        message:=$"Critical Error. Unknown DBConnectionType in getXNSystemNameByConnType: Type:{ConnType}")
            End Select
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return XNSystemName
    End Function

    ''' <summary>
    ''' Returns an empty name for unknown and for any unmapped type, so callers must check for that
    ''' before building a query. These literals must stay equal to the HistoryTables constants.
    ''' </summary>
    Public Function GetHistoryDBNameByType(myType As SiMon_Classes.clsDataKonfig.DataKonfigTyp) As String
        Try
            Select Case myType
                Case SiMon_Classes.clsDataKonfig.DataKonfigTyp._nix
                    Return ""
                Case SiMon_Classes.clsDataKonfig.DataKonfigTyp._Integer
                    Return "TDATAWERTEINT"
                Case SiMon_Classes.clsDataKonfig.DataKonfigTyp._Bool
                    Return "TDATAWERTEBOOL"

                Case SiMon_Classes.clsDataKonfig.DataKonfigTyp._Numeric
                    Return "TDATAWERTENUMERIC"

                Case SiMon_Classes.clsDataKonfig.DataKonfigTyp._String
                    Return "TDATAWERTETEXT"

                Case SiMon_Classes.clsDataKonfig.DataKonfigTyp._XAML
                    Return "TDATAWERTEBLOB"

                Case SiMon_Classes.clsDataKonfig.DataKonfigTyp._DateTime
                    Return "TDATAWERTEDATETIME"

                Case Else
                    Return ""
            End Select
        Catch ex As Exception

            LogError(ex, True, False)
        End Try
        ' Reached only if the Select throws, because every case above returns.
        Return ""
    End Function

    ''' <summary>
    ''' Unlike GetHistoryDBNameByType this has no blob case, so blob, unknown and unmapped types all
    ''' give an empty name. A Nothing dk is caught and logged, and also gives an empty name.
    ''' </summary>
    Public Function GetHistoryValueTableName(dk As SiMon_Classes.clsDataKonfig) As String
        Dim valueTable = ""
        Try
            Select Case dk.valuetyp
                Case SiMon_Classes.clsDataKonfig.DataKonfigTyp._Bool
                    valueTable = HistoryTables.BoolHistory
                Case SiMon_Classes.clsDataKonfig.DataKonfigTyp._Integer
                    valueTable = HistoryTables.IntegerHistory
                Case SiMon_Classes.clsDataKonfig.DataKonfigTyp._Numeric
                    valueTable = HistoryTables.NumericHistory
                Case SiMon_Classes.clsDataKonfig.DataKonfigTyp._String
                    valueTable = HistoryTables.TextHistory
                Case SiMon_Classes.clsDataKonfig.DataKonfigTyp._DateTime
                    valueTable = HistoryTables.DateTimeHistory
            End Select
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return valueTable
    End Function

    ''' <summary>
    ''' Iterator: nothing here runs until the result is enumerated, so no work is done at the call
    ''' itself.
    ''' </summary>
    Public Iterator Function GetTableNames(connType As SiMon_Classes.DBConnectionType,
                                           Optional skipXnSystem As Boolean = False) As IEnumerable(Of String)
        ' Starts empty, so log and any unmatched connection type yield no names instead of
        ' failing.
        Dim lst = Enumerable.Empty(Of String)

        Select Case connType

            Case SiMon_Classes.DBConnectionType.Config
                lst = GetConfigTableNames(skipXnSystem)
            Case SiMon_Classes.DBConnectionType.History
                lst = GetHistoryTableNames(skipXnSystem)
            Case SiMon_Classes.DBConnectionType.Data
                'nothing
                lst = Enumerable.Empty(Of String)
        End Select

        For Each item As String In lst
            Yield item
        Next

    End Function

    ''' <summary>
    ''' xnsystemconfig comes first unless skipped. A config table left out of this list is missing
    ''' from what GetTableNames returns for config.
    ''' </summary>
    Public Iterator Function GetConfigTableNames(Optional skipXnSystem As Boolean = False) As IEnumerable(Of String)

        If Not skipXnSystem Then
            Yield getXNSystemNameByConnType(SiMon_Classes.DBConnectionType.Config)
        End If

        Yield ApiKeyTables.ApiKeys
        Yield ApiTables.ApiClasses
        Yield ApiTables.ApiMethods
        Yield ImageTables.Config
        Yield BACNetTables.Properties
        Yield BACNetTables.ServerProperties
        Yield BACNetTables.Transport
        ' These literals equal BeckhoffTables.Instances, ReadBlocks and WriteBlocks. A rename
        ' there must be repeated here.
        Yield "TConfigBeckhoffInstances"
        Yield "TConfigBeckhoffRBlocks"
        Yield "TConfigBeckhoffWBlocks"
        Yield CMITables.CgiData
        Yield CMITables.CgiNet
        Yield CMITables.UDPRead
        Yield CMITables.UDPWrite
        Yield KNXTables.Net
        Yield KNXTables.Read
        Yield KNXTables.Write
        Yield ModbusTables.Master
        Yield ModbusTables.MasterReadAddress
        Yield ModbusTables.MasterWriteAddress
        Yield ModbusTables.Slave
        Yield ModbusTables.SlaveDkAddress
        Yield OPCTables.Client
        Yield OPCTables.ClientRead
        Yield OPCTables.ClientWrite
        Yield SNMPTables.Config
        Yield SNMPTables.Read
        Yield SNMPTables.Write
        Yield DatakonfigTables.Config
        Yield DatakonfigTables.LastValueBlob
        Yield ExportTables.Config
        Yield ExportTables.Datakonfigs
        Yield FilterTables.Config
        Yield FormulaTables.Config
        Yield LastgangTables.Config
        Yield MailingTables.Config
        Yield NotificationTables.Config
        Yield NeuralNetworkTables.Config
        Yield MacroTables.Macros
        Yield MacroTables.Templates
        Yield RuleTables.Config
        Yield RuleTables.Detail
        Yield RuleTables.Result
        Yield S7Tables.Base
        Yield S7Tables.ReadBase
        Yield S7Tables.ReadConfigs
        Yield S7Tables.WriteConfigs
        Yield SchemaTables.WWW
        Yield SchemaTables.XAML
        Yield UDPTables.Receive
        Yield UserTables.Config
        Yield WebsocketConnectorTables.Config
        Yield WebsocketConnectorTables.Read
        Yield WebsocketConnectorTables.Write

        Yield MQTTTables.Broker
        Yield MQTTTables.Read
        Yield MQTTTables.Write
    End Function

    ''' <summary>
    ''' Order is xnsystemhistory, then bool, int, numeric, text, blob, datetime.
    ''' </summary>
    Public Iterator Function GetHistoryTableNames(Optional skipXnSystem As Boolean = False) As IEnumerable(Of String)
        If Not skipXnSystem Then
            Yield getXNSystemNameByConnType(SiMon_Classes.DBConnectionType.History)
        End If

        ' Every type passed below has a case in GetHistoryDBNameByType, so none of these yields an
        ' empty name.
        Yield GetHistoryDBNameByType(SiMon_Classes.clsDataKonfig.DataKonfigTyp._Bool)
        Yield GetHistoryDBNameByType(SiMon_Classes.clsDataKonfig.DataKonfigTyp._Integer)
        Yield GetHistoryDBNameByType(SiMon_Classes.clsDataKonfig.DataKonfigTyp._Numeric)
        Yield GetHistoryDBNameByType(SiMon_Classes.clsDataKonfig.DataKonfigTyp._String)
        Yield GetHistoryDBNameByType(SiMon_Classes.clsDataKonfig.DataKonfigTyp._XAML)
        Yield GetHistoryDBNameByType(SiMon_Classes.clsDataKonfig.DataKonfigTyp._DateTime)
    End Function

End Module

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class ApiKeyTables

    ''' <summary>
    ''' Changing a value here points the code at a differently named table. The table in the
    ''' database is not renamed with it.
    ''' </summary>
    Public Const ApiKeys As String = "TAPIKEYS"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class ApiTables

    Public Const ApiClasses As String = "TCONFIGAPICLASS"

    Public Const ApiMethods As String = "TCONFIGAPIMETHOD"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class ImageTables

    Public Const Config As String = "TBILDER"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class BACNetTables

    Public Const Properties As String = "TCONFIGBACNETPROP"

    Public Const ServerProperties As String = "TCONFIGBACNETSERVERPROP"

    Public Const Transport As String = "TCONFIGBACNETTRANSPORT"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class BeckhoffTables

    Public Const Read As String = "TCONFIGBECKHOFFR"

    Public Const Write As String = "TCONFIGBECKHOFFW"

    ''' <summary>
    ''' Also written out as a literal in GetConfigTableNames, so keep both equal.
    ''' </summary>
    Public Const Instances As String = "TConfigBeckhoffInstances"

    Public Const ReadBlocks As String = "TConfigBeckhoffRBlocks"

    Public Const WriteBlocks As String = "TConfigBeckhoffWBlocks"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class CMITables

    Public Const CgiData As String = "TCONFIGCMICGIDATA"

    Public Const CgiNet As String = "TCONFIGCMICGINET"

    Public Const UDPRead As String = "TCONFIGUDPCMIREAD"

    Public Const UDPWrite As String = "TCONFIGUDPCMIWRITE"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class KNXTables

    Public Const Net As String = "TCONFIGKNXNET"

    Public Const Read As String = "TCONFIGKNXR"

    Public Const Write As String = "TCONFIGKNXW"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class ModbusTables

    Public Const Master As String = "TCONFIGNMODBUSMASTER"

    Public Const MasterReadAddress As String = "TCONFIGNMODBUSMASTERREADADDR"

    Public Const MasterWriteAddress As String = "TCONFIGNMODBUSMASTERWRITEADDR"

    Public Const Slave As String = "TCONFIGNMODBUSSLAVE"

    Public Const SlaveDkAddress As String = "TCONFIGNMODBUSSLAVEDKADDR"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class OPCTables

    Public Const Client As String = "TCONFIGOPCCLIENT"

    Public Const ClientRead As String = "TCONFIGOPCCLIENTREADADD"

    Public Const ClientWrite As String = "TCONFIGOPCCLIENTWRITEADD"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class SNMPTables

    Public Const Config As String = "TCONFIGSNMP"

    Public Const Read As String = "TCONFIGSNMPREADADDR"

    Public Const Write As String = "TCONFIGSNMPWRITEADDR"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class DatakonfigTables

    Public Const Config As String = "TDATAKONFIG"

    Public Const LastValueBlob As String = "TDATAKONFIGBLOB"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class HistoryTables

    ''' <summary>
    ''' Must match the literals in GetHistoryDBNameByType. GetHistoryValueTableName reads these
    ''' constants instead, so a mismatch would send the two lookups to different tables.
    ''' </summary>
    Public Const BoolHistory As String = "TDATAWERTEBOOL"

    Public Const BlobHistory As String = "TDATAWERTEBLOB"

    Public Const NumericHistory As String = "TDATAWERTENUMERIC"

    Public Const IntegerHistory As String = "TDATAWERTEINT"

    Public Const TextHistory As String = "TDATAWERTETEXT"

    Public Const DateTimeHistory As String = "TDATAWERTEDATETIME"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class ExportTables

    Public Const Config As String = "TEXPORT"

    Public Const Datakonfigs As String = "TEXPORTDATAKONFIGS"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class FilterTables

    Public Const Config As String = "TFILTERIN"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class FormulaTables

    Public Const Config As String = "TFORMEL"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class LastgangTables

    Public Const Config As String = "TLASTGANG"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class MacroTables

    Public Const Macros As String = "TMACROS"

    Public Const Templates As String = "TMACROVORLAGEN"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class MailingTables

    Public Const Config As String = "TMAILING"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class NotificationTables

    Public Const Config As String = "TMELDUNG"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class NeuralNetworkTables

    Public Const Config As String = "TNEURALNETWORKBASE"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class RuleTables

    Public Const Config As String = "TREGEL"

    Public Const Detail As String = "TREGELDETAIL"

    Public Const Result As String = "TREGELERG"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class S7Tables

    Public Const Base As String = "TS7BASE"

    Public Const ReadBase As String = "TS7READBASE"

    Public Const ReadConfigs As String = "TS7READCONFIGS"

    Public Const WriteConfigs As String = "TS7WRITECONFIGS"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class SchemaTables
    Public Const WWW As String = "TWWWSCHEMA"

    Public Const XAML As String = "TSCHEMA"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class UDPTables

    Public Const Receive As String = "TUDPRECEIVE"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class UserTables

    Public Const Config As String = "TUSER"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class XNSystemTables

    ''' <summary>
    ''' Fallback is what getXNSystemNameByConnType returns for an unknown connection type. All three
    ''' values are repeated there as literals and must stay equal.
    ''' </summary>
    Public Const Fallback As String = "xnsystem"

    Public Const Config As String = "xnsystemconfig"

    Public Const History As String = "xnsystemhistory"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class WebsocketConnectorTables

    Public Const Config As String = "TWebsocketConnector"

    Public Const Read As String = "TWebsocketConnectorRead"

    Public Const Write As String = "TWebsocketConnectorWrite"

End Class

''' <summary>
''' Given table names and schema names for all data tables managed by the application.
''' </summary>
Public Class MQTTTables

    Public Const Broker As String = "TConfigMQTTBroker"

    Public Const Read As String = "TConfigMQTTRead"

    Public Const Write As String = "TConfigMQTTWrite"
End Class

End Namespace
