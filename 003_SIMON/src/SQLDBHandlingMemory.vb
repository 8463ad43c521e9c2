' Provides a database handler that keeps no storage: each override answers with a fixed value (0,
' 1, Nothing, False, an empty string or a new empty collection) and never reads or writes a
' database. The constructor forwards to the base class with the connection test turned off. Only
' two groups of members do more than return a constant. The four WriteDataKonfigs_Action_* methods
' append one zero result per data item to the result object they are given. WriteDataKonfigs_Blob
' hands its call to the base implementation. The class declares no fields, so it needs no order of
' calls, and nothing written through one member shows up in any later load.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports SiMon_Classes

''' <summary>
''' Declares no fields of its own, so any state an instance carries comes from the base constructor.
''' Every member below is an override, so each signature, including ByRef and Optional parameters
''' and their defaults, has to keep matching the base declaration.
''' </summary>
Public Class SQLDBHandlingMemory
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' CallBaseInit is passed on unchanged and SkipConnectionTest is always True, so the base class
    ''' never tests a connection for the memory variant.
    ''' </summary>
    Public Sub New(iniOutput As clsIniOutput, serviceManager As IDBHandlerServiceManager, Optional CallBaseInit As Boolean = True)
        MyBase.New(iniOutput, serviceManager, CallBaseInit:=CallBaseInit, SkipConnectionTest:=True)
    End Sub

#Region "Bilder"
    ''' <summary>
    ''' Each delete in this region ignores its name or ID and reports 0 without touching any store.
    ''' A caller that counts affected rows sees nothing removed, whether or not the item exists.
    ''' </summary>
    Public Overrides Function LoescheMail(sName As String) As Integer
        Return 0
    End Function

    Public Overrides Function LoescheMacroVorlage(sName As String) As Integer
        Return 0
    End Function
    Public Overrides Function LoescheMacro(sName As String) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' The Long and String overloads of the rule-detail and rule-result deletes both return 0.
    ''' Which overload binds depends only on the argument type, and the result is the same either
    ''' way.
    ''' </summary>
    Public Overrides Function LoescheRegelDetail(ID As Long) As Integer
        Return 0
    End Function
    Public Overrides Function LoescheRegelDetail(sName As String) As Integer
        Return 0
    End Function
    Public Overrides Function LoescheRegelErg(ID As Long) As Integer
        Return 0
    End Function
    Public Overrides Function LoescheRegelErg(sName As String) As Integer
        Return 0
    End Function

    Public Overrides Function LoescheRegel(sName As String) As Integer
        Return 0
    End Function
    Public Overrides Function LoescheMeldung(sName As String) As Integer
        Return 0
    End Function

    Public Overrides Function LoescheFilterIN(ID As Long) As Integer
        Return 0
    End Function

    Public Overrides Function LoescheExport(sName As String) As Integer
        Return 0
    End Function
    Public Overrides Function LoescheExportDataKonfigs(sName As String) As Integer
        Return 0
    End Function
    Public Overrides Function LoescheExportDataKonfigsByID(ID As Long) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' The connection type is never read, so Config and History give the same 0. No system entry
    ''' changes.
    ''' </summary>
    Public Overrides Function updatexnsystem(_name As String, _value As String, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' ByRef would let these subs reset the caller's variable, but they return at once. The
    ''' caller's connection, command or reader keeps its value, and nothing is closed or disposed
    ''' here.
    ''' </summary>
    Public Overrides Sub ReleaseDBObject(ByRef someConnection As IDbConnection)
        Return
    End Sub
    Public Overrides Sub ReleaseDBObject(ByRef someCommand As IDbCommand)
        Return
    End Sub
    Public Overrides Sub ReleaseDBObject(ByRef someReader As IDataReader)
        Return
    End Sub
    ''' <summary>
    ''' Returns 1, while most write members in this class return 0. The connection is not used, and
    ''' GenerateExOutput keeps the caller's value because nothing assigns it.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigLastValueBySName(sName As String, wert As Object, datum As Date, conn As IDbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Return 1
    End Function
    Public Overrides Function schreibeDataKonfigBlobLastValueBySName(sName As String, wert As String, datum As Date) As Integer
        Return 1
    End Function
    ''' <summary>
    ''' The table selector is ignored. The general, READ and WRITE variants below all return 1
    ''' without storing the object.
    ''' </summary>
    Public Overrides Function schreibeUDPCMI(UDPCMI As clsConfigUDPCMI, table As clsConfigUDPCMI.CMIReadWrite) As Integer
        Return 1
    End Function
    Public Overrides Function schreibeUDPCMIREAD(UDPCMI As clsConfigUDPCMI) As Integer
        Return 1
    End Function
    Public Overrides Function schreibeUDPCMIWRITE(UDPCMI As clsConfigUDPCMI) As Integer
        Return 1
    End Function
    ''' <summary>
    ''' Both the table delete and the create-table subs return at once. A later DoesTableExist call
    ''' still reports 0 for any table name.
    ''' </summary>
    Public Overrides Sub DeleteAllFromTable(tablename As String, Optional ConnType As DBConnectionType = DBConnectionType.Config)
        Return
    End Sub
    Public Overrides Sub CreateAllTablesInConfigDatabase()
        Return
    End Sub
    Public Overrides Sub CreateAllTablesInHistoryDatabase()
        Return
    End Sub
    Public Overrides Function LoescheFormel(sName As String) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Returns 1 and leaves both connections and GenerateExOutput as passed. ExecuteDBStackItem
    ''' further down takes matching write arguments but returns 0, so the two entry points report
    ''' different values for the same input.
    ''' </summary>
    Public Overrides Function DbDkWrite(myItem As DbDkWriteArgs, connConfig As Common.DbConnection, connHistory As Common.DbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Return 1
    End Function

    Public Overrides Function DeleteSchemaBySName(sName As String) As Integer
        Return 0
    End Function
    ''' <summary>
    ''' Returns a fresh empty collection whatever BackUP and isOnline are. LoadAllSchemaXAML below
    ''' returns Nothing instead, so a caller that iterates its result needs a null check.
    ''' </summary>
    Public Overrides Function LoadSchemataXAML(Optional BackUP As Boolean = False, Optional isOnline As Boolean = False) As ObservableCollection(Of clsSchemaXAML)
        Return New ObservableCollection(Of clsSchemaXAML)
    End Function
    Public Overrides Function schreibeSchemaXAML(SchemaXAML As clsSchemaXAML, Optional DBConn As Common.DbConnection = Nothing) As Integer
        Return 0
    End Function
    ''' <summary>
    ''' Returns Nothing, and the ByRef _titel argument keeps whatever value the caller passed in,
    ''' because it is never assigned.
    ''' </summary>
    Public Overrides Function LoadSchemaXAMLBySName(sName As String, ByRef _titel As String) As String
        Return Nothing
    End Function
    Public Overrides Function LoadSchemaXAMLBySNameAsClass(sName As String) As clsSchemaXAML
        Return Nothing
    End Function

    Public Overrides Function LoadAllSchemaXAML() As ObservableCollection(Of clsSchemaXAML)
        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' The ByRef Lastgang object is neither replaced nor changed, and the Long result is 0.
    ''' </summary>
    Public Overrides Function schreibeLastgang(ByRef Lastgang As clsLastgang) As Long
        Return 0
    End Function
    ''' <summary>
    ''' Both Lastgang loads return Nothing, not an empty BlockingCollection or an empty object.
    ''' Callers must check for Nothing before they enumerate or read properties.
    ''' </summary>
    Public Overrides Function LoadAllLastgaenge() As BlockingCollection(Of clsLastgang)
        Return Nothing
    End Function
    Public Overrides Function LoadSingleLastgang(sname As String) As clsLastgang
        Return Nothing
    End Function
    ''' <summary>
    ''' Each call builds a new empty collection, so items a caller adds to it are gone on the next
    ''' load. The three neural-network writes below return 0 without storing anything.
    ''' </summary>
    Public Overrides Function LoadNeuralNetConfig() As ObservableCollection(Of clsConfigNeuralNet)
        Return New ObservableCollection(Of clsConfigNeuralNet)
    End Function
    Public Overrides Function schreibeNeuralNetwork(NeuralNet As clsConfigNeuralNet) As Integer
        Return 0
    End Function
    Public Overrides Function schreibeNeuralNetworkTrainTime(NeuralNet As clsConfigNeuralNet) As Integer
        Return 0
    End Function
    Public Overrides Function schreibeNeuralNetworkConfigData(NeuralNet As clsConfigNeuralNet) As Integer
        Return 0
    End Function
    ''' <summary>
    ''' The mail writes, including the import variant, return 0. LoadAllMailing then still yields an
    ''' empty collection.
    ''' </summary>
    Public Overrides Function schreibeMail(Mail As clsMail) As Integer
        Return 0
    End Function
    Public Overrides Function schreibeMailForImport(Mail As clsMail) As Integer
        Return 0
    End Function
    Public Overrides Function LoadAllMailing() As ObservableCollection(Of clsMail)
        Return New ObservableCollection(Of clsMail)
    End Function
    ''' <summary>
    ''' Loads an empty filter list. The write by ID below returns 0, and the delete by ID in the
    ''' region above also returns 0.
    ''' </summary>
    Public Overrides Function LoadFilterIN() As ObservableCollection(Of clsFilterIN)
        Return New ObservableCollection(Of clsFilterIN)
    End Function
    Public Overrides Function schreibeFilterINByID(Filter As clsFilterIN) As Integer
        Return 0
    End Function
    Public Overrides Function LoadMacroVorlagen() As ObservableCollection(Of clsMacroVorlage)
        Return New ObservableCollection(Of clsMacroVorlage)
    End Function
    ''' <summary>
    ''' The nurAktiv filter is never read. Active-only and full requests both get a new empty
    ''' collection.
    ''' </summary>
    Public Overrides Function LoadMacros(nurAktiv As Boolean) As ObservableCollection(Of clsMacro)
        Return New ObservableCollection(Of clsMacro)
    End Function
    ''' <summary>
    ''' The optional DBConn is ignored, so passing an open connection for an import has no effect on
    ''' the 0 result.
    ''' </summary>
    Public Overrides Function schreibeMacroVorlageForImport(MacroVorlage As clsMacroVorlage, Optional DBConn As Common.DbConnection = Nothing) As Integer
        Return 0
    End Function
    Public Overrides Function schreibeMacroVorlage(MacroVorlage As clsMacroVorlage) As Integer
        Return 0
    End Function
    Public Overrides Function schreibeMacro(Macro As clsMacro) As Integer
        Return 0
    End Function
    Public Overrides Function schreibeMacroForImport(Macro As clsMacro, Optional DBConn As Common.DbConnection = Nothing) As Integer
        Return 0
    End Function
    ''' <summary>
    ''' Stores nothing and returns 0. DeleteBildByID likewise returns 0 for any ID.
    ''' </summary>
    Public Overrides Function schreibeBild(Bild As clsBilder) As Integer
        Return 0
    End Function
    Public Overrides Function DeleteBildByID(ID As Long) As Integer
        Return 0
    End Function
    ''' <summary>
    ''' Returns Nothing whatever Upload and withBinary are, unlike most other list loads here, which
    ''' return an empty collection.
    ''' </summary>
    Public Overrides Function LoadBilder(Optional Upload As Boolean = False, Optional withBinary As Boolean = False) As ObservableCollection(Of clsBilder)
        Return Nothing
    End Function

    Public Overrides Function LoadBildWithBinaryByID(_id As Long) As clsBilder
        Return Nothing
    End Function

    ''' <summary>
    ''' The OPC client loads, including the read and write item lists for any refsname, all return
    ''' Nothing.
    ''' </summary>
    Public Overrides Function readConfigOPCClient() As ObservableCollection(Of clsConfigOPCClient)
        Return Nothing
    End Function

    Public Overrides Function readConfigOPCClientReadAdd(refsname As String) As ObservableCollection(Of clsConfigOPCClientItem)
        Return Nothing
    End Function

    Public Overrides Function readConfigOPCClientWriteAdd(refsname As String) As ObservableCollection(Of clsConfigOPCClientItem)
        Return Nothing
    End Function

    ''' <summary>
    ''' The rule loads ignore their filter arguments, including refsName and WithDetail. Each
    ''' returns a new empty collection, so iterating the result is possible without a null check.
    ''' </summary>
    Public Overrides Function LoadRegelnDetail(Optional refsName As String = "") As System.Collections.ObjectModel.ObservableCollection(Of clsRegelDetail)
        Return New System.Collections.ObjectModel.ObservableCollection(Of clsRegelDetail)
    End Function
    Public Overrides Function LoadRegelnErg(Optional refsName As String = "") As System.Collections.ObjectModel.ObservableCollection(Of clsRegelErg)
        Return New System.Collections.ObjectModel.ObservableCollection(Of clsRegelErg)
    End Function
    Public Overrides Function LoadRegeln(Optional WithDetail As Boolean = True) As System.Collections.ObjectModel.ObservableCollection(Of clsRegel)
        Return New System.Collections.ObjectModel.ObservableCollection(Of clsRegel)
    End Function
    ''' <summary>
    ''' The rule-detail and rule-result writes return a Long 0, including the Try and BySName
    ''' variants. Code that treats the result as a new row ID gets 0.
    ''' </summary>
    Public Overrides Function schreibeRegelDetail(Regel As clsRegelDetail) As Long
        Return 0
    End Function
    Public Overrides Function schreibeRegelErg(Regel As clsRegelErg) As Long
        Return 0
    End Function
    Public Overrides Function schreibeRegelErgTry(Regel As clsRegelErg) As Long
        Return 0
    End Function
    Public Overrides Function schreibeRegelDetailBySName(Regel As clsRegelDetail) As Long
        Return 0
    End Function
    Public Overrides Function schreibeRegelBySName(Regel As clsRegel) As Integer
        Return 0
    End Function
    Public Overrides Function schreibeRegel(Regel As clsRegel) As Integer
        Return 0
    End Function
    Public Overrides Function schreibeMeldung(Meldung As clsMeldung) As Integer
        Return 0
    End Function
    ''' <summary>
    ''' Upload is ignored, and the result is a new empty message collection.
    ''' </summary>
    Public Overrides Function LoadMeldungen(Optional Upload As Boolean = False) As ObservableCollection(Of clsMeldung)
        Return New ObservableCollection(Of clsMeldung)
    End Function

    Public Overrides Function schreibeExport(Export As clsExport) As Integer
        Return 0
    End Function

    Public Overrides Function schreibeExportDataKonfig(Export As clsExportDataKonfigs) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' LoadExports returns an empty collection, while LoadExportDataKonfigs just below returns
    ''' Nothing for any refExport. Code that walks exports and then their data configurations must
    ''' handle both shapes.
    ''' </summary>
    Public Overrides Function LoadExports() As ObservableCollection(Of clsExport)
        Return New ObservableCollection(Of clsExport)
    End Function

    Public Overrides Function LoadExportDataKonfigs(refExport As String) As ObservableCollection(Of clsExportDataKonfigs)
        Return Nothing
    End Function

    Public Overrides Function schreibeXNSystem(xnSys As clsXNSystem, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' The connection type is ignored, and a new empty collection comes back for Config and History
    ''' alike.
    ''' </summary>
    Public Overrides Function LoadXNSystem(Optional ConnType As DBConnectionType = DBConnectionType.Config) As ObservableCollection(Of clsXNSystem)
        Return New ObservableCollection(Of clsXNSystem)
    End Function

    ''' <summary>
    ''' The _defaultValue argument is not returned. Both XNSystem text reads give Nothing even when
    ''' the caller supplies a default, so code that relies on getting the default back receives
    ''' Nothing.
    ''' </summary>
    Public Overrides Function ReadTableXNSystemVarTXT(_bez As String, Optional _defaultValue As String = "", Optional ConnType As DBConnectionType = DBConnectionType.Config) As String
        Return Nothing
    End Function


    Public Overrides Function ReadFromXNSystem(_bez As String, Optional _defaultValue As String = "", Optional ConnType As DBConnectionType = DBConnectionType.Config) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' The version write returns 0. getDBVersion below returns Nothing rather than an object with a
    ''' version, so a caller comparing versions must guard against Nothing.
    ''' </summary>
    Public Overrides Function setDBVersion(_newVersion As String, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Return 0
    End Function

    Public Overrides Function getDBVersion(Optional ConnType As DBConnectionType = DBConnectionType.Config) As clsXNSystem
        Return Nothing
    End Function

    ''' <summary>
    ''' The one-argument overload returns 0. A call that passes only dk binds here rather than to
    ''' the overload with optional dates, because VB prefers the candidate that needs no omitted
    ''' optional parameters.
    ''' </summary>
    Public Overrides Function GetHistoryValueCount(dk As clsDataKonfig) As Integer
        Return 0
    End Function
    ''' <summary>
    ''' The default #12:00:00 AM# for Von and Bis is midnight of 1 January in year 1, the same as
    ''' Date.MinValue. The count is 0 for any range.
    ''' </summary>
    Public Overrides Function GetHistoryValueCount(dk As clsDataKonfig, Optional Von As Date = #12:00:00 AM#, Optional Bis As Date = #12:00:00 AM#) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty string for any ID and date range.
    ''' </summary>
    Public Overrides Function GetHistoryValuesSingleString(ID As Long, Von As Date, Bis As Date) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing, ignores GenerateLogOnException and leaves the ByRef ExMessage as passed.
    ''' Code that opens or disposes the result without a null check throws a NullReferenceException.
    ''' </summary>
    Public Overrides Function GetNewConnection(ConnType As DBConnectionType, Optional GenerateLogOnException As Boolean = True, Optional ByRef ExMessage As String = "") As IDbConnection
        Return Nothing
    End Function

    ''' <summary>
    ''' The connection string is Nothing for every connection type.
    ''' </summary>
    Public Overrides Function GetNewConnectionString(ConnType As DBConnectionType) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' The value loads ignore Upload and TOP. Each returns Nothing, not an empty list.
    ''' </summary>
    Public Overrides Function LoadAllWerteByDataKonfig(ID As Long, Optional Upload As Boolean = False, Optional TOP As Long = 0) As ObservableCollection(Of clsValueDate)
        Return Nothing
    End Function

    Public Overrides Function LoadAllWerteByDataKonfigAndREALTime(ID As Long, Von As Date, Bis As Date) As Generic.List(Of clsValueDate)
        Return Nothing
    End Function

    Public Overrides Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(ID As Long, Von As Date, Bis As Date) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' The array overload behaves like the single-ID overload above: both return Nothing regardless
    ''' of how many IDs or what date range are given.
    ''' </summary>
    Public Overrides Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(IDs() As Long, Von As Date, Bis As Date) As String
        Return Nothing
    End Function

    Public Overrides Function LoadWerteByDataKonfigAndTop(ID As Long, Optional TOP As Long = 0) As ObservableCollection(Of clsWertMig)
        Return Nothing
    End Function

    ''' <summary>
    ''' Both formatted-history methods return Nothing. The query string and calculation mode passed
    ''' to HandleFormattedHistoryValueQuery are never read.
    ''' </summary>
    Public Overrides Function LoadFormattedHistoryByDKIDWithinTimeframe(ID As Long, Modus As clsLastgang.CalculationMode, Von As Date, Bis As Date) As List(Of LastgangHistoryValue)
        Return Nothing
    End Function

    ''' <summary>
    ''' Nothing is deleted for any valueTable or valuesToKeep, and the count is 0.
    ''' </summary>
    Public Overrides Function DeleteHistoryValuesForDBCleaner(ID As Long, valueTable As String, valuesToKeep As Long) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Returns Nothing for any date, not an empty BlockingCollection.
    ''' </summary>
    Public Overrides Function LoadDataKonfigByDatum(_datum As Date) As BlockingCollection(Of clsDataKonfig)
        Return Nothing
    End Function

    Public Overrides Function HandleFormattedHistoryValueQuery(ID As Long, query As String, mode As clsLastgang.CalculationMode) As List(Of LastgangHistoryValue)
        Return Nothing
    End Function

    ''' <summary>
    ''' The API class and method writes return 0, and the two reads below return Nothing, so saved
    ''' API settings never come back.
    ''' </summary>
    Public Overrides Function schreibeConfigApiClass(Config As clsConfigApiClass) As Integer
        Return 0
    End Function
    Public Overrides Function schreibeConfigApiMethod(Config As clsConfigApiMethod) As Integer
        Return 0
    End Function
    Public Overrides Function readConfigApiClassFromDB() As ObservableCollection(Of clsConfigApiClass)
        Return Nothing
    End Function

    Public Overrides Function readConfigApiMethodFromDB() As ObservableCollection(Of clsConfigApiMethod)
        Return Nothing
    End Function

    ''' <summary>
    ''' The BACnet reads return Nothing, including the server BBMD list. The _onlyActive flag is
    ''' ignored.
    ''' </summary>
    Public Overrides Function readConfigBACnetPropfromDB(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsBACnetProperty)
        Return Nothing
    End Function

    Public Overrides Function readConfigBACnetTransportfromDB() As ObservableCollection(Of clsBACnetTransport)
        Return Nothing
    End Function

    Public Overrides Function readConfigBACnetServerPropfromDB() As ObservableCollection(Of clsBACnetServerProperty)
        Return Nothing
    End Function

    Public Overrides Function readConfigBACnetServerBBMDfromDB() As List(Of String)
        Return Nothing
    End Function

    ''' <summary>
    ''' UserLogin returns a Long 0 for any user. The login-by-name variant below returns Nothing, so
    ''' no credentials ever resolve to a user object.
    ''' </summary>
    Public Overrides Function UserLogin(USER As clsUser) As Long
        Return 0
    End Function

    Public Overrides Function UserLoginWithUserReturningWithDB(Benutzername As String, Passwort As String) As clsUser
        Return Nothing
    End Function
    Public Overrides Function schreibeUser(User As clsUser) As Integer
        Return 0
    End Function
    Public Overrides Function schreibeUserByUsername(User As clsUser) As Integer
        Return 0
    End Function
    ''' <summary>
    ''' The user writes return 0, including the ID-returning variant, which gives a Long 0.
    ''' DeleteUserByID also returns 0.
    ''' </summary>
    Public Overrides Function schreibeUserIDRet(User As clsUser) As Long
        Return 0
    End Function
    Public Overrides Function DeleteUserByID(ID As Long) As Integer
        Return 0
    End Function
    ''' <summary>
    ''' Upload is ignored, and the user list is a new empty collection.
    ''' </summary>
    Public Overrides Function LoadUser(Optional Upload As Boolean = False) As ObservableCollection(Of clsUser)
        Return New ObservableCollection(Of clsUser)
    End Function
    ''' <summary>
    ''' Returns Nothing instead of the dictionary passed in. The ByRef CachedDKs keeps its reference
    ''' and contents, so a caller that assigns the result back loses its cache.
    ''' </summary>
    Public Overrides Function LoadBlobValues(ByRef CachedDKs As ConcurrentDictionary(Of String, clsDataKonfig)) As ConcurrentDictionary(Of String, clsDataKonfig)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns False. dkobj is neither replaced nor changed, and PushChange and RefreshWriteActions
    ''' have no effect.
    ''' </summary>
    Public Overrides Function DKChange(ByRef dkobj As clsDataKonfig, ChangeName As clsDataKonfig.enumDKProperties, ChangeValue As Object, Optional PushChange As Boolean = True, Optional RefreshWriteActions As Boolean = True) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns 0 and leaves the connections and GenerateExOutput untouched, in contrast to the 1
    ''' from DbDkWrite above.
    ''' </summary>
    Public Overrides Function ExecuteDBStackItem(myItem As DbDkWriteArgs, connConfig As IDbConnection, connHistory As IDbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' The SNMP manager reads and their read and write item lists return Nothing for any refsname.
    ''' </summary>
    Public Overrides Function readConfigSNMP() As ObservableCollection(Of clsConfigSNMPManager)
        Return Nothing
    End Function
    Public Overrides Function readConfigSNMPReadAdd(refsname As String) As ObservableCollection(Of clsConfigSNMPManagerItem)
        Return Nothing
    End Function

    Public Overrides Function readConfigSNMPWriteAdd(refsname As String) As ObservableCollection(Of clsConfigSNMPManagerItem)
        Return Nothing
    End Function

    ''' <summary>
    ''' The KNX reads return Nothing. The _onlyActive flag on the network read is ignored.
    ''' </summary>
    Public Overrides Function readConfigKNXNETfromDB(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsConfigKNXNet)
        Return Nothing
    End Function

    Public Overrides Function readConfigKNXrfromDB() As ObservableCollection(Of clsConfigKNXData)
        Return Nothing
    End Function

    Public Overrides Function readConfigKNXwfromDB() As ObservableCollection(Of clsConfigKNXData)
        Return Nothing
    End Function

    ''' <summary>
    ''' The web schema delete and write return 0. Both loads below return Nothing, by name and as a
    ''' list, whatever isOnline is.
    ''' </summary>
    Public Overrides Function DeleteWWWSchemaBySName(sName As String) As Integer
        Return 0
    End Function


    Public Overrides Function LoadWWWSchemataBySName(sName As String) As clsWWWSchema
        Return Nothing
    End Function

    Public Overrides Function LoadWWWSchemata(Optional isOnline As Boolean = False) As ObservableCollection(Of clsWWWSchema)
        Return Nothing
    End Function

    Public Overrides Function schreibeWWWSchema(Schema As clsWWWSchema) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' The CMI CGI writes return 0. All four CMI reads below, CGI and UDP alike, return Nothing.
    ''' </summary>
    Public Overrides Function schreibeConfigCMICGIDATA(Config As clsConfigCMICGIDATA) As Integer
        Return 0
    End Function

    Public Overrides Function schreibeConfigCMICGINET(Config As clsConfigCMICGINET) As Integer
        Return 0
    End Function

    Public Overrides Function readConfigCMICGINETfromDB() As ObservableCollection(Of clsConfigCMICGINET)
        Return Nothing
    End Function

    Public Overrides Function readConfigUDPCMIWRITEfromDB() As ObservableCollection(Of clsConfigUDPCMI)
        Return Nothing
    End Function

    Public Overrides Function readConfigCMICGIDATAfromDB() As ObservableCollection(Of clsConfigCMICGIDATA)
        Return Nothing
    End Function

    Public Overrides Function readConfigUDPCMIREADfromDB() As ObservableCollection(Of clsConfigUDPCMI)
        Return Nothing
    End Function

    ''' <summary>
    ''' GetDBCommand and GetDBParameter both return Nothing. A caller that builds a command from
    ''' them needs a null check before setting properties.
    ''' </summary>
    Public Overrides Function GetDBCommand() As Common.DbCommand
        Return Nothing
    End Function

    Public Overrides Function GetDBParameter(name As String, value As Object) As Common.DbParameter
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing as the reader. The ByRef commandobj is left as the caller passed it, and the
    ''' statement is never run.
    ''' </summary>
    Public Overrides Function DoExecuteReader(_statement As String, ByRef commandobj As Common.DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Common.DbDataReader
        Return Nothing
    End Function

    ''' <summary>
    ''' Both NonQuery overloads return 0 without running anything. SQLParameters is never read, so
    ''' passing Nothing or a list makes no difference.
    ''' </summary>
    Public Overrides Function DoExecuteNonQuery(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.Config, Optional SQLParameters As List(Of Common.DbParameter) = Nothing) As Integer
        Return 0
    End Function

    Public Overrides Function DoExecuteNonQuery(ByRef commandobj As Common.DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Both Scalar overloads return 0 as an Integer, however the statement or command would
    ''' evaluate.
    ''' </summary>
    Public Overrides Function DoExecuteScalar(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.Config, Optional SQLParameters As List(Of Common.DbParameter) = Nothing) As Integer
        Return 0
    End Function

    Public Overrides Function DoExecuteScalar(ByRef commandobj As Common.DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' The S7 loads return new empty collections. The ByRef Parent arguments are not changed, and
    ''' refsname and refdbnumber are ignored.
    ''' </summary>
    Public Overrides Function LoadS7() As ObservableCollection(Of clsConfigS7Base)
        Return New ObservableCollection(Of clsConfigS7Base)
    End Function

    Public Overrides Function LoadS7WriteConfig(refsname As String, ByRef Parent As clsConfigS7Base) As ObservableCollection(Of clsConfigS7WriteConfig)
        Return New ObservableCollection(Of clsConfigS7WriteConfig)
    End Function

    Public Overrides Function LoadS7ReadBase(refsname As String, ByRef Parent As clsConfigS7Base) As ObservableCollection(Of clsConfigS7ReadMainConfig)
        Return New ObservableCollection(Of clsConfigS7ReadMainConfig)
    End Function

    Public Overrides Function LoadS7ReadConfig(refsname As String, refdbnumber As Integer, ByRef Parent As clsConfigS7ReadMainConfig) As ObservableCollection(Of clsConfigS7ReadSubConfig)
        Return New ObservableCollection(Of clsConfigS7ReadSubConfig)
    End Function

    ''' <summary>
    ''' The S7 writes return 0 whether the passed collection is empty, full or Nothing, because the
    ''' argument is never touched.
    ''' </summary>
    Public Overrides Function schreibeS7BySName(S7Main As clsConfigS7Base) As Integer
        Return 0
    End Function

    Public Overrides Function schreibeS7WriteConfig(WriteConfigs As ObservableCollection(Of clsConfigS7WriteConfig)) As Integer
        Return 0
    End Function

    Public Overrides Function schreibeS7ReadBase(ReadBase As ObservableCollection(Of clsConfigS7ReadMainConfig)) As Integer
        Return 0
    End Function

    Public Overrides Function schreibeS7ReadSub(ReadBase As ObservableCollection(Of clsConfigS7ReadSubConfig)) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Returns 0 for any table name and connection type.
    ''' </summary>
    Public Overrides Function DoesTableExist(tabelle_name As String, conntype As DBConnectionType) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' The Beckhoff read returns Nothing, while LoadFormeln just below returns a new empty
    ''' collection whatever Upload is.
    ''' </summary>
    Public Overrides Function ReadConfigBeckhoffFromDB() As ObservableCollection(Of clsConfigBeckhoffNet)
        Return Nothing
    End Function
    Public Overrides Function LoadFormeln(Optional Upload As Boolean = False) As ObservableCollection(Of clsFormel)
        Return New ObservableCollection(Of clsFormel)
    End Function
    ''' <summary>
    ''' Both formula writes return 0, by name and by object.
    ''' </summary>
    Public Overrides Function schreibeFormelBySName(Formel As clsFormel) As Integer
        Return 0
    End Function
    Public Overrides Function schreibeFormel(Formel As clsFormel) As Integer
        Return 0
    End Function
    ''' <summary>
    ''' The Modbus slave and master writes return 0. The three Modbus reads below return Nothing,
    ''' including the slave address list for any refObj.
    ''' </summary>
    Public Overrides Function schreibeConfigNModBusSlave(config As clsConfigNModbusSlave) As Integer
        Return 0
    End Function
    Public Overrides Function schreibeConfigNModBusMaster(Config As clsConfigNModBusMaster) As Integer
        Return 0
    End Function

    Public Overrides Function readConfigModBusMaster(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsConfigNModBusMaster)
        Return Nothing
    End Function

    Public Overrides Function readConfigModBusSlave() As ObservableCollection(Of clsConfigNModbusSlave)
        Return Nothing
    End Function

    Public Overrides Function readConfigModBustSlaveDKAddr(refObj As clsConfigNModbusSlave) As ObservableCollection(Of clsConfigNModbusDKAddr)
        Return Nothing
    End Function

    ''' <summary>
    ''' The basic UDP delete and write return 0, and LoadBasicUDP returns a new empty collection.
    ''' </summary>
    Public Overrides Function DeleteBasicUDPBySName(sName As String) As Integer
        Return 0
    End Function

    Public Overrides Function LoadBasicUDP() As ObservableCollection(Of clsBasicUDP)
        Return New ObservableCollection(Of clsBasicUDP)
    End Function

    Public Overrides Function schreibeBasicUDP(Data As clsBasicUDP) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' No column is renamed for any table or connection type. The protected
    ''' RenameBilderBinaryColumn below returns 0 as well.
    ''' </summary>
    Public Overrides Function RenameColumn(tableName As String, oldColumnName As String, newColumnName As String, columnSettings As String, connectionType As DBConnectionType) As Integer
        Return 0
    End Function

    Protected Overrides Function RenameBilderBinaryColumn() As Integer
        Return 0
    End Function
    ''' <summary>
    ''' The websocket connector writes and deletes, including the reads and writes lists, all return
    ''' 1. Their loads return fresh empty collections, so a connector written here is never seen
    ''' again by a load.
    ''' </summary>
    Public Overrides Function schreibeWebsocketConnector(WebsocketConnector As clsHostWebsocketConnector) As Integer
        Return 1
    End Function

    Public Overrides Function LoadWebsocketConnector() As System.Collections.ObjectModel.ObservableCollection(Of clsHostWebsocketConnector)
        Return New Collections.ObjectModel.ObservableCollection(Of clsHostWebsocketConnector)
    End Function

    Public Overrides Function DeleteWebsocketConnector(WebsocketConnector As clsHostWebsocketConnector) As Integer
        Return 1
    End Function

    Public Overrides Function schreibeWebsocketConnectorReads(inputReads As Generic.List(Of clsHostWebsocketRead), refsname As String) As Integer
        Return 1
    End Function

    ''' <summary>
    ''' refsname is ignored, and each call returns a new empty List, so changes to it do not carry
    ''' over between calls.
    ''' </summary>
    Public Overrides Function LoadWebsocketConnectorReads(refsname As String) As Generic.List(Of clsHostWebsocketRead)
        Return New Generic.List(Of clsHostWebsocketRead)
    End Function

    Public Overrides Function DeleteWebsocketConnectorReads(refsname As String) As Integer
        Return 1
    End Function

    Public Overrides Function schreibeWebsocketConnectorWrites(inputWrites As Generic.List(Of clsHostWebsocketWrite), refsname As String) As Integer
        Return 1
    End Function

    Public Overrides Function LoadWebsocketConnectorWrites(refsname As String) As Generic.List(Of clsHostWebsocketWrite)
        Return New Generic.List(Of clsHostWebsocketWrite)
    End Function

    Public Overrides Function DeleteWebsocketConnectorWrites(refsname As String) As Integer
        Return 1
    End Function
    ''' <summary>
    ''' input may be Nothing, its default, and is never read. The result is a new empty
    ''' ConcurrentDictionary, so callers can enumerate or add to it directly.
    ''' </summary>
    Public Overrides Function LoadDataKonfig(Optional input As clsDKLoadInput = Nothing) As ConcurrentDictionary(Of String, clsDataKonfig)
        Return New ConcurrentDictionary(Of String, clsDataKonfig)
    End Function
    ''' <summary>
    ''' Ignores every argument, including the three release flags and the connection type. It
    ''' returns a new holder built with three Nothing values, so the caller's connection, command
    ''' and reader are not placed in it.
    ''' </summary>
    Protected Overrides Function GenerateSQLHolder(sql_connection As Common.DbConnection, sql_command As Common.DbCommand, sql_reader As Common.DbDataReader, Optional releaseconnection As Boolean = True, Optional releasecommand As Boolean = True, Optional releasereader As Boolean = True, Optional connectionType As DBConnectionType = DBConnectionType.Config) As clsDBCommandHolder
        Return New clsDBCommandHolder(Nothing, Nothing, Nothing)
    End Function
    ''' <summary>
    ''' Both stack block methods return 1 for any sequence of items, including an empty one. The
    ''' connection and GenerateExOutput are left as passed.
    ''' </summary>
    Public Overrides Function ExecuteDBStackConfigBlock(myItems As IEnumerable(Of DbDkWriteArgs), connConfig As IDbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Return 1
    End Function
    Public Overrides Function ExecuteDBStackHistoryBlock(myItems As IEnumerable(Of DbDkWriteArgs), connHistory As IDbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Return 1
    End Function
    ''' <summary>
    ''' Returns an empty string, not Nothing, for every DataKonfigTyp value, so string methods on
    ''' the result do not throw.
    ''' </summary>
    Public Overrides Function GetDKKonfigTableValueType(myType As clsDataKonfig.DataKonfigTyp) As String
        Return ""
    End Function
    ''' <summary>
    ''' The empty body leaves the holder's command untouched for any data item and operation.
    ''' </summary>
    Protected Overrides Sub WriteDataKonfigs_BlobSetCommandText(dk As clsDataKonfig, DBOperation As DBOperationsWriting, _sql_holder As clsDBCommandHolder)

    End Sub
    ''' <summary>
    ''' Appends one entry with ReturningValue 0 for each item in dks, in list order, and returns the
    ''' holder it received unchanged. For a list of three items, three entries are added after any
    ''' already in currentResult.ReturningValues, and an empty list adds none. dks, currentResult
    ''' and its ReturningValues must not be Nothing, or the loop or Add throws. input and
    ''' singleOperation are not read.
    ''' </summary>
    Protected Overrides Function WriteDataKonfigs_Action_Delete(input As clsDKWriteInput, dks As List(Of clsDataKonfig), _sql_holder As clsDBCommandHolder, singleOperation As DBOperationsWriting, currentResult As clsDKWriteOutput_SingleResult) As clsDBCommandHolder
        For Each itm In dks
            currentResult.ReturningValues.Add(New clsDKWriteOutput_SingleResult_ReturningValue With {.DK = itm, .ReturningValue = 0})
        Next
        Return _sql_holder
    End Function
    ''' <summary>
    ''' Insert follows the same pattern as Delete: one 0 entry per item, appended in order, and the
    ''' holder is returned as received.
    ''' </summary>
    Protected Overrides Function WriteDataKonfigs_Action_Insert(input As clsDKWriteInput, dks As List(Of clsDataKonfig), _sql_holder As clsDBCommandHolder, singleOperation As DBOperationsWriting, currentResult As clsDKWriteOutput_SingleResult) As clsDBCommandHolder
        For Each itm In dks
            currentResult.ReturningValues.Add(New clsDKWriteOutput_SingleResult_ReturningValue With {.DK = itm, .ReturningValue = 0})
        Next
        Return _sql_holder
    End Function
    ''' <summary>
    ''' Update follows the same pattern: the reported value is 0 for every item, whatever the item
    ''' holds.
    ''' </summary>
    Protected Overrides Function WriteDataKonfigs_Action_Update(input As clsDKWriteInput, dks As List(Of clsDataKonfig), _sql_holder As clsDBCommandHolder, singleOperation As DBOperationsWriting, currentResult As clsDKWriteOutput_SingleResult) As clsDBCommandHolder
        For Each itm In dks
            currentResult.ReturningValues.Add(New clsDKWriteOutput_SingleResult_ReturningValue With {.DK = itm, .ReturningValue = 0})
        Next
        Return _sql_holder
    End Function
    ''' <summary>
    ''' Upsert follows the same pattern as the other three actions. Since all four report 0 per
    ''' item, a caller cannot tell the operations apart by their results.
    ''' </summary>
    Protected Overrides Function WriteDataKonfigs_Action_Upsert(input As clsDKWriteInput, dks As List(Of clsDataKonfig), _sql_holder As clsDBCommandHolder, singleOperation As DBOperationsWriting, currentResult As clsDKWriteOutput_SingleResult) As clsDBCommandHolder
        For Each itm In dks
            currentResult.ReturningValues.Add(New clsDKWriteOutput_SingleResult_ReturningValue With {.DK = itm, .ReturningValue = 0})
        Next
        Return _sql_holder
    End Function
    ''' <summary>
    ''' Passes all three arguments unchanged to the base implementation and returns its result. Any
    ''' overridable member the base calls from there dispatches to the overrides in this class, so
    ''' those calls get the constants defined here.
    ''' </summary>
    Protected Overrides Function WriteDataKonfigs_Blob(dk As clsDataKonfig, DataInformation As DBDKWriteDataInformation, DBOperation As DBOperationsWriting) As Integer
        Return MyBase.WriteDataKonfigs_Blob(dk, DataInformation, DBOperation)
    End Function
#Region "Update Functions"
    ''' <summary>
    ''' Each schema update step in this region returns at once. output is never assigned, so the
    ''' caller's value passes through every step unchanged, and DBType is not read.
    ''' </summary>
    Protected Overrides Sub DBUpdate100_101(ByRef output As Integer, DBType As DBConnectionType)

        Return
    End Sub
    Protected Overrides Sub DBUpdate101_102(ByRef output As Integer, DBType As DBConnectionType)

        Return
    End Sub
    Protected Overrides Sub DBUpdate102_103(ByRef output As Integer, DBType As DBConnectionType)

        Return
    End Sub
    Protected Overrides Sub DBUpdate103_104(ByRef output As Integer, DBType As DBConnectionType)

        Return
    End Sub
    Protected Overrides Sub DBUpdate104_105(ByRef output As Integer, DBType As DBConnectionType)

        Return
    End Sub
    Protected Overrides Sub DBUpdate105_106(ByRef output As Integer, DBType As DBConnectionType)

        Return
    End Sub
    Protected Overrides Sub DBUpdate106_107(ByRef output As Integer, DBType As DBConnectionType)

        Return
    End Sub
    Protected Overrides Sub DBUpdate107_108(ByRef output As Integer, DBType As DBConnectionType)

        Return
    End Sub
    Protected Overrides Sub DBUpdate108_109(ByRef output As Integer, DBType As DBConnectionType)

        Return
    End Sub
    Protected Overrides Sub DBUpdate109_1010(ByRef output As Integer, DBType As DBConnectionType)

        Return
    End Sub
    Protected Overrides Sub DBUpdate1010_1011(ByRef output As Integer, DBType As DBConnectionType)

        Return
    End Sub
    Protected Overrides Sub DBUpdate1011_1012(ByRef output As Integer, DBType As DBConnectionType)

        Return
    End Sub
    ''' <summary>
    ''' The steps keep the same shape in the middle of the chain: no statements run, so running them
    ''' in any order leaves output and any store as they were.
    ''' </summary>
    Protected Overrides Sub DBUpdate1012_1013(ByRef output As Integer, DBType As DBConnectionType)

        Return
    End Sub
    Protected Overrides Sub DBUpdate1013_1014(ByRef output As Integer, DBType As DBConnectionType)

        Return
    End Sub
    Protected Overrides Sub DBUpdate1014_1015(ByRef output As Integer, DBType As DBConnectionType)

        Return
    End Sub
    Protected Overrides Sub DBUpdate1015_1016(ByRef output As Integer, DBType As DBConnectionType)

        Return
    End Sub
    Protected Overrides Sub DBUpdate1016_1017(ByRef output As Integer, DBType As DBConnectionType)

        Return
    End Sub
    Protected Overrides Sub DBUpdate1017_1018(ByRef output As Integer, DBType As DBConnectionType)

        Return
    End Sub
    Protected Overrides Sub DBUpdate1018_1019(ByRef output As Integer, DBType As DBConnectionType)
        Return
    End Sub
    Protected Overrides Sub DBUpdate1019_1020(ByRef output As Integer, DBType As DBConnectionType)
        Return
    End Sub
    Protected Overrides Sub DBUpdate1020_1021(ByRef output As Integer, DBType As DBConnectionType)
        Return
    End Sub
    Protected Overrides Sub DBUpdate1021_1022(ByRef output As Integer, DBType As DBConnectionType)
        Return
    End Sub
    Protected Overrides Sub DBUpdate1022_1023(ByRef output As Integer, DBType As DBConnectionType)
        Return
    End Sub
    Protected Overrides Sub DBUpdate1023_1024(ByRef output As Integer, DBType As DBConnectionType)
        Return
    End Sub
    Protected Overrides Sub DBUpdate1024_1025(ByRef output As Integer, DBType As DBConnectionType)
        Return
    End Sub
    Protected Overrides Sub DBUpdate1025_1026(ByRef output As Integer, DBType As DBConnectionType)
        Return
    End Sub
    ''' <summary>
    ''' The last step of the chain also returns without assigning output. Code that reads output
    ''' after the whole update sequence sees the value it started with.
    ''' </summary>
    Protected Overrides Sub DBUpdate1026_1027(ByRef output As Integer, DBType As DBConnectionType)
        Return
    End Sub
#End Region
    ''' <summary>
    ''' The BACnet, Beckhoff, KNX, OPC and SNMP configuration writes in this block all return 0, and
    ''' the reads above return Nothing, so a saved configuration cannot be read back.
    ''' </summary>
    Public Overrides Function writeConfigBACnetProptoDB(BACnetProperty As clsBACnetProperty) As Integer
        Return 0
    End Function
    Public Overrides Function writeConfigBACnetTransporttoDB(BACnetTransport As clsBACnetTransport) As Integer
        Return 0
    End Function
    Public Overrides Function writeConfigBACnetServerProptoDB(BACnetServerProperty As clsBACnetServerProperty) As Integer
        Return 0
    End Function
    Public Overrides Function WriteConfigBeckhoffToDB(beckhoffInstance As clsConfigBeckhoffNet) As Integer
        Return 0
    End Function
    Public Overrides Function writeConfigKNXNETtoDB(knxNet As clsConfigKNXNet) As Integer
        Return 0
    End Function
    Public Overrides Function writeConfigKNXReadtoDB(knxRead As clsConfigKNXData) As Integer
        Return 0
    End Function
    Public Overrides Function writeConfigKNXWritetoDB(knxWrite As clsConfigKNXData) As Integer
        Return 0
    End Function
    Public Overrides Function writeConfigOPCClient(opcClient As clsConfigOPCClient) As Integer
        Return 0
    End Function
    Public Overrides Function writeConfigSNMP(snmpManager As clsConfigSNMPManager) As Integer
        Return 0
    End Function
    ''' <summary>
    ''' The single-item configuration deletes that follow return 0 for any object, whether or not
    ''' the caller obtained it from a load.
    ''' </summary>
    Public Overrides Function DeleteSingleBACnetServerPropFromDB(serverProp As clsBACnetServerProperty) As Integer
        Return 0
    End Function
    Public Overrides Function DeleteSingleBACnetPropFromDB(prop As clsBACnetProperty) As Integer
        Return 0
    End Function
    Public Overrides Function DeleteSingleBACnetTransportFromDB(transport As clsBACnetTransport) As Integer
        Return 0
    End Function
    Public Overrides Function DeleteSingleConfigBeckhoffFromDB(beckhoffInstance As clsConfigBeckhoffNet) As Integer
        Return 0
    End Function
    Public Overrides Function DeleteSingleConfigOPCCLient(opcClient As clsConfigOPCClient) As Integer
        Return 0
    End Function
    Public Overrides Function DeleteSingleApiClassFromDB(ApiClass As clsConfigApiClass) As Integer
        Return 0
    End Function
    Public Overrides Function DeleteSingleApiMethodFromDB(ApiMethod As clsConfigApiMethod) As Integer
        Return 0
    End Function
    Public Overrides Function DeleteSingleConfigUDPCMIReadFromDB(udpcmi As clsConfigUDPCMI) As Integer
        Return 0
    End Function
    Public Overrides Function DeleteSingleConfigUDPCMIWriteFromDB(udpcmi As clsConfigUDPCMI) As Integer
        Return 0
    End Function
    Public Overrides Function DeleteSingleConfigCMICGINETfromDB(cmicginet As clsConfigCMICGINET) As Integer
        Return 0
    End Function
    Public Overrides Function DeleteSingleConfigCMICGIDataFromDB(cmgcgidata As clsConfigCMICGIDATA) As Integer
        Return 0
    End Function
    Public Overrides Function DeleteSingleConfigSNMP(snmpManager As clsConfigSNMPManager) As Integer
        Return 0
    End Function
    ''' <summary>
    ''' The Modbus and KNX single deletes return 0 as well. None of them reads the object passed in,
    ''' so Nothing is accepted without error.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigModBusMasterFromDB(modbusMaster As clsConfigNModBusMaster) As Integer
        Return 0
    End Function
    Public Overrides Function DeleteSingleConfigModbusSlaveFromDB(modbusSlave As clsConfigNModbusSlave) As Integer
        Return 0
    End Function
    Public Overrides Function DeleteSingleConfigKNXNetFromDB(knxnet As clsConfigKNXNet) As Integer
        Return 0
    End Function
    Public Overrides Function DeleteSingleConfigKNXReadFromDB(knxRead As clsConfigKNXData) As Integer
        Return 0
    End Function
    Public Overrides Function DeleteSingleConfigKNXWriteFromDB(knxWrite As clsConfigKNXData) As Integer
        Return 0
    End Function
    ''' <summary>
    ''' The connection type defaults to History here, not Config, but it is ignored. The write
    ''' returns 0 and the load below returns Nothing.
    ''' </summary>
    Public Overrides Function schreibeXNSystemHistory(xnSys As clsXNSystemHistory, Optional ConnType As DBConnectionType = DBConnectionType.History) As Integer
        Return 0
    End Function

    Public Overrides Function LoadXNSystemHistory(Optional ConnType As DBConnectionType = DBConnectionType.History) As ObservableCollection(Of clsXNSystemHistory)
        Return Nothing
    End Function

    ''' <summary>
    ''' The MQTT broker write returns 0, and the read below returns Nothing.
    ''' </summary>
    Public Overrides Function writeConfigMQTTBroker(config As clsConfigMQTTBroker) As Integer
        Return 0
    End Function

    Public Overrides Function readConfigMQTTBroker() As ObservableCollection(Of clsConfigMQTTBroker)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty collection of keys.
    ''' </summary>
    Public Overrides Function ReadApiKeys() As ObservableCollection(Of clsApiKey)
        Return Nothing
    End Function

    ''' <summary>
    ''' The Boolean result is Nothing, which VB converts to False, so every key value tests as
    ''' invalid. The ByRef key is not assigned and keeps whatever the caller passed.
    ''' </summary>
    Public Overrides Function CheckApiKeyValid(keyValue As Guid, ByRef key As clsApiKey) As Boolean
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns 0 as the key ID. The delete of a single key and of expired keys below also report 0
    ''' removed.
    ''' </summary>
    Public Overrides Function UpsertApiKeyReturningID(key As clsApiKey) As Integer
        Return 0
    End Function

    Public Overrides Function DeleteSingleApiKey(key As clsApiKey) As Integer
        Return 0
    End Function

    Public Overrides Function DeleteExpiredKeys() As Integer
        Return 0
    End Function
End Class
