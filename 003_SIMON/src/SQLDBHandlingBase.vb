' Declares the abstract database layer behind a set of narrow interfaces, one per subsystem:
' history, connections, table creation, schema updates, API keys, BACnet, KNX, Modbus, S7, users,
' XNSystem and others. Nearly every member is MustOverride, so a concrete subclass for one SQL
' engine supplies all query logic, and a caller can depend on just the interface it needs. Shared
' collaborators sit in Protected Friend fields that subclasses can read: websocket sender and
' cache, culture service, DB caches and a write-pipeline factory. Connections are handed out as
' IDbConnection by GetNewConnection and handed back through the ReleaseDBObject overloads. Several
' write methods instead take a connection from the caller, which lets a batch of writes share one
' connection. Schema upgrades form a chain of DBUpdate steps named by version pair.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Classes

Public MustInherit Partial Class SQLDBHandlingBase
    Implements ISingleDBHandler, IDBHandlerDataVis, IDBHandlerConnections, IDBTableCreator, IDBUpdater, IDBCommonQueries, IDBEvents, IDBHandlerHistory, IDBHandlerAPI, IDBHandlerApiKeys, IDBHandlerBACNet, IDBHandlerBasicUDP, IDBHandlerBeckhoff, IDBHandlerBilder, IDBHandlerCMI, IDBHandlerDataKonfigs, IDBHandlerExport, IDBHandlerFilterIN, IDBHandlerFormel, IDBHandlerKNX, IDBHandlerLastgang, IDBHandlerMacro, IDBHandlerMailing, IDBHandlerMeldung, IDBHandlerModBus, IDBHandlerMQTT, IDBHandlerNeuralNet, IDBHandlerOPC, IDBHandlerRegel, IDBHandlerS7, IDBHandlerXAMLSchema, IDBHandlerSNMP, IDBHandlerUser, IDBHandlerWebsocketConnector, IDBHandlerWWWSchema, IDBHandlerXNSystem, IDBObjectReleaser

    ''' <summary>
    ''' Private ReadOnly, so it can be set only in its declaration or in a constructor of this
    ''' class. Derived classes cannot reach it and must go through members of this class to use it.
    ''' </summary>
    Private ReadOnly _ServiceManager As IDBHandlerServiceManager

    ''' <summary>
    ''' Protected Friend exposes these collaborators to subclasses and to any code in the same
    ''' assembly. They are plain mutable fields, so each one must be assigned before a subclass
    ''' member reads it. Otherwise that member gets Nothing and fails on first use.
    ''' </summary>
    Protected Friend WebsocketSender As IHostWebsocketSender
    Protected Friend WebsocketCache As IHostWebsocketCache
    Protected Friend HostCultureService As IHostCultureService
    ''' <summary>
    ''' Held through interfaces, so a different cache implementation can be assigned without
    ''' changing any subclass code.
    ''' </summary>
    Protected Friend DBCache As IDBCache
    Protected Friend DBStackCache As IDBStackCache
    Protected Friend DKWritePipelineFactory As IDKWritePipelineFactory


    ''' <summary>
    ''' Four Private Const keys in prev/new pairs, one pair for history and one for config, matching
    ''' the two DBConnectionType values used throughout this class. Being Private, they are visible
    ''' only inside this class.
    ''' </summary>
    Private Const ConnectionTestContextIdPrevMsgHistory As String = "prevmsghistory"
    Private Const ConnectionTestContextIdNewMsgHistory As String = "newmsghistory"
    Private Const ConnectionTestContextIdPrevMsgConfig As String = "prevmsgconfig"
    Private Const ConnectionTestContextIdNewMsgConfig As String = "newmsgconfig"


    ''' <summary>
    ''' In VB only the declaring class may execute RaiseEvent. A subclass therefore cannot raise
    ''' ExportRequested itself and needs a member of this class to do it. Handlers attached through
    ''' IDBEvents and through this class land on the same event.
    ''' </summary>
    Public Event ExportRequested As ExportRequestedEventHandler Implements IDBEvents.ExportRequested
    ''' <summary>
    ''' The by-name export event follows the same raising rule. Its handlers must match the
    ''' ExportRequestedByNameEventHandler delegate, not the one used by ExportRequested.
    ''' </summary>
    Public Event ExportByNameRequested As ExportRequestedByNameEventHandler Implements IDBEvents.ExportByNameRequested


    ''' <summary>
    ''' Nur Wert wird gelesen da im Backend die liste der nachzutragenden historywerte nur clsvaluedate enthalten darf
    ''' </summary>
    Public MustOverride Function GetHistoryValueCount(ByVal dk As clsDataKonfig) As Integer Implements IDBHandlerDataVis.GetHistoryValueCount

    ''' <summary>
    ''' Overload with a date window. An omitted Von or Bis arrives as Date's default value, so an
    ''' implementation cannot tell an omitted bound from one passed explicitly as Nothing. A call
    ''' with only dk binds to the single-parameter overload above, because VB prefers a candidate
    ''' that needs no omitted optional arguments.
    ''' </summary>
    Public MustOverride Function GetHistoryValueCount(ByVal dk As clsDataKonfig, Optional Von As Date = Nothing, Optional Bis As Date = Nothing) As Integer Implements IDBHandlerDataVis.GetHistoryValueCount

    ''' <summary>
    ''' Returns one ID's history between Von and Bis as a single String rather than a collection.
    ''' The subclass decides the format of that text.
    ''' </summary>
    Public MustOverride Function GetHistoryValuesSingleString(ID As Long, Von As Date, Bis As Date) As String Implements IDBHandlerDataVis.GetHistoryValuesSingleString

    ''' <summary>
    ''' One implementation satisfies both IDBHandlerConnections and ISingleDBHandler, so a signature
    ''' change here breaks both interfaces at once. ExMessage is Optional ByRef: a caller that
    ''' passes a variable can read the message back, while one that omits it never sees the text.
    ''' GenerateLogOnException defaults to True.
    ''' </summary>
    Public MustOverride Function GetNewConnection(ConnType As DBConnectionType, Optional GenerateLogOnException As Boolean = True, Optional ByRef ExMessage As String = "") As IDbConnection Implements IDBHandlerConnections.GetNewConnection, ISingleDBHandler.GetNewConnection

    ''' <summary>
    ''' Also implements two interfaces at once. It is selected per DBConnectionType, so Config and
    ''' History can be given different connection strings.
    ''' </summary>
    Public MustOverride Function GetNewConnectionString(ConnType As DBConnectionType) As String Implements IDBHandlerConnections.GetNewConnectionString, ISingleDBHandler.GetNewConnectionString

    ''' <summary>
    ''' ByRef lets an implementation change the caller's own variable, for example setting it to
    ''' Nothing after disposal, rather than only a copy of the reference. This applies to all three
    ''' release overloads.
    ''' </summary>
    Public MustOverride Sub ReleaseDBObject(ByRef someConnection As IDbConnection) Implements IDBObjectReleaser.ReleaseDBObject, IDBHandlerConnections.ReleaseDBObject

    ''' <summary>
    ''' The release overloads are resolved by the argument's static type. A variable declared
    ''' IDbCommand reaches this one, and one declared IDataReader reaches the next.
    ''' </summary>
    Public MustOverride Sub ReleaseDBObject(ByRef someCommand As IDbCommand) Implements IDBObjectReleaser.ReleaseDBObject, IDBHandlerConnections.ReleaseDBObject

    ''' <summary>
    ''' Each release overload implements both IDBObjectReleaser and IDBHandlerConnections. Code that
    ''' holds only the releaser interface can therefore free objects without access to connection
    ''' creation.
    ''' </summary>
    Public MustOverride Sub ReleaseDBObject(ByRef someReader As IDataReader) Implements IDBObjectReleaser.ReleaseDBObject, IDBHandlerConnections.ReleaseDBObject

    ''' <summary>
    ''' Config and History tables are created by separate calls. A fresh installation needs this
    ''' method and CreateAllTablesInHistoryDatabase, each against its own database kind.
    ''' </summary>
    Public MustOverride Sub CreateAllTablesInConfigDatabase() Implements IDBTableCreator.CreateAllTablesInConfigDatabase

    Public MustOverride Sub CreateAllTablesInHistoryDatabase() Implements IDBTableCreator.CreateAllTablesInHistoryDatabase

    ''' <summary>
    ''' Returns an Integer, not a Boolean. How existence is encoded in that number is decided by the
    ''' subclass, so callers should check the implementation before comparing it.
    ''' </summary>
    Public MustOverride Function DoesTableExist(tabelle_name As String, conntype As DBConnectionType) As Integer Implements IDBTableCreator.DoesTableExist

    ''' <summary>
    ''' columnSettings travels with the rename so the implementation can restate the column
    ''' definition where an engine's rename syntax needs it. The Integer result comes from the
    ''' subclass.
    ''' </summary>
    Public MustOverride Function RenameColumn(tableName As String, oldColumnName As String, newColumnName As String, columnSettings As String, connectionType As DBConnectionType) As Integer Implements IDBTableCreator.RenameColumn

    ''' <summary>
    ''' Not tied to any interface, so the DB-stack write path is reached through this type directly.
    ''' Both connections are passed because one item can concern the config and the history
    ''' database. GenerateExOutput is ByRef, so the implementation can change the flag the caller
    ''' then carries into its next call.
    ''' </summary>
    Public MustOverride Function ExecuteDBStackItem(myItem As DbDkWriteArgs, connConfig As IDbConnection, connHistory As IDbConnection, ByRef GenerateExOutput As Boolean) As Integer

    ''' <summary>
    ''' Block variant for a run of items that only need the config connection. The connection is
    ''' ByVal, so replacing the reference inside the method does not reach the caller.
    ''' </summary>
    Public MustOverride Function ExecuteDBStackConfigBlock(ByVal myItems As IEnumerable(Of DbDkWriteArgs), ByVal connConfig As IDbConnection, ByRef GenerateExOutput As Boolean) As Integer

    ''' <summary>
    ''' History counterpart of the config block: same ByVal connection and ByRef GenerateExOutput,
    ''' but it writes through connHistory.
    ''' </summary>
    Public MustOverride Function ExecuteDBStackHistoryBlock(ByVal myItems As IEnumerable(Of DbDkWriteArgs), ByVal connHistory As IDbConnection, ByRef GenerateExOutput As Boolean) As Integer

    ''' <summary>
    ''' Upgrade chain: each step is named by its from/to version pair, and the "to" part of one step
    ''' equals the "from" part of the next. Each step gets a ByRef output to report its result and a
    ''' DBType for the database kind. A new step would be declared here as MustOverride, which
    ''' forces every concrete subclass to implement it before it compiles.
    ''' </summary>
    Protected MustOverride Sub DBUpdate100_101(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate101_102(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate102_103(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate103_104(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate104_105(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate105_106(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate106_107(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate107_108(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate108_109(ByRef output As Integer, ByVal DBType As DBConnectionType)

    ''' <summary>
    ''' Read the suffixes as a chain, not as numbers: 108_109 is followed by 109_1010, and that step
    ''' by 1010_1011.
    ''' </summary>
    Protected MustOverride Sub DBUpdate109_1010(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate1010_1011(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate1011_1012(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate1012_1013(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate1013_1014(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate1014_1015(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate1015_1016(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate1016_1017(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate1017_1018(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate1018_1019(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate1019_1020(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate1020_1021(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate1021_1022(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate1022_1023(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate1023_1024(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate1024_1025(ByRef output As Integer, ByVal DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate1025_1026(ByRef output As Integer, ByVal DBType As DBConnectionType)

    ''' <summary>
    ''' Last step of the chain. 1027 is the highest target version this class declares an upgrade
    ''' for.
    ''' </summary>
    Protected MustOverride Sub DBUpdate1026_1027(ByRef output As Integer, ByVal DBType As DBConnectionType)

    ''' <summary>
    ''' Returns the provider-specific DbCommand, so shared code can build commands without knowing
    ''' the engine type.
    ''' </summary>
    Public MustOverride Function GetDBCommand() As Data.Common.DbCommand Implements IDBCommonQueries.GetDBCommand

    ''' <summary>
    ''' Parameter name conventions differ between ADO.NET providers, so the subclass decides how
    ''' name is applied when it builds the DbParameter from name and value.
    ''' </summary>
    Public MustOverride Function GetDBParameter(name As String, value As Object) As Data.Common.DbParameter Implements IDBCommonQueries.GetDBParameter

    ''' <summary>
    ''' ConnType defaults to Config. Clearing a history table therefore requires passing
    ''' DBConnectionType.History explicitly; otherwise the same table name is looked up in the
    ''' config database.
    ''' </summary>
    Public MustOverride Sub DeleteAllFromTable(tablename As String, Optional ConnType As DBConnectionType = DBConnectionType.Config) Implements IDBCommonQueries.DeleteAllFromTable

    ''' <summary>
    ''' Returns a reader. commandobj is ByRef, so the caller also receives the command that produced
    ''' it and can hand both to the ReleaseDBObject overloads.
    ''' </summary>
    Public MustOverride Function DoExecuteReader(_statement As String, ByRef commandobj As Data.Common.DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Data.Common.DbDataReader Implements IDBCommonQueries.DoExecuteReader

    ''' <summary>
    ''' Overload taking statement text and an optional parameter list that defaults to Nothing. Like
    ''' the other helpers, it targets Config unless ConnType says otherwise.
    ''' </summary>
    Public MustOverride Function DoExecuteNonQuery(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.Config, Optional SQLParameters As List(Of Data.Common.DbParameter) = Nothing) As Integer Implements IDBCommonQueries.DoExecuteNonQuery

    ''' <summary>
    ''' Command-object overload. ByRef lets the implementation return a different command instance
    ''' to the caller.
    ''' </summary>
    Public MustOverride Function DoExecuteNonQuery(ByRef commandobj As Data.Common.DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements IDBCommonQueries.DoExecuteNonQuery

    ''' <summary>
    ''' Both DoExecuteScalar overloads return Integer, so whatever scalar the query yields is
    ''' delivered as an Integer.
    ''' </summary>
    Public MustOverride Function DoExecuteScalar(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.Config, Optional SQLParameters As List(Of Data.Common.DbParameter) = Nothing) As Integer Implements IDBCommonQueries.DoExecuteScalar

    Public MustOverride Function DoExecuteScalar(ByRef commandobj As Data.Common.DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements IDBCommonQueries.DoExecuteScalar

    ''' <summary>
    ''' Runs a caller-supplied query for one ID and shapes the rows by CalculationMode into
    ''' LastgangHistoryValue. It has the same result type and mode parameter as
    ''' LoadFormattedHistoryByDKIDWithinTimeframe.
    ''' </summary>
    Public MustOverride Function HandleFormattedHistoryValueQuery(ID As Long, query As String, mode As clsLastgang.CalculationMode) As List(Of LastgangHistoryValue)

    ''' <summary>
    ''' Maps a DataKonfigTyp to a String describing the value type for the config table. Column type
    ''' names vary between SQL engines, which is why this mapping lives in the subclass.
    ''' </summary>
    Public MustOverride Function GetDKKonfigTableValueType(myType As clsDataKonfig.DataKonfigTyp) As String

    ''' <summary>
    ''' Protected, so only this class hierarchy can call it. It reports the outcome of the column
    ''' rename as an Integer.
    ''' </summary>
    Protected MustOverride Function RenameBilderBinaryColumn() As Integer

#Region "IDBHandlerDataVis Interface"
    ''' <summary>
    ''' TOP defaults to 0 and Upload to False. What a limit of 0 means is up to the subclass.
    ''' </summary>
    Public MustOverride Function LoadAllWerteByDataKonfig(ID As Long, Optional Upload As Boolean = False, Optional TOP As Long = 0) As ObservableCollection(Of clsValueDate) Implements IDBHandlerHistory.LoadAllWerteByDataKonfig

    ''' <summary>
    ''' The time-window variant returns a List, whereas the unwindowed loader returns an
    ''' ObservableCollection. Callers must not assume change notifications here.
    ''' </summary>
    Public MustOverride Function LoadAllWerteByDataKonfigAndREALTime(ID As Long, Von As Date, Bis As Date) As List(Of clsValueDate) Implements IDBHandlerHistory.LoadAllWerteByDataKonfigAndREALTime

    ''' <summary>
    ''' Delivers its result as a String, not as a DataTable object. The array overload further down
    ''' does the same for several IDs.
    ''' </summary>
    Public MustOverride Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(ID As Long, Von As Date, Bis As Date) As String Implements IDBHandlerHistory.LoadAllWerteByDataKonfigAndREALTimeIntoDataTable

    ''' <summary>
    ''' The only loader here whose items are clsWertMig instead of clsValueDate, limited by TOP,
    ''' which defaults to 0.
    ''' </summary>
    Public MustOverride Function LoadWerteByDataKonfigAndTop(ID As Long, Optional TOP As Long = 0) As ObservableCollection(Of clsWertMig) Implements IDBHandlerHistory.LoadWerteByDataKonfigAndTop

    ''' <summary>
    ''' Differs from the single-ID overload only by taking IDs() As Long. An empty array or Nothing
    ''' is passed to the subclass as is.
    ''' </summary>
    Public MustOverride Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(IDs() As Long, Von As Date, Bis As Date) As String Implements IDBHandlerHistory.LoadAllWerteByDataKonfigAndREALTimeIntoDataTable

#End Region 'IDBHandlerDataVis Interface

#Region "Lastgang"
    ''' <summary>
    ''' Modus selects the calculation applied to each Lastgang value between Von and Bis. It shares
    ''' its result type with HandleFormattedHistoryValueQuery.
    ''' </summary>
    Public MustOverride Function LoadFormattedHistoryByDKIDWithinTimeframe(ID As Long,
                                            Modus As clsLastgang.CalculationMode,
                                            Von As Date,
                                            Bis As Date) As List(Of LastgangHistoryValue) Implements IDBHandlerHistory.LoadFormattedHistoryByDKIDWithinTimeframe

    ''' <summary>
    ''' valueTable is a table name given as a String, and valuesToKeep is the number of values to
    ''' retain for ID. The Integer result comes from the subclass.
    ''' </summary>
    Public MustOverride Function DeleteHistoryValuesForDBCleaner(ByVal ID As Long, ByVal valueTable As String, ByVal valuesToKeep As Long) As Integer Implements IDBHandlerHistory.DeleteHistoryValuesForDBCleaner

#End Region 'Lastgang
    ''' <summary>
    ''' Returns a BlockingCollection, a thread-safe collection from System.Collections.Concurrent,
    ''' so the loaded DataKonfigs can be taken from several threads.
    ''' </summary>
    Public MustOverride Function LoadDataKonfigByDatum(_datum As Date) As BlockingCollection(Of clsDataKonfig) Implements IDBHandlerHistory.LoadDataKonfigByDatum

#Region "apikeys"

    ''' <summary>
    ''' This region carries the IDBHandlerAPI members for API classes and methods. Key handling
    ''' follows in the next region.
    ''' </summary>
    Public MustOverride Function schreibeConfigApiClass(Config As clsConfigApiClass) As Integer Implements IDBHandlerAPI.schreibeConfigApiClass

    Public MustOverride Function schreibeConfigApiMethod(Config As clsConfigApiMethod) As Integer Implements IDBHandlerAPI.schreibeConfigApiMethod

    ''' <summary>
    ''' Read methods return ObservableCollection, which raises change notifications when items are
    ''' added or removed after loading.
    ''' </summary>
    Public MustOverride Function readConfigApiClassFromDB() As ObservableCollection(Of clsConfigApiClass) Implements IDBHandlerAPI.readConfigApiClassFromDB

    Public MustOverride Function readConfigApiMethodFromDB() As ObservableCollection(Of clsConfigApiMethod) Implements IDBHandlerAPI.readConfigApiMethodFromDB

    Public MustOverride Function DeleteSingleApiClassFromDB(ApiClass As clsConfigApiClass) As Integer Implements IDBHandlerAPI.DeleteSingleApiClassFromDB

    Public MustOverride Function DeleteSingleApiMethodFromDB(ApiMethod As clsConfigApiMethod) As Integer Implements IDBHandlerAPI.DeleteSingleApiMethodFromDB

#End Region 'apikeys

#Region "apikeys"

    ''' <summary>
    ''' Loads all stored API keys as an ObservableCollection.
    ''' </summary>
    Public MustOverride Function ReadApiKeys() As ObservableCollection(Of clsApiKey) Implements IDBHandlerApiKeys.ReadApiKeys

    ''' <summary>
    ''' Boolean result plus ByRef key: the implementation can hand the matching clsApiKey back
    ''' through key along with the verdict for keyValue.
    ''' </summary>
    Public MustOverride Function CheckApiKeyValid(keyValue As Guid, ByRef key As clsApiKey) As Boolean Implements IDBHandlerApiKeys.CheckApiKeyValid

    ''' <summary>
    ''' Insert-or-update returning the row ID as Integer, so the caller can learn the ID of a key
    ''' that was newly inserted.
    ''' </summary>
    Public MustOverride Function UpsertApiKeyReturningID(key As clsApiKey) As Integer Implements IDBHandlerApiKeys.UpsertApiKeyReturningID

    Public MustOverride Function DeleteSingleApiKey(key As clsApiKey) As Integer Implements IDBHandlerApiKeys.DeleteSingleApiKey

    ''' <summary>
    ''' Removes keys past their expiry in one call and returns an Integer from the subclass.
    ''' </summary>
    Public MustOverride Function DeleteExpiredKeys() As Integer Implements IDBHandlerApiKeys.DeleteExpiredKeys

#End Region 'apikeys

#Region "bacnet"

    ''' <summary>
    ''' _onlyActive defaults to False, so omitting it asks for the unfiltered list of BACnet
    ''' properties.
    ''' </summary>
    Public MustOverride Function readConfigBACnetPropfromDB(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsBACnetProperty) Implements IDBHandlerBACNet.readConfigBACnetPropfromDB

    Public MustOverride Function readConfigBACnetTransportfromDB() As ObservableCollection(Of clsBACnetTransport) Implements IDBHandlerBACNet.readConfigBACnetTransportfromDB

    Public MustOverride Function readConfigBACnetServerPropfromDB() As ObservableCollection(Of clsBACnetServerProperty) Implements IDBHandlerBACNet.readConfigBACnetServerPropfromDB

    ''' <summary>
    ''' Returns plain strings rather than config objects, unlike the other BACnet readers.
    ''' </summary>
    Public MustOverride Function readConfigBACnetServerBBMDfromDB() As List(Of String) Implements IDBHandlerBACNet.readConfigBACnetServerBBMDfromDB

    ''' <summary>
    ''' BACnet writes return an Integer from the subclass.
    ''' </summary>
    Public MustOverride Function writeConfigBACnetProptoDB(BACnetProperty As clsBACnetProperty) As Integer Implements IDBHandlerBACNet.writeConfigBACnetProptoDB

    Public MustOverride Function writeConfigBACnetTransporttoDB(BACnetTransport As clsBACnetTransport) As Integer Implements IDBHandlerBACNet.writeConfigBACnetTransporttoDB

    Public MustOverride Function writeConfigBACnetServerProptoDB(BACnetServerProperty As clsBACnetServerProperty) As Integer Implements IDBHandlerBACNet.writeConfigBACnetServerProptoDB

    ''' <summary>
    ''' Deletes take the whole object, leaving the subclass to choose which of its fields identifies
    ''' the row.
    ''' </summary>
    Public MustOverride Function DeleteSingleBACnetServerPropFromDB(serverProp As clsBACnetServerProperty) As Integer Implements IDBHandlerBACNet.DeleteSingleBACnetServerPropFromDB

    Public MustOverride Function DeleteSingleBACnetPropFromDB(prop As clsBACnetProperty) As Integer Implements IDBHandlerBACNet.DeleteSingleBACnetPropFromDB

    Public MustOverride Function DeleteSingleBACnetTransportFromDB(transport As clsBACnetTransport) As Integer Implements IDBHandlerBACNet.DeleteSingleBACnetTransportFromDB


#End Region 'bacnet

#Region "basicUDP"

    ''' <summary>
    ''' Keyed by sName, whereas most other delete methods take an object or an ID.
    ''' </summary>
    Public MustOverride Function DeleteBasicUDPBySName(sName As String) As Integer Implements IDBHandlerBasicUDP.DeleteBasicUDPBySName

    Public MustOverride Function LoadBasicUDP() As ObservableCollection(Of clsBasicUDP) Implements IDBHandlerBasicUDP.LoadBasicUDP

    ''' <summary>
    ''' Writes a single clsBasicUDP and returns an Integer.
    ''' </summary>
    Public MustOverride Function schreibeBasicUDP(Data As clsBasicUDP) As Integer Implements IDBHandlerBasicUDP.schreibeBasicUDP
#End Region 'basicUDP

#Region "Beckhoff"

    ''' <summary>
    ''' Beckhoff configuration has one read, one write and one delete, each working with
    ''' clsConfigBeckhoffNet.
    ''' </summary>
    Public MustOverride Function ReadConfigBeckhoffFromDB() As ObservableCollection(Of clsConfigBeckhoffNet) Implements IDBHandlerBeckhoff.ReadConfigBeckhoffFromDB

    Public MustOverride Function WriteConfigBeckhoffToDB(beckhoffInstance As clsConfigBeckhoffNet) As Integer Implements IDBHandlerBeckhoff.WriteConfigBeckhoffToDB

    Public MustOverride Function DeleteSingleConfigBeckhoffFromDB(beckhoffInstance As clsConfigBeckhoffNet) As Integer Implements IDBHandlerBeckhoff.DeleteSingleConfigBeckhoffFromDB

#End Region 'Beckhoff
    ''' <summary>
    ''' Writes a single clsBilder. Images are deleted by ID through DeleteBildByID.
    ''' </summary>
    Public MustOverride Function schreibeBild(Bild As clsBilder) As Integer Implements IDBHandlerBilder.schreibeBild

    Public MustOverride Function DeleteBildByID(ID As Long) As Integer Implements IDBHandlerBilder.DeleteBildByID

    ''' <summary>
    ''' Upload and withBinary both default to False. For a single image together with its binary,
    ''' LoadBildWithBinaryByID takes an _id.
    ''' </summary>
    Public MustOverride Function LoadBilder(Optional Upload As Boolean = False, Optional withBinary As Boolean = False) As ObservableCollection(Of clsBilder) Implements IDBHandlerBilder.LoadBilder

    Public MustOverride Function LoadBildWithBinaryByID(_id As Long) As clsBilder Implements IDBHandlerBilder.LoadBildWithBinaryByID

#Region "Files"

    ''' <summary>
    ''' CMI configuration: CGIDATA, CGINET and UDP read/write records each get their own write, read
    ''' and delete methods.
    ''' </summary>
    Public MustOverride Function schreibeConfigCMICGIDATA(Config As clsConfigCMICGIDATA) As Integer Implements IDBHandlerCMI.schreibeConfigCMICGIDATA

    Public MustOverride Function schreibeConfigCMICGINET(Config As clsConfigCMICGINET) As Integer Implements IDBHandlerCMI.schreibeConfigCMICGINET

    ''' <summary>
    ''' Takes a CMIReadWrite value to choose the target table, whereas schreibeUDPCMIWRITE and
    ''' schreibeUDPCMIREAD have no such argument.
    ''' </summary>
    Public MustOverride Function schreibeUDPCMI(UDPCMI As clsConfigUDPCMI, table As clsConfigUDPCMI.CMIReadWrite) As Integer Implements IDBHandlerCMI.schreibeUDPCMI

    Public MustOverride Function schreibeUDPCMIWRITE(UDPCMI As clsConfigUDPCMI) As Integer Implements IDBHandlerCMI.schreibeUDPCMIWRITE

    Public MustOverride Function schreibeUDPCMIREAD(UDPCMI As clsConfigUDPCMI) As Integer Implements IDBHandlerCMI.schreibeUDPCMIREAD

    Public MustOverride Function readConfigCMICGINETfromDB() As ObservableCollection(Of clsConfigCMICGINET) Implements IDBHandlerCMI.readConfigCMICGINETfromDB

    Public MustOverride Function readConfigUDPCMIWRITEfromDB() As ObservableCollection(Of clsConfigUDPCMI) Implements IDBHandlerCMI.readConfigUDPCMIWRITEfromDB

    Public MustOverride Function readConfigCMICGIDATAfromDB() As ObservableCollection(Of clsConfigCMICGIDATA) Implements IDBHandlerCMI.readConfigCMICGIDATAfromDB

    Public MustOverride Function readConfigUDPCMIREADfromDB() As ObservableCollection(Of clsConfigUDPCMI) Implements IDBHandlerCMI.readConfigUDPCMIREADfromDB

    ''' <summary>
    ''' The UDP CMI delete methods are split into read and write variants, matching the separate
    ''' read and write loaders.
    ''' </summary>
    Public MustOverride Function DeleteSingleConfigUDPCMIReadFromDB(udpcmi As clsConfigUDPCMI) As Integer Implements IDBHandlerCMI.DeleteSingleConfigUDPCMIReadFromDB

    Public MustOverride Function DeleteSingleConfigUDPCMIWriteFromDB(udpcmi As clsConfigUDPCMI) As Integer Implements IDBHandlerCMI.DeleteSingleConfigUDPCMIWriteFromDB

    Public MustOverride Function DeleteSingleConfigCMICGINETfromDB(cmicginet As clsConfigCMICGINET) As Integer Implements IDBHandlerCMI.DeleteSingleConfigCMICGINETfromDB

    Public MustOverride Function DeleteSingleConfigCMICGIDataFromDB(cmgcgidata As clsConfigCMICGIDATA) As Integer Implements IDBHandlerCMI.DeleteSingleConfigCMICGIDataFromDB

#End Region 'Files
    ''' <summary>
    ''' Takes the connection and a ByRef GenerateExOutput from the caller, like the DB-stack
    ''' methods, so it can run on a connection the caller already holds. The Blob variant has no
    ''' connection parameter.
    ''' </summary>
    Public MustOverride Function schreibeDataKonfigLastValueBySName(ByVal sName As String, ByVal wert As Object, ByVal datum As Date, ByVal conn As IDbConnection, ByRef GenerateExOutput As Boolean) As Integer Implements IDBHandlerDataKonfigs.schreibeDataKonfigLastValueBySName

    ''' <summary>
    ''' wert is a String here, while the non-Blob variant takes an Object.
    ''' </summary>
    Public MustOverride Function schreibeDataKonfigBlobLastValueBySName(ByVal sName As String, ByVal wert As String, ByVal datum As Date) As Integer Implements IDBHandlerDataKonfigs.schreibeDataKonfigBlobLastValueBySName

    ''' <summary>
    ''' Takes the cache dictionary ByRef and also returns a dictionary of the same type. The caller
    ''' therefore may see the result through either the argument or the return value.
    ''' </summary>
    Public MustOverride Function LoadBlobValues(ByRef CachedDKs As ConcurrentDictionary(Of String, clsDataKonfig)) As ConcurrentDictionary(Of String, clsDataKonfig) Implements IDBHandlerDataKonfigs.LoadBlobValues

    ''' <summary>
    ''' dkobj is ByRef, so the implementation can replace the caller's DataKonfig reference.
    ''' PushChange and RefreshWriteActions both default to True.
    ''' </summary>
    Public MustOverride Function DKChange(ByRef dkobj As clsDataKonfig, ChangeName As clsDataKonfig.enumDKProperties, ChangeValue As Object, Optional PushChange As Boolean = True, Optional RefreshWriteActions As Boolean = True) As Boolean Implements IDBHandlerDataKonfigs.DKChange

    ''' <summary>
    ''' Same role and parameters as ExecuteDBStackItem, but with DbConnection instead of
    ''' IDbConnection and exposed through IDBHandlerDataKonfigs.
    ''' </summary>
    Public MustOverride Function DbDkWrite(ByVal myItem As DbDkWriteArgs, ByVal connConfig As Data.Common.DbConnection, ByVal connHistory As Data.Common.DbConnection, ByRef GenerateExOutput As Boolean) As Integer Implements IDBHandlerDataKonfigs.DbDkWrite

    ''' <summary>
    ''' Protected hook that fills the command text in _sql_holder for a blob write of dk under the
    ''' given DBOperationsWriting.
    ''' </summary>
    Protected MustOverride Sub WriteDataKonfigs_BlobSetCommandText(ByVal dk As clsDataKonfig, ByVal DBOperation As DBOperationsWriting, ByVal _sql_holder As clsDBCommandHolder)
    ''' <summary>
    ''' Bundles connection, command and reader into a clsDBCommandHolder. The three release flags
    ''' default to True and connectionType defaults to Config, so a caller must pass values
    ''' explicitly to change either.
    ''' </summary>
    Protected MustOverride Function GenerateSQLHolder(ByVal sql_connection As Data.Common.DbConnection,
                                      ByVal sql_command As Data.Common.DbCommand,
                                      ByVal sql_reader As Data.Common.DbDataReader,
                                      Optional ByVal releaseconnection As Boolean = True,
                                      Optional ByVal releasecommand As Boolean = True,
                                      Optional ByVal releasereader As Boolean = True,
                                      Optional ByVal connectionType As DBConnectionType = DBConnectionType.Config) As clsDBCommandHolder

#Region "Export Interface"
    ''' <summary>
    ''' Export definitions and their DataKonfig assignments are written separately.
    ''' </summary>
    Public MustOverride Function schreibeExport(Export As clsExport) As Integer Implements IDBHandlerExport.schreibeExport

    Public MustOverride Function schreibeExportDataKonfig(Export As clsExportDataKonfigs) As Integer Implements IDBHandlerExport.schreibeExportDataKonfig

    ''' <summary>
    ''' Exports are deleted by sName. Their DataKonfig rows can be deleted by sName or by ID through
    ''' the two methods below.
    ''' </summary>
    Public MustOverride Function LoescheExport(sName As String) As Integer Implements IDBHandlerExport.LoescheExport

    Public MustOverride Function LoescheExportDataKonfigs(sName As String) As Integer Implements IDBHandlerExport.LoescheExportDataKonfigs

    Public MustOverride Function LoescheExportDataKonfigsByID(ID As Long) As Integer Implements IDBHandlerExport.LoescheExportDataKonfigsByID

    Public MustOverride Function LoadExports() As ObservableCollection(Of clsExport) Implements IDBHandlerExport.LoadExports

    ''' <summary>
    ''' Loads the DataKonfig entries of one export, selected by refExport.
    ''' </summary>
    Public MustOverride Function LoadExportDataKonfigs(refExport As String) As ObservableCollection(Of clsExportDataKonfigs) Implements IDBHandlerExport.LoadExportDataKonfigs

#End Region 'Export Interface

#Region "FilterIN"

    ''' <summary>
    ''' FilterIN entries are loaded as a whole, deleted by ID and written by ID.
    ''' </summary>
    Public MustOverride Function LoadFilterIN() As ObservableCollection(Of clsFilterIN) Implements IDBHandlerFilterIN.LoadFilterIN

    Public MustOverride Function LoescheFilterIN(ID As Long) As Integer Implements IDBHandlerFilterIN.LoescheFilterIN

    Public MustOverride Function schreibeFilterINByID(Filter As clsFilterIN) As Integer Implements IDBHandlerFilterIN.schreibeFilterINByID
#End Region 'FilterIN

#Region "Formel"

    ''' <summary>
    ''' Upload defaults to False.
    ''' </summary>
    Public MustOverride Function LoadFormeln(Optional Upload As Boolean = False) As ObservableCollection(Of clsFormel) Implements IDBHandlerFormel.LoadFormeln

    Public MustOverride Function LoescheFormel(sName As String) As Integer Implements IDBHandlerFormel.LoescheFormel

    ''' <summary>
    ''' Two write paths for formulas: this one keyed by sName, and schreibeFormel with its own key
    ''' handling in the subclass.
    ''' </summary>
    Public MustOverride Function schreibeFormelBySName(Formel As clsFormel) As Integer Implements IDBHandlerFormel.schreibeFormelBySName

    Public MustOverride Function schreibeFormel(Formel As clsFormel) As Integer Implements IDBHandlerFormel.schreibeFormel

#End Region

#Region "KNX"

    ''' <summary>
    ''' _onlyActive defaults to False. The read and write loaders below both return clsConfigKNXData
    ''' and differ only by which set they load.
    ''' </summary>
    Public MustOverride Function readConfigKNXNETfromDB(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsConfigKNXNet) Implements IDBHandlerKNX.readConfigKNXNETfromDB

    Public MustOverride Function readConfigKNXrfromDB() As ObservableCollection(Of clsConfigKNXData) Implements IDBHandlerKNX.readConfigKNXrfromDB

    Public MustOverride Function readConfigKNXwfromDB() As ObservableCollection(Of clsConfigKNXData) Implements IDBHandlerKNX.readConfigKNXwfromDB

    Public MustOverride Function writeConfigKNXNETtoDB(knxNet As clsConfigKNXNet) As Integer Implements IDBHandlerKNX.writeConfigKNXNETtoDB

    Public MustOverride Function writeConfigKNXReadtoDB(knxRead As clsConfigKNXData) As Integer Implements IDBHandlerKNX.writeConfigKNXReadtoDB

    Public MustOverride Function writeConfigKNXWritetoDB(knxWrite As clsConfigKNXData) As Integer Implements IDBHandlerKNX.writeConfigKNXWritetoDB

    Public MustOverride Function DeleteSingleConfigKNXNetFromDB(knxnet As clsConfigKNXNet) As Integer Implements IDBHandlerKNX.DeleteSingleConfigKNXNetFromDB

    Public MustOverride Function DeleteSingleConfigKNXReadFromDB(knxRead As clsConfigKNXData) As Integer Implements IDBHandlerKNX.DeleteSingleConfigKNXReadFromDB

    Public MustOverride Function DeleteSingleConfigKNXWriteFromDB(knxWrite As clsConfigKNXData) As Integer Implements IDBHandlerKNX.DeleteSingleConfigKNXWriteFromDB

#End Region 'KNX

#Region "Lastgang"

    ''' <summary>
    ''' Lastgang is ByRef, so the implementation can update the caller's object. The Long result
    ''' comes from the subclass.
    ''' </summary>
    Public MustOverride Function schreibeLastgang(ByRef Lastgang As clsLastgang) As Long Implements IDBHandlerLastgang.schreibeLastgang

    ''' <summary>
    ''' Returns a BlockingCollection, like LoadDataKonfigByDatum, so the result can be consumed from
    ''' several threads.
    ''' </summary>
    Public MustOverride Function LoadAllLastgaenge() As BlockingCollection(Of clsLastgang) Implements IDBHandlerLastgang.LoadAllLastgaenge

    Public MustOverride Function LoadSingleLastgang(sname As String) As clsLastgang Implements IDBHandlerLastgang.LoadSingleLastgang

#End Region 'Lastgang

#Region "Macro"

    Public MustOverride Function LoadMacroVorlagen() As ObservableCollection(Of clsMacroVorlage) Implements IDBHandlerMacro.LoadMacroVorlagen

    ''' <summary>
    ''' nurAktiv has no default, unlike the optional filters elsewhere, so every caller must state
    ''' whether it wants only active macros.
    ''' </summary>
    Public MustOverride Function LoadMacros(nurAktiv As Boolean) As ObservableCollection(Of clsMacro) Implements IDBHandlerMacro.LoadMacros

    Public MustOverride Function LoescheMacroVorlage(sName As String) As Integer Implements IDBHandlerMacro.LoescheMacroVorlage

    Public MustOverride Function LoescheMacro(sName As String) As Integer Implements IDBHandlerMacro.LoescheMacro

    ''' <summary>
    ''' The ForImport variants accept an optional DbConnection that defaults to Nothing, so an
    ''' import can run on a connection the caller provides.
    ''' </summary>
    Public MustOverride Function schreibeMacroVorlageForImport(MacroVorlage As clsMacroVorlage, Optional DBConn As Data.Common.DbConnection = Nothing) As Integer Implements IDBHandlerMacro.schreibeMacroVorlageForImport

    Public MustOverride Function schreibeMacroVorlage(MacroVorlage As clsMacroVorlage) As Integer Implements IDBHandlerMacro.schreibeMacroVorlage

    Public MustOverride Function schreibeMacro(Macro As clsMacro) As Integer Implements IDBHandlerMacro.schreibeMacro

    Public MustOverride Function schreibeMacroForImport(Macro As clsMacro, Optional DBConn As Data.Common.DbConnection = Nothing) As Integer Implements IDBHandlerMacro.schreibeMacroForImport

#End Region 'Macro

#Region "Extensions Under Construction"
    ''' <summary>
    ''' Mail entries are deleted by sName.
    ''' </summary>
    Public MustOverride Function LoescheMail(sName As String) As Integer Implements IDBHandlerMailing.LoescheMail

    Public MustOverride Function schreibeMail(Mail As clsMail) As Integer Implements IDBHandlerMailing.schreibeMail

    ''' <summary>
    ''' Unlike the macro and schema import writers, this import variant takes no connection
    ''' parameter.
    ''' </summary>
    Public MustOverride Function schreibeMailForImport(Mail As clsMail) As Integer Implements IDBHandlerMailing.schreibeMailForImport

    Public MustOverride Function LoadAllMailing() As ObservableCollection(Of clsMail) Implements IDBHandlerMailing.LoadAllMailing

#End Region 'Extensions Under Construction

#Region "meldungen"

    ''' <summary>
    ''' Meldung entries are written whole, loaded with Upload defaulting to False, and deleted by
    ''' sName.
    ''' </summary>
    Public MustOverride Function schreibeMeldung(Meldung As clsMeldung) As Integer Implements IDBHandlerMeldung.schreibeMeldung

    Public MustOverride Function LoadMeldungen(Optional Upload As Boolean = False) As ObservableCollection(Of clsMeldung) Implements IDBHandlerMeldung.LoadMeldungen

    Public MustOverride Function LoescheMeldung(sName As String) As Integer Implements IDBHandlerMeldung.LoescheMeldung

#End Region 'meldungen

#Region "ModBus"

    ''' <summary>
    ''' Modbus slave and master configurations are written by separate methods.
    ''' </summary>
    Public MustOverride Function schreibeConfigNModBusSlave(config As clsConfigNModbusSlave) As Integer Implements IDBHandlerModBus.schreibeConfigNModBusSlave

    Public MustOverride Function schreibeConfigNModBusMaster(Config As clsConfigNModBusMaster) As Integer Implements IDBHandlerModBus.schreibeConfigNModBusMaster

    Public MustOverride Function readConfigModBusMaster(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsConfigNModBusMaster) Implements IDBHandlerModBus.readConfigModBusMaster

    Public MustOverride Function readConfigModBusSlave() As ObservableCollection(Of clsConfigNModbusSlave) Implements IDBHandlerModBus.readConfigModBusSlave

    ''' <summary>
    ''' Loads the DataKonfig addresses of one slave, identified by passing the slave object itself.
    ''' </summary>
    Public MustOverride Function readConfigModBustSlaveDKAddr(refObj As clsConfigNModbusSlave) As ObservableCollection(Of clsConfigNModbusDKAddr) Implements IDBHandlerModBus.readConfigModBustSlaveDKAddr

    Public MustOverride Function DeleteSingleConfigModBusMasterFromDB(modbusMaster As clsConfigNModBusMaster) As Integer Implements IDBHandlerModBus.DeleteSingleConfigModBusMasterFromDB

    Public MustOverride Function DeleteSingleConfigModbusSlaveFromDB(modbusSlave As clsConfigNModbusSlave) As Integer Implements IDBHandlerModBus.DeleteSingleConfigModbusSlaveFromDB

#End Region 'ModBus

#Region "MQTT"

    ''' <summary>
    ''' MQTT broker configuration has only a write and a read here, with no delete method.
    ''' </summary>
    Public MustOverride Function writeConfigMQTTBroker(config As clsConfigMQTTBroker) As Integer Implements IDBHandlerMQTT.writeConfigMQTTBroker

    Public MustOverride Function readConfigMQTTBroker() As ObservableCollection(Of clsConfigMQTTBroker) Implements IDBHandlerMQTT.readConfigMQTTBroker

#End Region

#Region "NeuralNetwork"

    Public MustOverride Function LoadNeuralNetConfig() As ObservableCollection(Of clsConfigNeuralNet) Implements IDBHandlerNeuralNet.LoadNeuralNetConfig

    ''' <summary>
    ''' Three writers for a neural net: the full record, the training time alone, and the config
    ''' data alone. This allows one part to be updated without the others.
    ''' </summary>
    Public MustOverride Function schreibeNeuralNetwork(NeuralNet As clsConfigNeuralNet) As Integer Implements IDBHandlerNeuralNet.schreibeNeuralNetwork

    Public MustOverride Function schreibeNeuralNetworkTrainTime(NeuralNet As clsConfigNeuralNet) As Integer Implements IDBHandlerNeuralNet.schreibeNeuralNetworkTrainTime

    Public MustOverride Function schreibeNeuralNetworkConfigData(NeuralNet As clsConfigNeuralNet) As Integer Implements IDBHandlerNeuralNet.schreibeNeuralNetworkConfigData

#End Region 'NeuralNetwork

#Region "OPC"

    ''' <summary>
    ''' The OPC client read and write address lists below are loaded by the client's refsname.
    ''' </summary>
    Public MustOverride Function readConfigOPCClient() As ObservableCollection(Of clsConfigOPCClient) Implements IDBHandlerOPC.readConfigOPCClient

    Public MustOverride Function readConfigOPCClientReadAdd(refsname As String) As ObservableCollection(Of clsConfigOPCClientItem) Implements IDBHandlerOPC.readConfigOPCClientReadAdd

    Public MustOverride Function readConfigOPCClientWriteAdd(refsname As String) As ObservableCollection(Of clsConfigOPCClientItem) Implements IDBHandlerOPC.readConfigOPCClientWriteAdd

    Public MustOverride Function writeConfigOPCClient(opcClient As clsConfigOPCClient) As Integer Implements IDBHandlerOPC.writeConfigOPCClient

    Public MustOverride Function DeleteSingleConfigOPCCLient(opcClient As clsConfigOPCClient) As Integer Implements IDBHandlerOPC.DeleteSingleConfigOPCCLient

#End Region 'OPC

#Region "Regel"

    ''' <summary>
    ''' The Regel details and results are loaded for a refsName argument. LoadRegeln's WithDetail
    ''' defaults to True.
    ''' </summary>
    Public MustOverride Function LoadRegelnDetail(Optional refsName As String = "") As ObservableCollection(Of clsRegelDetail) Implements IDBHandlerRegel.LoadRegelnDetail

    Public MustOverride Function LoadRegelnErg(Optional refsName As String = "") As ObservableCollection(Of clsRegelErg) Implements IDBHandlerRegel.LoadRegelnErg

    Public MustOverride Function LoadRegeln(Optional WithDetail As Boolean = True) As ObservableCollection(Of clsRegel) Implements IDBHandlerRegel.LoadRegeln

    ''' <summary>
    ''' Overloads by Long ID and by String sName. An Integer argument selects the ID overload, since
    ''' Integer widens to Long.
    ''' </summary>
    Public MustOverride Function LoescheRegelDetail(ID As Long) As Integer Implements IDBHandlerRegel.LoescheRegelDetail

    Public MustOverride Function LoescheRegelDetail(sName As String) As Integer Implements IDBHandlerRegel.LoescheRegelDetail

    Public MustOverride Function LoescheRegelErg(ID As Long) As Integer Implements IDBHandlerRegel.LoescheRegelErg

    Public MustOverride Function LoescheRegelErg(sName As String) As Integer Implements IDBHandlerRegel.LoescheRegelErg

    ''' <summary>
    ''' The Regel detail and result writers return Long, while schreibeRegel and
    ''' schreibeRegelBySName return Integer.
    ''' </summary>
    Public MustOverride Function schreibeRegelDetail(Regel As clsRegelDetail) As Long Implements IDBHandlerRegel.schreibeRegelDetail

    Public MustOverride Function schreibeRegelErg(Regel As clsRegelErg) As Long Implements IDBHandlerRegel.schreibeRegelErg

    ''' <summary>
    ''' A separate Try variant of the result writer with the same parameter and Long result.
    ''' </summary>
    Public MustOverride Function schreibeRegelErgTry(Regel As clsRegelErg) As Long Implements IDBHandlerRegel.schreibeRegelErgTry

    Public MustOverride Function schreibeRegelDetailBySName(Regel As clsRegelDetail) As Long Implements IDBHandlerRegel.schreibeRegelDetailBySName

    Public MustOverride Function LoescheRegel(sName As String) As Integer Implements IDBHandlerRegel.LoescheRegel

    Public MustOverride Function schreibeRegelBySName(Regel As clsRegel) As Integer Implements IDBHandlerRegel.schreibeRegelBySName

    Public MustOverride Function schreibeRegel(Regel As clsRegel) As Integer Implements IDBHandlerRegel.schreibeRegel

#End Region 'Regel

#Region "S7"

    ''' <summary>
    ''' S7 configuration is loaded level by level. The base comes first, then write configs and read
    ''' bases by refsname, then read sub-configs by refsname plus refdbnumber. Each lower level
    ''' receives its Parent ByRef.
    ''' </summary>
    Public MustOverride Function LoadS7() As ObservableCollection(Of clsConfigS7Base) Implements IDBHandlerS7.LoadS7

    Public MustOverride Function LoadS7WriteConfig(refsname As String, ByRef Parent As clsConfigS7Base) As ObservableCollection(Of clsConfigS7WriteConfig) Implements IDBHandlerS7.LoadS7WriteConfig

    Public MustOverride Function LoadS7ReadBase(refsname As String, ByRef Parent As clsConfigS7Base) As ObservableCollection(Of clsConfigS7ReadMainConfig) Implements IDBHandlerS7.LoadS7ReadBase

    Public MustOverride Function LoadS7ReadConfig(refsname As String, refdbnumber As Integer, ByRef Parent As clsConfigS7ReadMainConfig) As ObservableCollection(Of clsConfigS7ReadSubConfig) Implements IDBHandlerS7.LoadS7ReadConfig

    ''' <summary>
    ''' Each S7 level has its own writer. The lower levels take whole ObservableCollections rather
    ''' than single items.
    ''' </summary>
    Public MustOverride Function schreibeS7BySName(S7Main As clsConfigS7Base) As Integer Implements IDBHandlerS7.schreibeS7BySName

    Public MustOverride Function schreibeS7WriteConfig(WriteConfigs As ObservableCollection(Of clsConfigS7WriteConfig)) As Integer Implements IDBHandlerS7.schreibeS7WriteConfig

    Public MustOverride Function schreibeS7ReadBase(ReadBase As ObservableCollection(Of clsConfigS7ReadMainConfig)) As Integer Implements IDBHandlerS7.schreibeS7ReadBase

    Public MustOverride Function schreibeS7ReadSub(ReadBase As ObservableCollection(Of clsConfigS7ReadSubConfig)) As Integer Implements IDBHandlerS7.schreibeS7ReadSub

    ''' <summary>
    ''' Belongs to IDBHandlerXAMLSchema and deletes a schema by sName. The schema loaders follow in
    ''' the next region.
    ''' </summary>
    Public MustOverride Function DeleteSchemaBySName(sName As String) As Integer Implements IDBHandlerXAMLSchema.DeleteSchemaBySName

#End Region 'S7

#Region "Schemaeditor"

    ''' <summary>
    ''' BackUP and isOnline both default to False.
    ''' </summary>
    Public MustOverride Function LoadSchemataXAML(Optional BackUP As Boolean = False, Optional isOnline As Boolean = False) As ObservableCollection(Of clsSchemaXAML) Implements IDBHandlerXAMLSchema.LoadSchemataXAML

    Public MustOverride Function schreibeSchemaXAML(SchemaXAML As clsSchemaXAML, Optional DBConn As Data.Common.DbConnection = Nothing) As Integer Implements IDBHandlerXAMLSchema.schreibeSchemaXAML

    ''' <summary>
    ''' Returns the XAML as a String and the title through ByRef _titel. The AsClass variant below
    ''' returns the whole clsSchemaXAML instead.
    ''' </summary>
    Public MustOverride Function LoadSchemaXAMLBySName(sName As String, ByRef _titel As String) As String Implements IDBHandlerXAMLSchema.LoadSchemaXAMLBySName

    Public MustOverride Function LoadSchemaXAMLBySNameAsClass(sName As String) As clsSchemaXAML Implements IDBHandlerXAMLSchema.LoadSchemaXAMLBySNameAsClass

    Public MustOverride Function LoadAllSchemaXAML() As ObservableCollection(Of clsSchemaXAML) Implements IDBHandlerXAMLSchema.LoadAllSchemaXAML

#End Region ' SCHEMA EDITOR

#Region "snmp"

    ''' <summary>
    ''' The SNMP methods follow the same shape as OPC: read and write item lists are loaded by the
    ''' manager's refsname.
    ''' </summary>
    Public MustOverride Function readConfigSNMP() As ObservableCollection(Of clsConfigSNMPManager) Implements IDBHandlerSNMP.readConfigSNMP

    Public MustOverride Function readConfigSNMPReadAdd(refsname As String) As ObservableCollection(Of clsConfigSNMPManagerItem) Implements IDBHandlerSNMP.readConfigSNMPReadAdd

    Public MustOverride Function readConfigSNMPWriteAdd(refsname As String) As ObservableCollection(Of clsConfigSNMPManagerItem) Implements IDBHandlerSNMP.readConfigSNMPWriteAdd

    Public MustOverride Function writeConfigSNMP(snmpManager As clsConfigSNMPManager) As Integer Implements IDBHandlerSNMP.writeConfigSNMP

    Public MustOverride Function DeleteSingleConfigSNMP(snmpManager As clsConfigSNMPManager) As Integer Implements IDBHandlerSNMP.DeleteSingleConfigSNMP

#End Region 'snmp

#Region "Benutzer"

    ''' <summary>
    ''' UserLogin returns a Long for a clsUser. The variant below takes name and password as plain
    ''' strings and returns a clsUser.
    ''' </summary>
    Public MustOverride Function UserLogin(USER As clsUser) As Long Implements IDBHandlerUser.UserLogin

    Public MustOverride Function UserLoginWithUserReturningWithDB(Benutzername As String, Passwort As String) As clsUser Implements IDBHandlerUser.UserLoginWithUserReturningWithDB

    Public MustOverride Function schreibeUser(User As clsUser) As Integer Implements IDBHandlerUser.schreibeUser

    Public MustOverride Function schreibeUserByUsername(User As clsUser) As Integer Implements IDBHandlerUser.schreibeUserByUsername

    Public MustOverride Function DeleteUserByID(ID As Long) As Integer Implements IDBHandlerUser.DeleteUserByID

    Public MustOverride Function LoadUser(Optional Upload As Boolean = False) As ObservableCollection(Of clsUser) Implements IDBHandlerUser.LoadUser

    ''' <summary>
    ''' Obsolete makes calls that bind to this member produce a compiler warning pointing to
    ''' schreibeUser. Overriding it in a subclass remains mandatory.
    ''' </summary>
    <Obsolete("Should not be used, user scheibeUser instead")>
    Public MustOverride Function schreibeUserIDRet(User As clsUser) As Long Implements IDBHandlerUser.schreibeUserIDRet

#End Region

#Region "Websocket Connector"

    ''' <summary>
    ''' A connector's read and write entries are stored separately, each loaded and deleted by
    ''' refsname.
    ''' </summary>
    Public MustOverride Function schreibeWebsocketConnector(WebsocketConnector As clsHostWebsocketConnector) As Integer Implements IDBHandlerWebsocketConnector.schreibeWebsocketConnector

    Public MustOverride Function LoadWebsocketConnector() As ObservableCollection(Of clsHostWebsocketConnector) Implements IDBHandlerWebsocketConnector.LoadWebsocketConnector

    Public MustOverride Function DeleteWebsocketConnector(WebsocketConnector As clsHostWebsocketConnector) As Integer Implements IDBHandlerWebsocketConnector.DeleteWebsocketConnector

    ''' <summary>
    ''' Writes a whole list of read entries for one refsname in a single call.
    ''' </summary>
    Public MustOverride Function schreibeWebsocketConnectorReads(inputReads As List(Of clsHostWebsocketRead), refsname As String) As Integer Implements IDBHandlerWebsocketConnector.schreibeWebsocketConnectorReads

    Public MustOverride Function LoadWebsocketConnectorReads(refsname As String) As List(Of clsHostWebsocketRead) Implements IDBHandlerWebsocketConnector.LoadWebsocketConnectorReads

    Public MustOverride Function DeleteWebsocketConnectorReads(refsname As String) As Integer Implements IDBHandlerWebsocketConnector.DeleteWebsocketConnectorReads

    Public MustOverride Function schreibeWebsocketConnectorWrites(inputWrites As List(Of clsHostWebsocketWrite), refsname As String) As Integer Implements IDBHandlerWebsocketConnector.schreibeWebsocketConnectorWrites

    Public MustOverride Function LoadWebsocketConnectorWrites(refsname As String) As List(Of clsHostWebsocketWrite) Implements IDBHandlerWebsocketConnector.LoadWebsocketConnectorWrites

    Public MustOverride Function DeleteWebsocketConnectorWrites(refsname As String) As Integer Implements IDBHandlerWebsocketConnector.DeleteWebsocketConnectorWrites

#End Region

#Region "WWW"

    Public MustOverride Function DeleteWWWSchemaBySName(sName As String) As Integer Implements IDBHandlerWWWSchema.DeleteWWWSchemaBySName

    Public MustOverride Function LoadWWWSchemataBySName(sName As String) As clsWWWSchema Implements IDBHandlerWWWSchema.LoadWWWSchemataBySName

    ''' <summary>
    ''' isOnline defaults to False.
    ''' </summary>
    Public MustOverride Function LoadWWWSchemata(Optional isOnline As Boolean = False) As ObservableCollection(Of clsWWWSchema) Implements IDBHandlerWWWSchema.LoadWWWSchemata

    Public MustOverride Function schreibeWWWSchema(Schema As clsWWWSchema) As Integer Implements IDBHandlerWWWSchema.schreibeWWWSchema

#End Region 'WWW

    ''' <summary>
    ''' The XNSystem methods default to Config, except the History variants, which default to
    ''' DBConnectionType.History.
    ''' </summary>
    Public MustOverride Function schreibeXNSystem(xnSys As clsXNSystem, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements IDBHandlerXNSystem.schreibeXNSystem

    Public MustOverride Function schreibeXNSystemHistory(xnSys As clsXNSystemHistory, Optional ConnType As DBConnectionType = DBConnectionType.History) As Integer Implements IDBHandlerXNSystem.schreibeXNSystemHistory

    Public MustOverride Function LoadXNSystem(Optional ConnType As DBConnectionType = DBConnectionType.Config) As ObservableCollection(Of clsXNSystem) Implements IDBHandlerXNSystem.LoadXNSystem

    Public MustOverride Function LoadXNSystemHistory(Optional ConnType As DBConnectionType = DBConnectionType.History) As ObservableCollection(Of clsXNSystemHistory) Implements IDBHandlerXNSystem.LoadXNSystemHistory

    ''' <summary>
    ''' This reader and ReadFromXNSystem have identical signatures. Both take an optional
    ''' _defaultValue and ConnType.
    ''' </summary>
    Public MustOverride Function ReadTableXNSystemVarTXT(_bez As String, Optional _defaultValue As String = "", Optional ConnType As DBConnectionType = DBConnectionType.Config) As String Implements IDBHandlerXNSystem.ReadTableXNSystemVarTXT

    Public MustOverride Function ReadFromXNSystem(_bez As String, Optional _defaultValue As String = "", Optional ConnType As DBConnectionType = DBConnectionType.Config) As String Implements IDBHandlerXNSystem.ReadFromXNSystem

    ''' <summary>
    ''' Updates a name/value pair on the chosen connection and returns an Integer.
    ''' </summary>
    Public MustOverride Function updatexnsystem(_name As String, _value As String, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements IDBHandlerXNSystem.updatexnsystem

    ''' <summary>
    ''' The version is set as a String but read back by getDBVersion as a clsXNSystem rather than a
    ''' plain value.
    ''' </summary>
    Public MustOverride Function setDBVersion(_newVersion As String, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements IDBHandlerXNSystem.setDBVersion

    Public MustOverride Function getDBVersion(Optional ConnType As DBConnectionType = DBConnectionType.Config) As clsXNSystem Implements IDBHandlerXNSystem.getDBVersion

End Class
