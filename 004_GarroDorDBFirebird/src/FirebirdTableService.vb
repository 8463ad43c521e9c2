' Builds the Firebird schema for the config and history databases and provides table and column
' helpers over it. CreateAllTables runs the config side and then the history side. Each side
' recreates its tables over one shared command and connection, writes a version row into that
' database's XNSystem table, and then adds indices. The step results are summed so that a total of
' zero marks full success. Creating a table first drops any existing table of that name, so its
' data is lost. Tables created with an auto-increment column also get a generator and a
' before-insert trigger, and existence checks read the RDB$RELATIONS and RDB$RELATION_FIELDS
' system tables.
Imports System.Data.Common
Imports FirebirdSql.Data.FirebirdClient
Imports SiMon_Classes
Imports SIMON

''' <summary>
''' Status codes differ from member to member. The creation helpers return 1, 0 or -1,
''' DoesTableExist returns 0 or -1, DropTable returns 1 when the table is gone, and the column
''' helpers use -999 or -99 for exceptions. Callers must check each member's own convention.
''' </summary>
Public Class FirebirdTableService
    Implements IFirebirdTableService


    ''' <summary>
    ''' Opens a new Firebird connection for a given DBConnectionType and later releases connection,
    ''' command and reader together; the methods here call ReleaseDbObjects in their Finally blocks.
    ''' </summary>
    Private ReadOnly _ConnectionService As IFirebirdConnectionService
    ''' <summary>
    ''' Receives only a connection type or its own command, so the index, DROP and DELETE statements
    ''' sent through it do not run on the shared creation command.
    ''' </summary>
    Private ReadOnly _QueryService As IFirebirdQueryService
    ''' <summary>
    ''' Used only by the two version-initialising steps, which run after their XNSystem tables have
    ''' been recreated.
    ''' </summary>
    Private ReadOnly _XnsystemService As SIMON.IDBHandlerXNSystem

    ''' <summary>
    ''' Stores the three injected services. The class keeps no other instance state, so each call
    ''' works only through these services and its own arguments.
    ''' </summary>
    Public Sub New(connectionService As IFirebirdConnectionService, queryService As IFirebirdQueryService, xnsystemService As SIMON.IDBHandlerXNSystem)
        _ConnectionService = connectionService
        _QueryService = queryService
        _XnsystemService = xnsystemService
    End Sub

    ''' <summary>
    ''' Calling this wipes the data in every table it creates, because table creation drops existing
    ''' tables. The status codes of the two initialisers are not returned to the caller; failures
    ''' appear only in the log.
    ''' </summary>
    Public Sub CreateAllTables() Implements IFirebirdTableService.CreateAllTables
        CreateAllTablesInConfigDatabase()
        CreateAllTablesInHistoryDatabase()
    End Sub

    ''' <summary>
    ''' Runs the same three steps as the config half of CreateAllTables and discards the summed
    ''' status.
    ''' </summary>
    Public Sub CreateAllTablesInConfigDatabase() Implements IFirebirdTableService.CreateAllTablesInConfigDatabase
        InitialiseConfigDb()
    End Sub

    ''' <summary>
    ''' Runs the same three steps as the history half of CreateAllTables and discards the summed
    ''' status.
    ''' </summary>
    Public Sub CreateAllTablesInHistoryDatabase() Implements IFirebirdTableService.CreateAllTablesInHistoryDatabase
        InitialiseHistoryDb()
    End Sub

    ''' <summary>
    ''' Returns 0 only when all three steps report 1. erg starts at -3, and each step adds 1 on
    ''' success, -1 for a partial result or -99 for an exception. For example, tables 1, version 1
    ''' and indices -1 give -3 + 1 + 1 - 1 = -2.
    ''' </summary>
    Friend Function InitialiseConfigDb() As Integer
        Dim erg As Integer = -3
        Try
            ' Tables must exist before the version row is written into XNSystem and before indices
            ' are built on them, so this order cannot change.
            erg += CreateConfigDbTables()
            erg += InitialiseConfigXNSystem() 'version and db version
            ' Indices come last because the tables were just recreated. Dropping a table removes
            ' its indices with it, so a rerun does not collide with existing index names.
            erg += CreateConfigDbTableIndices()

        Catch ex As Exception
            ' Each step catches its own exceptions, so this handler sees only failures outside
            ' them; erg keeps whatever was summed up to that point.
            modLogWrapperDB.LogError(ex)
        End Try
        ' Reached on both paths, so after an outer exception the caller still gets the partial
        ' sum.
        Return erg
    End Function

    ''' <summary>
    ''' Uses the same scheme as InitialiseConfigDb against the history database: -3 plus three step
    ''' results, so 0 means every step returned 1.
    ''' </summary>
    Friend Function InitialiseHistoryDb() As Integer
        Dim erg As Integer = -3
        Try
            erg += CreateHistoryDbTables()
            ' Unlike the config side, no system variables are loaded after this write.
            erg += InitialiseHistoryXNSystem() 'version and db version
            erg += CreateHistoryDbTableIndices()
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Tables that are needed in the config db
    ''' </summary>
    Private Function CreateConfigDbTables() As Integer
        ' The command is created outside the Try so that the Finally block can release it even
        ' when opening the connection throws.
        Dim command As New FbCommand
        Try
            ' This single config connection serves every CREATE in CreateConfigTables.
            ' CreateTableWithAutoIncrement opens another only when the command has none, and
            ' CreateTable only when ConnectionIsUsable rejects the current one.
            command.Connection = _ConnectionService.GetNewFbConnection(DBConnectionType.config)

            ' Must equal the number of creation calls in CreateConfigTables, which is 50. Each
            ' call adds at most 1, so the sum reaches 50 only when every call returns 1. Adding or
            ' removing a table there means changing this constant.
            Const expectedTableCount As Integer = 50
            Dim addedTables As Integer = CreateConfigTables(command) 'create tables in config-database
            LogInfo($"{addedTables} config tables have been created")
            ' Any other total is logged as a warning and reported as -1 rather than thrown. For
            ' example, 49 results when one table was not found after creation.
            If addedTables <> expectedTableCount Then
                LogInfo($"[WARN] Not all expected config tables were created, expected tables: {expectedTableCount}")
                Return -1
            End If

            Return 1

        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            ' -99 marks an exception; InitialiseConfigDb adds it to its sum, which drives the
            ' overall result far below zero.
            Return -99
        Finally
            ' Releases the shared connection and the command once creation has finished, whether
            ' it succeeded or not.
            _ConnectionService.ReleaseDbObjects(command.Connection, command, Nothing)
        End Try

    End Function
    ''' <summary>
    ''' Writes a 'version' row with text '10.5' into the config XNSystem table, which
    ''' CreateConfigTables has just recreated empty. Returns 1, or -99 after logging an exception.
    ''' </summary>
    Private Function InitialiseConfigXNSystem() As Integer

        Try

            _XnsystemService.schreibeXNSystem(New clsXNSystem() With {.BEZ = "version", .WERTTEXT = "10.5"}, DBConnectionType.config)

            ' Runs after the write, so anything it reads from the XNSystem table already includes
            ' the version row.
            _XnsystemService.SetXNSystemVariables()

            Return 1

        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return -99
        End Try

    End Function

    ''' <summary>
    ''' Builds three indices on the config tables. erg starts at -3 and returns 1 only when the
    ''' three DoExecuteNonQuery results add up to 3, as when each returns 1.
    ''' </summary>
    Private Function CreateConfigDbTableIndices() As Integer
        Try
            Dim erg As Integer = -3
            ' Double-quoted identifiers are case-sensitive in Firebird. They are written in upper
            ' case to match the unquoted, and therefore upper-cased, names used in CREATE TABLE.
            erg += _QueryService.DoExecuteNonQuery("CREATE INDEX ""INDEXIDDATAKONFIG"" ON ""TDATAKONFIG"" (""ID"")", DBConnectionType.config)
            erg += _QueryService.DoExecuteNonQuery("CREATE INDEX ""INDEXSNAMEDATAKONFIG"" ON ""TDATAKONFIG"" (""SNAME"")", DBConnectionType.config)
            erg += _QueryService.DoExecuteNonQuery("CREATE INDEX ""INDEXIDLASTGANG"" ON ""TLASTGANG"" (""ID"")", DBConnectionType.config)


            ' Any other total is logged and reported as -1; for example, results 1, 1 and 0 give
            ' -3 + 2 = -1.
            If erg <> 0 Then
                LogInfo("[WARN] Not all config table indices have been created!")
                Return -1
            End If

            Return 1

        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return -99
        End Try
    End Function

    ''' <summary>
    ''' Mirrors CreateConfigDbTables for the history database. One connection is attached and shared
    ''' by all five creation calls, then released in Finally.
    ''' </summary>
    Private Function CreateHistoryDbTables() As Integer
        Dim command As New FbCommand
        Try
            command.Connection = _ConnectionService.GetNewFbConnection(DBConnectionType.history)

            ' Matches the five creation calls in CreateHistoryTables: four value tables plus the
            ' XNSystem table.
            Const expectedTableCount As Integer = 5
            Dim addedTables As Integer = CreateHistoryTables(command) 'create tables in history-database
            LogInfo($"{addedTables} history tables have been created")
            If addedTables <> expectedTableCount Then
                LogInfo($"[WARN] Not all expected history tables were created, expected tables: {expectedTableCount}")
                Return -1
            End If

            Return 1

        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return -99
        Finally
            ' Runs whatever the outcome, including after the -1 and -99 returns above.
            _ConnectionService.ReleaseDbObjects(command.Connection, command, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Writes the same 'version' row into the history database's XNSystem table. Returns 1, or -99
    ''' after logging an exception.
    ''' </summary>
    Private Function InitialiseHistoryXNSystem() As Integer

        Try

            _XnsystemService.schreibeXNSystem(New clsXNSystem() With {.BEZ = "version", .WERTTEXT = "10.5"}, DBConnectionType.history)

            Return 1

        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return -99
        End Try

    End Function
    ''' <summary>
    ''' Creates composite (REFID, DATUM) indices on the four value tables. erg starts at -4, so four
    ''' results that add up to 4 give 0 and a return of 1.
    ''' </summary>
    Private Function CreateHistoryDbTableIndices() As Integer
        Try
            Dim erg As Integer = -4
            ' REFID is the leading column and DATUM the second. Lookups filtered by REFID, or by
            ' REFID plus a DATUM range, can use the index, but a filter on DATUM alone cannot use
            ' its leading column.
            erg += _QueryService.DoExecuteNonQuery("CREATE INDEX ""INDEXIDDATUMBOOL"" ON ""TDATAWERTEBOOL"" (""REFID"", ""DATUM"")", DBConnectionType.history)
            erg += _QueryService.DoExecuteNonQuery("CREATE INDEX ""INDEXIDDATUMINT"" ON ""TDATAWERTEINT"" (""REFID"", ""DATUM"")", DBConnectionType.history)
            erg += _QueryService.DoExecuteNonQuery("CREATE INDEX ""INDEXIDDATUMNUMERIC"" ON ""TDATAWERTENUMERIC"" (""REFID"", ""DATUM"")", DBConnectionType.history)
            erg += _QueryService.DoExecuteNonQuery("CREATE INDEX ""INDEXIDDATUMTEXT"" ON ""TDATAWERTETEXT"" (""REFID"", ""DATUM"")", DBConnectionType.history)

            If erg <> 0 Then
                LogInfo("[WARN] Not all history table indices have been created!", True, False)
                Return -1
            End If

            Return 1

        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return -99
        End Try
    End Function

    ''' <summary>
    ''' table creation function for configdb
    ''' if a table already exists, it will be dropped (all data lost!) and then will be created
    ''' </summary>
    Private Function CreateConfigTables(cmd As FbCommand) As Integer
        ' Recreates the config schema in a fixed order on the caller's command. Each helper
        ' returns 1 when the table exists afterwards, 0 when it does not and -1 on an exception,
        ' so the total is 50 only if all 50 calls succeed. A helper's exception is logged inside
        ' it and the sequence moves on to the next table.
        Dim erg As Integer = 0

        'config
        erg += CreateTableWithAutoIncrement(cmd, "TCONFIGAPICLASS",
                                             $"ID {IDColumn}, SNAME {Varchar255} not null, CLASS_BODY {TextBlobDatatype}", "id", DBConnectionType.config)

        ' Passing 'id' as the auto-increment column makes CreateAutoIncrement add a generator and
        ' a trigger that fill ID on insert.
        erg += CreateTableWithAutoIncrement(cmd, "TCONFIGAPIMETHOD",
                                             $"ID {IDColumn}, SNAME {Varchar255} not null, RETURNVALUETYPE {Varchar255} default 'object' not null, METHOD_BODY {TextBlobDatatype}, IS_ACTIVE {IntegerDatatype} {IntegerDefault}, minversion {IntegerDatatype} , maxversion {IntegerDatatype} ", "id", DBConnectionType.config)

        ' Tables built with CreateTable have no ID column, so no generator or trigger is made for
        ' them.
        erg += CreateTable(cmd, "TCONFIGBACNETPROP",
                                             $"DEVICE {Varchar255} {EmptyDefault}, INSTANCE {Varchar255} {EmptyDefault}, REFDK {Varchar255} {EmptyDefault}, IP {Varchar255} {EmptyDefault}, INTERVAL {IntegerDatatype} {IntegerDefault}", DBConnectionType.config)
        erg += CreateTable(cmd, "TCONFIGBACNETSERVERPROP",
                                             $"REFDK {Varchar255}, BACnetKey {Varchar255}, BACnetType {IntegerDatatype} default 0", DBConnectionType.config)
        erg += CreateTable(cmd, "TCONFIGBACNETTRANSPORT",
                                             $"SNAME {Varchar255} {EmptyDefault}, PORT {IntegerDatatype} default 47808, TRANSPORTTYP {IntegerDatatype} {IntegerDefault}", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TCONFIGBECKHOFFR",
                                             $"ID {IDColumn}, PORT {IntegerDatatype} {IntegerDefault}, IGRP {Varchar255} {EmptyDefault}, IOFFS {Varchar255} {EmptyDefault}, BTYPE {Varchar255}, DEZIMALEN {IntegerDatatype} {IntegerDefault}, INTERVAL {IntegerDatatype} default 1000, REFSNAME {Varchar255} {EmptyDefault}, AKTIV {IntegerDatatype} {IntegerDefault}", "id", DBConnectionType.config)
        erg += CreateTableWithAutoIncrement(cmd, "TCONFIGBECKHOFFW",
                                             $"ID {IDColumn}, PORT {IntegerDatatype} {IntegerDefault}, IGRP {Varchar255} {EmptyDefault}, IOFFS {Varchar255} {EmptyDefault}, BTYPE {Varchar255}, DEZIMALEN {IntegerDatatype} {IntegerDefault}, REFSNAME {Varchar255} {EmptyDefault}, AKTIV {IntegerDatatype} {IntegerDefault}", "id", DBConnectionType.config)
        erg += CreateTableWithAutoIncrement(cmd, "TCONFIGCMICGIDATA",
                                             $"ID {IDColumn}, DIVTAG {Varchar255}, REFSNAME {Varchar255} {EmptyDefault}", "id", DBConnectionType.config)
        erg += CreateTableWithAutoIncrement(cmd, "TCONFIGCMICGINET",
                                             $"ID {IDColumn}, BEZ {Varchar255}, IP varchar(15), CGI {Varchar255}, USERNAME {Varchar255}, PASS {Varchar255}, INTERVAL int", "id", DBConnectionType.config)
        erg += CreateTableWithAutoIncrement(cmd, "TCONFIGUDPCMIREAD",
                                             $"ID {IDColumn}, IP varchar(15), KNOTEN {IntegerDatatype} , PDO {IntegerDatatype} , ANALOG_DIGITAL {Char1}, REFSNAME {Varchar255} {EmptyDefault}", "id", DBConnectionType.config)
        erg += CreateTableWithAutoIncrement(cmd, "TCONFIGUDPCMIWRITE",
                                             $"ID {IDColumn}, IP varchar(15), KNOTEN {IntegerDatatype} , PDO {IntegerDatatype} , ANALOG_DIGITAL {Char1}, RAW {IntegerDatatype} {IntegerDefault}, RAW_VALUE {Numeric18_6}, AKTIV {IntegerDatatype} {IntegerDefault}, REFSNAME {Varchar255} {EmptyDefault}", "id", DBConnectionType.config)

        ' This table carries one LASTVALUE column per value type (NUMERIC, BOOL, INT, TEXT)
        ' alongside its settings. CreateConfigDbTableIndices later indexes its ID and SNAME
        ' columns.
        erg += CreateTableWithAutoIncrement(cmd, "TDATAKONFIG",
                                             $"ID {IDColumn}, BEZ {Varchar255}, DEZIMALEN {IntegerDatatype} , EINHEIT {Varchar10}, VALUETYP {IntegerDatatype} , LASTVALUENUMERIC {Numeric18_6}, LASTVALUEBOOL smallint, LASTVALUEINT {IntegerDatatype} , LASTVALUETEXT {VarcharMax}, LASTVALUEUPDATE timestamp, TIMEPERIOD {IntegerDatatype} {IntegerDefault}, SNAME {Varchar255} {EmptyDefault}, HISTORY {IntegerDatatype} {IntegerDefault}, FILTEROUT {IntegerDatatype} {IntegerDefault}, ONLYONCHANGE {IntegerDatatype} , TIME2CHANGE {IntegerDatatype} , ONLYONCHANGELEVEL {Numeric18_6}, MINVALUE {Numeric18_6} default 0, MAXVALUE {Numeric18_6} default 0, VALUECHANGERANGE {Numeric18_6} default 0, VALUECHANGETIMERANGE {IntegerDatatype} {IntegerDefault}, IGNOREVALUES {Varchar255}, ROUTERTARGETNETWORK {Varchar255}, MAXHISTORYCOUNT {IntegerDatatype} {IntegerDefault}, REVISIONSSICHER {IntegerDatatype} {IntegerDefault}, TIMEPERIODHISTORY {IntegerDatatype} {IntegerDefault}, FALLBACKWERT {Numeric18_6} default 0, FALLBACKZEIT {BigIntegerDatatype} {IntegerDefault}, INITWERTVERWENDEN {IntegerDatatype} {IntegerDefault}, INITWERT {Numeric18_6} default 0", "id", DBConnectionType.config)
        ' Holds only SNAME and a text blob, with no ID, which is why it goes through CreateTable.
        erg += CreateTable(cmd, "TDATAKONFIGBLOB",
                                             $"SNAME {Varchar255} {EmptyDefault}, LASTVALUE {TextBlobDatatype}", DBConnectionType.config)
        erg += CreateTableWithAutoIncrement(cmd, "TBILDER",
                                             $"ID {IDColumn}, pfad {VarcharMax}, orgname {Varchar255} {NullDefault}, binarydata BLOB {NullDefault}", "id", DBConnectionType.config)

        erg += CreateTable(cmd, "TCONFIGKNXNET",
                                             $"SNAME {Varchar255} {EmptyDefault}, IP {Varchar255} {EmptyDefault}, PORT {IntegerDatatype} default 3671, IPTYP {IntegerDatatype} {IntegerDefault}, INTERVAL {IntegerDatatype} {IntegerDefault}", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TCONFIGKNXR",
                                             $"ID {IDColumn}, REFNET {Varchar255} {EmptyDefault}, ADDRESS {Varchar255} {EmptyDefault}, KNXTYP {Varchar255} {EmptyDefault}, REFDK {Varchar255} {EmptyDefault}, DOREQUEST {IntegerDatatype} {IntegerDefault}", "id", DBConnectionType.config)
        erg += CreateTableWithAutoIncrement(cmd, "TCONFIGKNXW",
                                             $"ID {IDColumn}, REFNET {Varchar255} {EmptyDefault}, ADDRESS {Varchar255} {EmptyDefault}, KNXTYP {Varchar255} {EmptyDefault}, REFDK {Varchar255} {EmptyDefault}", "id", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TCONFIGNMODBUSMASTER",
                                             $"ID {IDColumn}, SNAME {Varchar255} {EmptyDefault}, BEZ {Varchar255} {EmptyDefault}, IP {Varchar255} {EmptyDefault}, PORT {IntegerDatatype} {IntegerDefault}, ACTIVE {IntegerDatatype} {IntegerDefault}, DEFREGDATAFORMAT {IntegerDatatype} default 1, DEFCROSSREGDATAFORMAT {IntegerDatatype} default 1, DEFSLAVEID {IntegerDatatype} default 1, INTERVAL {IntegerDatatype} default 1000", "id", DBConnectionType.config)
        erg += CreateTable(cmd, "TCONFIGNMODBUSMASTERREADADDR",
                                             $"REFSNAME {Varchar255} {EmptyDefault}, DK {Varchar255} {EmptyDefault}, FUNCTYPE {IntegerDatatype} {IntegerDefault}, REGDATAFORMAT {IntegerDatatype} {IntegerDefault}, CROSSREGDATAFORMAT {IntegerDatatype} {IntegerDefault}, SLAVEID {IntegerDatatype} {IntegerDefault}, DATATYPE {IntegerDatatype} {IntegerDefault}, STARTADDR {IntegerDatatype} {IntegerDefault}, POINTS {IntegerDatatype} {IntegerDefault}, TEILER {IntegerDatatype} default 1, CYCLESINTERVAL {IntegerDatatype} default 1", DBConnectionType.config)
        erg += CreateTable(cmd, "TCONFIGNMODBUSMASTERWRITEADDR",
                                             $"REFSNAME {Varchar255} {EmptyDefault}, DK {Varchar255} {EmptyDefault}, FUNCTYPE {IntegerDatatype} {IntegerDefault}, REGDATAFORMAT {IntegerDatatype} {IntegerDefault}, CROSSREGDATAFORMAT {IntegerDatatype} {IntegerDefault}, SLAVEID {IntegerDatatype} {IntegerDefault}, DATATYPE {IntegerDatatype} {IntegerDefault}, STARTADDR {IntegerDatatype} {IntegerDefault}, POINTS {IntegerDatatype} {IntegerDefault}, TEILER {IntegerDatatype} default 1", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TCONFIGNMODBUSSLAVE",
                                             $"ID {IDColumn}, SNAME {Varchar255} {EmptyDefault}, BEZ {Varchar255} {EmptyDefault}, PORT {IntegerDatatype} default 502, ACTIVE {IntegerDatatype} {IntegerDefault}, DEFREGDATAFORMAT {IntegerDatatype} default 1, DEFCROSSREGDATAFORMAT {IntegerDatatype} default 1, UNITIDS {Varchar255} {EmptyDefault}", "id", DBConnectionType.config)
        erg += CreateTable(cmd, "TCONFIGNMODBUSSLAVEDKADDR",
                                             $"REFSNAME {Varchar255} {EmptyDefault}, DK {Varchar255} {EmptyDefault}, FUNCTYPE {IntegerDatatype} {IntegerDefault}, REGDATAFORMAT {IntegerDatatype} {IntegerDefault}, CROSSREGDATAFORMAT {IntegerDatatype} {IntegerDefault}, UNITID {IntegerDatatype} {IntegerDefault}, DATATYPE {IntegerDatatype} {IntegerDefault}, STARTADDR {IntegerDatatype} {IntegerDefault}, POINTS {IntegerDatatype} {IntegerDefault}, TEILER {IntegerDatatype} default 1", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TCONFIGOPCCLIENT",
                                             $"ID {IDColumn}, SNAME {Varchar255} {EmptyDefault}, BEZ {Varchar255} {EmptyDefault}, ENDPOINT {Varchar255} {EmptyDefault}, ACTIVE {IntegerDatatype} {IntegerDefault}, INTERVAL {IntegerDatatype} default 1000", "id", DBConnectionType.config)
        erg += CreateTableWithAutoIncrement(cmd, "TCONFIGOPCCLIENTREADADD",
                                             $"ID {IDColumn}, REFSNAME {Varchar255} {EmptyDefault}, DK {Varchar255} {EmptyDefault}, NODEID {Varchar255} {EmptyDefault}, TEILER {IntegerDatatype} default 1", "id", DBConnectionType.config)
        erg += CreateTableWithAutoIncrement(cmd, "TCONFIGOPCCLIENTWRITEADD",
                                             $"ID {IDColumn}, REFSNAME {Varchar255} {EmptyDefault}, DK {Varchar255} {EmptyDefault}, NODEID {Varchar255} {EmptyDefault}, TEILER {IntegerDatatype} default 1", "id", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TCONFIGSNMP",
                                             $"ID {IDColumn}, SNAME {Varchar255} {EmptyDefault}, BEZ {Varchar255} {EmptyDefault}, IP {Varchar255} {EmptyDefault}, PORT {IntegerDatatype} default 161, COMMUNITY {Varchar255} {EmptyDefault}, VERSION {Varchar255} default 'V1', ACTIVE {IntegerDatatype} {IntegerDefault}, INTERVAL {IntegerDatatype} default 1000, TIMEOUT {IntegerDatatype} default 5000", "id", DBConnectionType.config)
        erg += CreateTableWithAutoIncrement(cmd, "TCONFIGSNMPREADADDR",
                                             $"ID {IDColumn}, REFSNAME {Varchar255} {EmptyDefault}, DK {Varchar255} {EmptyDefault}, OID {Varchar255} {EmptyDefault}, CYCLESINTERVAL {IntegerDatatype} default 1, TEILER {IntegerDatatype} default 1, TIMEOUT {IntegerDatatype} {IntegerDefault}", "id", DBConnectionType.config)
        erg += CreateTableWithAutoIncrement(cmd, "TCONFIGSNMPWRITEADDR",
                                             $"ID {IDColumn}, REFSNAME {Varchar255} {EmptyDefault}, DK {Varchar255} {EmptyDefault}, OID {Varchar255} {EmptyDefault}, TEILER {IntegerDatatype} default 1", "id", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TEXPORT",
                                             $"ID {IDColumn}, SNAME {Varchar255}, VON {Varchar255}, BIS {Varchar255}, PFAD {Varchar255}, FILENAME {Varchar255}, SINGLEFILE {IntegerDatatype} , VORLAGE {TextBlobDatatype}, DATEITYP {Varchar255} {EmptyDefault}, EXPORTTYP {IntegerDatatype} {IntegerDefault}", "id", DBConnectionType.config)
        erg += CreateTableWithAutoIncrement(cmd, "TEXPORTDATAKONFIGS",
                                             $"ID {IDColumn}, SNAME {Varchar255}, REFEXPORT {Varchar255}", "id", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TFILTERIN",
                                             $"ID {IDColumn}, SOURCESIMON {Varchar255}, SOURCESNAME {Varchar255}, ZIELSNAME {Varchar255}", "id", DBConnectionType.config)
        erg += CreateTableWithAutoIncrement(cmd, "TFORMEL",
                                             $"ID {IDColumn}, SNAME {Varchar255}, BEZ {Varchar255}, FORMEL {VarcharMax}, ZIELSNAME {Varchar255}, ISTAKTIV {IntegerDatatype} {IntegerDefault}", "id", DBConnectionType.config)

        ' ID is declared here as a plain unique, not-null integer instead of the IDColumn
        ' fragment, yet the table still gets the generator and trigger, which set ID when an
        ' insert supplies Null or 0. CreateConfigDbTableIndices also indexes this ID.
        erg += CreateTableWithAutoIncrement(cmd, "TLASTGANG",
                                             $"ID {IntegerDatatype} unique not null, SNAME {Varchar255} {EmptyDefault}, REFSNAME {Varchar255} {EmptyDefault}, BEZ {Varchar255} {EmptyDefault}, CALCULATIONS {TextBlobDatatype}, LASTVALUEUPDATE {DateTimeDatatype}, CALCINTERVALBEGIN {DateTimeDatatype}, CALCINTERVALEND {DateTimeDatatype}, CALCMODE {IntegerDatatype} {IntegerDefault}, AUTOCALC {IntegerDatatype} {IntegerDefault}", "id", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TMACROS",
                                             $"ID {IDColumn}, SNAME {Varchar255}, REFMACROVORLAGE {Varchar255}, ISTAKTIV {IntegerDatatype} , MACROTEXT {TextBlobDatatype}, PARAMNAME01 {Varchar255}, PARAMNAME02 {Varchar255}, PARAMNAME03 {Varchar255}, PARAMNAME04 {Varchar255}, PARAMNAME05 {Varchar255}, PARAMNAME06 {Varchar255}, PARAMNAME07 {Varchar255}, PARAMNAME08 {Varchar255}, PARAMNAME09 {Varchar255}, PARAMNAME10 {Varchar255}, NUMERICPARAM01 {Numeric18_6}, NUMERICPARAM02 {Numeric18_6}, NUMERICPARAM03 {Numeric18_6}, NUMERICPARAM04 {Numeric18_6}, NUMERICPARAM05 {Numeric18_6}, NUMERICPARAM06 {Numeric18_6}, NUMERICPARAM07 {Numeric18_6}, NUMERICPARAM08 {Numeric18_6}, NUMERICPARAM09 {Numeric18_6}, NUMERICPARAM10 {Numeric18_6}, INTPARAM01 {IntegerDatatype} , INTPARAM02 {IntegerDatatype} , INTPARAM03 {IntegerDatatype} , INTPARAM04 {IntegerDatatype} , INTPARAM05 {IntegerDatatype} , INTPARAM06 {IntegerDatatype} , INTPARAM07 {IntegerDatatype} , INTPARAM08 {IntegerDatatype} , INTPARAM09 {IntegerDatatype} , INTPARAM10 {IntegerDatatype} , STRINGPARAM01 {Varchar255}, STRINGPARAM02 {Varchar255}, STRINGPARAM03 {Varchar255}, STRINGPARAM04 {Varchar255}, STRINGPARAM05 {Varchar255}, STRINGPARAM06 {Varchar255}, STRINGPARAM07 {Varchar255}, STRINGPARAM08 {Varchar255}, STRINGPARAM09 {Varchar255}, STRINGPARAM10 {Varchar255}, STRINGPARAM11 {Varchar255}, STRINGPARAM12 {Varchar255}, STRINGPARAM13 {Varchar255}, STRINGPARAM14 {Varchar255}, STRINGPARAM15 {Varchar255}, STRINGPARAM16 {Varchar255}, STRINGPARAM17 {Varchar255}, STRINGPARAM18 {Varchar255}, STRINGPARAM19 {Varchar255}, STRINGPARAM20 {Varchar255}, STRINGPARAM21 {Varchar255}, STRINGPARAM22 {Varchar255}, STRINGPARAM23 {Varchar255}, STRINGPARAM24 {Varchar255}, STRINGPARAM25 {Varchar255}", "id", DBConnectionType.config)
        erg += CreateTableWithAutoIncrement(cmd, "TMACROVORLAGEN",
                                             $"ID {IDColumn}, SNAME {Varchar255}, MACROTEXT {TextBlobDatatype}, MACROXAML {TextBlobDatatype}, PARAMNAME01 {Varchar255}, PARAMNAME02 {Varchar255}, PARAMNAME03 {Varchar255}, PARAMNAME04 {Varchar255}, PARAMNAME05 {Varchar255}, PARAMNAME06 {Varchar255}, PARAMNAME07 {Varchar255}, PARAMNAME08 {Varchar255}, PARAMNAME09 {Varchar255}, PARAMNAME10 {Varchar255}", "id", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TMAILING",
                                             $"ID {IDColumn}, SNAME {Varchar255}, SERVER {Varchar255}, USERNAME {Varchar255}, PASSWORT {Varchar255}, SSL {IntegerDatatype} {IntegerDefault}, PORT {IntegerDatatype} {IntegerDefault}", "id", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TNEURALNETWORKBASE",
                                             $"ID {IDColumn}, SNAME {Varchar255} {EmptyDefault}, BEZ {Varchar255} {EmptyDefault}, INPUTDK {Varchar255} {EmptyDefault}, INPUTNEURONS {Varchar255} {EmptyDefault}, NEURONTYPES {Varchar255} {EmptyDefault}, HIDDENCOUNT {IntegerDatatype} {IntegerDefault}, LEARNINGRATE {Numeric18_6} default 0, MOMENTUM {Numeric18_6} default 0, EPOCHS {IntegerDatatype} {IntegerDefault}, WEIGHTS {TextBlobDatatype}, STDMEANS {Varchar255} {EmptyDefault}, STDDEV {Varchar255} {EmptyDefault}, STDDISTINCT {Varchar255} {EmptyDefault}, STANDARDIZE {IntegerDatatype} {IntegerDefault}, ISACTIVE {IntegerDatatype} {IntegerDefault}, TRAINROWPERCENT {Numeric18_6} default 0, TRAININTERVAL {IntegerDatatype} {IntegerDefault}, TRAININTERVALAMOUNT {IntegerDatatype} {IntegerDefault}, TRAINLASTDATE {DateTimeDatatype}", "id", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TMELDUNG",
                                             $"ID {IDColumn}, SNAME {Varchar255}, TYP {IntegerDatatype} , ZIEL {Varchar255}, TEXT1 {Varchar255}, TEXT2 {Varchar255}, TEXT3 {Varchar255}, TEXT4 {Varchar255}, TEXT5 {Varchar255}", "id", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TREGEL",
                                             $"ID {IDColumn}, SNAME {Varchar255}, BOPERATOR {Varchar10}, TTARGETDATAKONFIG {Varchar255}, TTYP {IntegerDatatype} , TVALUE {Varchar255}, FTARGETDATAKONFIG {Varchar255}, FTYP {IntegerDatatype} , FVALUE {Varchar255}, ISTAKTIV {IntegerDatatype} {IntegerDefault}, TRIGGERALWAYS {IntegerDatatype} {IntegerDefault}", "id", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TREGELDETAIL",
                        $"ID {IDColumn}, REFSNAME {Varchar255}, OPERATOR {Varchar10}, REFDATAKONFIG {Varchar255}, CTYP {IntegerDatatype} , CVALUE {Varchar255}", "id", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TREGELERG",
                                             $"ID {IDColumn}, REFSNAME {Varchar255}, ERGTYP {IntegerDatatype} {IntegerDefault}, REGTYP {IntegerDatatype} {IntegerDefault}, ERGVALUE {Varchar255}, TARGETDATAKONFIG {Varchar255}, POS {IntegerDatatype} {IntegerDefault}", "id", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TS7BASE",
                                             $"ID {IDColumn}, SNAME {Varchar255}, IP varchar(50), RACK {IntegerDatatype} {IntegerDefault}, SLOT {IntegerDatatype} {IntegerDefault}, READINTERVAL {BigIntegerDatatype} {IntegerDefault}, ISTAKTIV {IntegerDatatype} {IntegerDefault}", "id", DBConnectionType.config)
        erg += CreateTableWithAutoIncrement(cmd, "TS7READBASE",
                                             $"ID {IDColumn}, REFSNAME {Varchar255}, DBNUMBER {IntegerDatatype} {IntegerDefault}, BUFFERSIZE {IntegerDatatype} {IntegerDefault}, ISTAKTIV {IntegerDatatype} {IntegerDefault}", "id", DBConnectionType.config)
        erg += CreateTableWithAutoIncrement(cmd, "TS7READCONFIGS",
                                             $"ID {IDColumn}, REFSNAME {Varchar255}, REFDBNUMBER {IntegerDatatype} {IntegerDefault}, MPOSITION {IntegerDatatype} {IntegerDefault}, BITPOSITION {IntegerDatatype} {IntegerDefault}, TYP {IntegerDatatype} {IntegerDefault}, REFDK {Varchar255}, ISTAKTIV {IntegerDatatype} {IntegerDefault}", "id", DBConnectionType.config)
        erg += CreateTableWithAutoIncrement(cmd, "TS7WRITECONFIGS",
                                             $"ID {IDColumn}, REFSNAME {Varchar255}, REFDK {Varchar255}, DBNUMBER {IntegerDatatype} {IntegerDefault}, MPOSITION {IntegerDatatype} {IntegerDefault}, BITPOSITION {IntegerDatatype} {IntegerDefault}, TYP {IntegerDatatype} {IntegerDefault}, ISTAKTIV {IntegerDatatype} {IntegerDefault}", "id", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TWWWSCHEMA",
                                             $"ID {IDColumn}, SNAME {Varchar255}, BEZ {Varchar255}, BHTML {TextBlobDatatype}", "id", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TSCHEMA",
                                             $"ID {IDColumn}, BEZ {Varchar255}, SNAME {Varchar255}, BXAML {TextBlobDatatype}", "id", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TUDPRECEIVE",
                                             $"ID {IDColumn}, SNAME {Varchar255} {EmptyDefault}, PORT {IntegerDatatype} {IntegerDefault}, IP {Varchar20} default '255.255.255.255', REFSNAME {Varchar255} {EmptyDefault}, CRYPT {IntegerDatatype} {IntegerDefault}, AKTIV {IntegerDatatype} default 1", "id", DBConnectionType.config)

        erg += CreateTableWithAutoIncrement(cmd, "TUSER",
                                            $"ID {IDColumn}, BENUTZERNAME {Varchar255}, PASSWORT {Varchar255}, STARTUPSCHEMA {Varchar255}, RIGHTCONFIG {IntegerDatatype} {IntegerDefault}, RIGHTUSER {IntegerDatatype} {IntegerDefault}, RIGHTREGELN {IntegerDatatype} {IntegerDefault}, RIGHTXAML {IntegerDatatype} {IntegerDefault}, RIGHTDK {IntegerDatatype} {IntegerDefault}, RIGHTCALC {IntegerDatatype} {IntegerDefault}, USERXAMLTAG {Varchar255}, PasswortHash {BlobDatatype}, HashSalt {BlobDatatype}, HashIterations {IntegerDatatype} ", "id", DBConnectionType.config)


        ' The XNSystem table name is looked up per connection type rather than written literally;
        ' InitialiseConfigXNSystem writes into this table after the whole method returns.
        erg += CreateTableWithAutoIncrement(cmd, SIMON.TableNames.getXNSystemNameByConnType(DBConnectionType.config),
                                             $"ID {IDColumn}, BEZ {Varchar255}, WERTNR {IntegerDatatype} , WERTTEXT {TextBlobDatatype}", "id", DBConnectionType.config)

        ' The sum shows only how many tables succeeded, not which one failed; only the log tells
        ' that.
        Return erg
    End Function

    ''' <summary>
    ''' table creation function for historydb
    ''' if a table already exists, it will be dropped (all data lost!) and then will be created
    ''' </summary>
    Private Function CreateHistoryTables(cmd As FbCommand) As Integer

        ' erg is assigned by the first call rather than added to, so the sum starts from that
        ' result. The four value tables use the IDColumn fragment for REFID but get no generator
        ' or trigger, so REFID is stored as supplied on insert.
        Dim erg As Integer
        ' Only WERT differs between the four tables (small integer, integer, numeric, text). REFID
        ' and DATUM are shared, and the history indices are built on those two.
        erg = CreateTable(cmd, "TDATAWERTEBOOL", $"REFID {IDColumn}, WERT {SmallIntegerDatatype}, DATUM {DateTimeDatatype}", DBConnectionType.history)
        erg += CreateTable(cmd, "TDATAWERTEINT", $"REFID {IDColumn}, WERT {IntegerDatatype}, DATUM {DateTimeDatatype}", DBConnectionType.history)
        erg += CreateTable(cmd, "TDATAWERTENUMERIC", $"REFID {IDColumn}, WERT {Numeric18_6}, DATUM {DateTimeDatatype}", DBConnectionType.history)
        erg += CreateTable(cmd, "TDATAWERTETEXT", $"REFID {IDColumn}, WERT {VarcharMax}, DATUM {DateTimeDatatype}", DBConnectionType.history)

        ' Gets the same ID generator and trigger as the config XNSystem table, on the history
        ' connection.
        erg += CreateTableWithAutoIncrement(cmd, SIMON.TableNames.getXNSystemNameByConnType(DBConnectionType.history),
                                             $"ID {IDColumn}, BEZ {Varchar255}, WERTNR {IntegerDatatype}, WERTTEXT {TextBlobDatatype}", "id", DBConnectionType.history)

        Return erg


    End Function

    ''' <summary>
    ''' Checks if a table exists in the db
    ''' </summary>
    ''' <param name="tableName">The table for which the existence should be checked</param>
    ''' <returns>0, if the table exists, -1 if not</returns>
    Public Function DoesTableExist(tableName As String, conntype As SiMon_Classes.DBConnectionType) As Integer Implements IFirebirdTableService.DoesTableExist
        ' Uses its own command and connection, so a caller's shared command is left untouched. The
        ' 0/-1 result is the convention TruncateTable tests for.
        Dim cmd As New FbCommand
        ' Firebird stores unquoted identifiers upper-cased in RDB$RELATIONS, so 'tuser' must
        ' become 'TUSER' to match. A Nothing name throws here, before the Try, and is not caught.
        Dim upperTableName As String = tableName.ToUpper
        ' RDB$RELATION_NAME is a blank-padded CHAR column, and SQL ignores trailing blanks when
        ' comparing CHAR values, so the unpadded parameter still matches.
        Dim commandText As String = "SELECT COUNT(*) FROM RDB$RELATIONS WHERE RDB$RELATION_NAME = @tablename"
        Dim result As Integer
        Try
            cmd.Connection = _ConnectionService.GetNewFbConnection(conntype)
            cmd.CommandText = commandText
            cmd.Parameters.AddWithValue("@tablename", upperTableName)
            ' COUNT(*) comes back as a 64-bit value, which Convert.ToInt32 turns into the Integer
            ' result.
            result = Convert.ToInt32(cmd.ExecuteScalar)
            ' Any positive count maps to 0 (table exists) and zero maps to -1.
            Return If(result > 0, 0, -1)
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            ' A query failure gives the same -1 as a missing table, so the result alone cannot
            ' tell the two apart.
            Return -1
        Finally
            _ConnectionService.ReleaseDbObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Checks if a table exists in the db
    ''' </summary>
    ''' <param name="tableName">The table for which the existence should be checked</param>
    ''' <returns>True, if the table exists, False if not</returns>
    Public Function TableExists(tableName As String, conntype As SiMon_Classes.DBConnectionType) As Boolean Implements IFirebirdTableService.TableExists
        ' Performs the same lookup as DoesTableExist but returns a Boolean. CreateTable,
        ' DropTableIfExists and both DropTable overloads use it to check their work over a
        ' separate connection.
        Dim cmd As New FbCommand
        Dim upperTableName As String = tableName.ToUpper
        Dim commandText As String = "SELECT COUNT(*) FROM RDB$RELATIONS WHERE RDB$RELATION_NAME = @tablename"
        Dim result As Integer
        Try
            cmd.CommandText = commandText
            cmd.Parameters.AddWithValue("@tablename", upperTableName)
            cmd.Connection = _ConnectionService.GetNewFbConnection(conntype)
            result = Convert.ToInt32(cmd.ExecuteScalar)
            ' Only a count of exactly 1 means the table exists. Relation names are unique in
            ' RDB$RELATIONS, so the count is 0 or 1.
            If result = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            ' An error yields False. CreateTable turns that into a 0 result, and DropTable turns
            ' it into 1.
            Return False
        Finally
            _ConnectionService.ReleaseDbObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' This overload runs the lookup on the caller's command so CreateTableWithAutoIncrement can
    ''' check on its shared connection. It overwrites CommandText, so the caller must set new text
    ''' before running anything else on the command.
    ''' </summary>
    Public Function TableExists(command As IDbCommand, tableName As String, conntype As SiMon_Classes.DBConnectionType) As Boolean

        Dim upperTableName As String = tableName.ToUpper
        Dim commandText As String = "SELECT COUNT(*) FROM RDB$RELATIONS WHERE RDB$RELATION_NAME = @tablename"
        Dim result As Integer
        Try
            ' ConnectionIsUsable decides whether the current connection is kept. A connection
            ' attached here belongs to the command afterwards and is not released by this method.
            If Not command.ConnectionIsUsable Then
                command.Connection = _ConnectionService.GetNewFbConnection(conntype)
            End If
            command.CommandText = commandText
            ' Building the parameter through IDbCommand.CreateParameter lets this overload work
            ' with any provider's command, not only FbCommand.
            Dim tableNameParameter As IDbDataParameter = command.CreateParameter()
            tableNameParameter.ParameterName = "@tablename"
            tableNameParameter.Value = upperTableName
            ' Clearing first removes parameters left over from an earlier statement, so @tablename
            ' is the only one bound.
            command.Parameters.Clear()
            command.Parameters.Add(tableNameParameter)
            result = Convert.ToInt32(command.ExecuteScalar)
            Return If(result = 1, True, False)
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        Finally
            ' Parameters are cleared whatever the outcome, so the next CREATE or DROP run on this
            ' shared command carries no stale @tablename.
            command.Parameters.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that supplies a fresh FbCommand. The inner overload attaches the
    ''' connection, and the Finally hands the command to ReleaseDbObject.
    ''' </summary>
    Public Function CreateTable(tableName As String, data As String, Optional ConnType As DBConnectionType = DBConnectionType.config) As Integer Implements IFirebirdTableService.CreateTable
        Dim cmd As New FbCommand
        Try
            Return CreateTable(cmd, tableName, data, ConnType)
        Finally
            _ConnectionService.ReleaseDbObject(cmd)
        End Try
    End Function

    ''' <summary>
    ''' Drops any existing table of that name, creates it from the column list in data, and returns
    ''' 1 if the table is then found, 0 if not and -1 on an exception. tableName and data are
    ''' inserted into the SQL text as they stand, so they must be valid Firebird DDL fragments.
    ''' </summary>
    Public Function CreateTable(cmd As IDbCommand, tableName As String, data As String, Optional ConnType As DBConnectionType = DBConnectionType.config) As Integer Implements IFirebirdTableService.CreateTable
        Try
            If Not cmd.ConnectionIsUsable Then
                cmd.Connection = _ConnectionService.GetNewFbConnection(ConnType)
            End If
            ' Recreating a table discards its rows. If the drop fails, DropTableIfExists only logs
            ' it, and the CREATE then throws on the existing name, which gives -1.
            DropTableIfExists(cmd, tableName, ConnType)

            cmd.CommandText = $"CREATE TABLE {tableName} ({data})"
            cmd.ExecuteNonQuery()

            ' Checks with the Boolean TableExists over its own connection rather than on cmd.
            Return If(TableExists(tableName, ConnType), 1, 0)
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that supplies a fresh FbCommand and releases it through ReleaseDbObject
    ''' when done.
    ''' </summary>
    Public Function CreateTableWithAutoIncrement(tableName As String, data As String, autoIncrementColumn As String, Optional ConnType As DBConnectionType = DBConnectionType.config) As Integer Implements IFirebirdTableService.CreateTableWithAutoIncrement
        Dim cmd As New FbCommand
        Try
            Return CreateTableWithAutoIncrement(cmd, tableName, data, autoIncrementColumn, ConnType)
        Finally
            _ConnectionService.ReleaseDbObject(cmd)
        End Try
    End Function
    ''' <summary>
    ''' Works like CreateTable but also adds a generator and before-insert trigger for
    ''' autoIncrementColumn; an empty or Nothing column name skips that part. Unlike CreateTable, it
    ''' keeps any connection already attached and opens one only when cmd.Connection is Nothing.
    ''' </summary>
    Public Function CreateTableWithAutoIncrement(cmd As IDbCommand, tableName As String, data As String, autoIncrementColumn As String, Optional ConnType As DBConnectionType = DBConnectionType.config) As Integer Implements IFirebirdTableService.CreateTableWithAutoIncrement
        Try
            If cmd.Connection Is Nothing Then
                cmd.Connection = _ConnectionService.GetNewFbConnection(ConnType)
            End If
            DropTableIfExists(cmd, tableName, ConnType)

            cmd.CommandText = $"CREATE TABLE {tableName} ({data})"
            cmd.ExecuteNonQuery()
            ' The generator and trigger come after the table because the trigger refers to the
            ' table and its column. Failures inside CreateAutoIncrement are logged there and do
            ' not change this method's result.
            If Not String.IsNullOrEmpty(autoIncrementColumn) Then CreateAutoIncrement(cmd, autoIncrementColumn, tableName)

            ' Checks on cmd itself through the command overload of TableExists, which also clears
            ' the parameter it binds.
            Return If(TableExists(cmd, tableName, ConnType), 1, 0)

        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Runs three statements on cmd, each in its own Try so that one failure does not stop the
    ''' rest. For tableName 'TUSER' and colName 'id' the names are gen_TUSER_id and trg_TUSER. DROP
    ''' TABLE removes a table's triggers but not its generator, so on a rebuild CREATE GENERATOR
    ''' fails and is logged, and SET GENERATOR still resets the counter.
    ''' </summary>
    Private Shared Sub CreateAutoIncrement(cmd As IDbCommand, colName As String, tableName As String)

        cmd.CommandText = "CREATE GENERATOR gen_" & tableName & "_" & colName & ";"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
        End Try
        ' After a reset to 0, the first gen_id(…, 1) call returns 1, so a rebuilt table numbers
        ' its rows from 1 again.
        cmd.CommandText = "Set GENERATOR gen_" & tableName & "_" & colName & " To 0;"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
        End Try

        ' Fires before each insert and fills the column only when it is Null or 0. For example,
        ' inserts with ID Null, 0 and 7 get 1, 2 and 7, and a later Null insert gets 3, because
        ' explicit IDs do not advance the generator.
        cmd.CommandText = "CREATE TRIGGER trg_" & tableName & " For " & tableName & " active before insert position 0 As begin If ((New." & colName & " Is null) Or (New." & colName & " = 0)) Then begin New." & colName & " = gen_id( gen_" & tableName & "_" & colName & ", 1 );End End"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks for the table over a separate connection through TableExists and drops it only if
    ''' found; a missing table is traced and skipped. Errors are logged and swallowed so the caller
    ''' still attempts its CREATE.
    ''' </summary>
    Private Sub DropTableIfExists(cmd As IDbCommand, tableName As String, Optional connectionType As SiMon_Classes.DBConnectionType = DBConnectionType.config)
        Try
            If Not TableExists(tableName, connectionType) Then
                Trace.TraceInformation($"Tried to drop table '{tableName}', but table doesnt exist")
                Return
            End If

            ' The DROP runs on the caller's command, and so on its connection.
            cmd.CommandText = $"DROP TABLE {tableName}"
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Drop a table from the db
    ''' </summary>
    ''' <param name="tableName">The table to be dropped</param>
    Public Function DropTable(tableName As String, Optional ConnType As DBConnectionType = DBConnectionType.config) As Integer Implements IFirebirdTableService.DropTable
        ' The check after the DROP decides the result: 1 when the table is gone, 0 when it still
        ' exists, -1 on an exception. An already absent table therefore also yields 1 unless
        ' DoExecuteNonQuery throws.
        Try
            _QueryService.DoExecuteNonQuery($"DROP TABLE {tableName}", ConnType)
            Return If(TableExists(tableName, ConnType), 0, 1)
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Reuses cmd's connection when ConnectionIsUsable accepts it and otherwise attaches a new one.
    ''' Dropping a table that does not exist makes ExecuteNonQuery throw, which gives -1.
    ''' </summary>
    Public Function DropTable(cmd As IDbCommand, tableName As String, Optional ConnType As DBConnectionType = DBConnectionType.config) As Integer Implements IFirebirdTableService.DropTable
        Try
            If Not cmd.ConnectionIsUsable Then
                cmd.Connection = _ConnectionService.GetNewFbConnection(ConnType)
            End If

            cmd.CommandText = $"DROP TABLE {tableName}"
            cmd.ExecuteNonQuery()
            Return If(TableExists(tableName, ConnType), 0, 1)
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Add a column to an existing table.
    ''' </summary>
    ''' <param name="tablename">the existing table to which a column should be added</param>
    ''' <param name="columnname">the column name that should be added to the table</param>
    ''' <param name="columnProperties">the column properties, e.g. type, null or not etc.</param>
    ''' <returns>1 if the column exists afterwards, 0 if not, -999 on error</returns>
    Public Function AddColumn(tablename As String, columnname As String, columnProperties As String, Optional ConnType As DBConnectionType = DBConnectionType.config) As Integer Implements IFirebirdTableService.AddColumn
        ' Builds ALTER TABLE … ADD from the three strings as given and checks through
        ' DoesColumnForTableExist. A column name that already exists makes the ALTER throw, which
        ' gives -999.
        Dim cmd As New FbCommand
        Dim commandText As String = $"ALTER TABLE {tablename} ADD {columnname} {columnProperties}"
        Try
            cmd.CommandText = commandText
            cmd.Connection = _ConnectionService.GetNewFbConnection(ConnType)
            cmd.ExecuteNonQuery()

            ' The check looks the table up by the name exactly as passed, so a table name not in
            ' its stored upper case finds no columns and the result is 0.
            Return If(DoesColumnForTableExist(tablename, columnname, ConnType), 1, 0)
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return -999
        Finally
            _ConnectionService.ReleaseDbObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Drop a column from an existing table.
    ''' </summary>
    ''' <param name="tablename">the existing table from which a column should be dropped</param>
    ''' <param name="columnname">the column name that should be dropped from the table</param>
    ''' <returns>1 if the column is gone afterwards, 0 if not, -999 on error</returns>
    Public Function DropColumn(tablename As String, columnname As String, Optional ConnType As DBConnectionType = DBConnectionType.config) As Integer Implements IFirebirdTableService.DropColumn
        ' Mirrors AddColumn: 1 when the column is gone afterwards, 0 when it remains, -999 on an
        ' exception such as a column that does not exist. A table name not in stored case makes
        ' the check find no columns, and so it reports 1.
        Dim dr As FbDataReader = Nothing
        Dim fbCommand As New FbCommand
        Dim commandText As String = $"ALTER TABLE {tablename} DROP {columnname}"
        Try
            fbCommand.CommandText = commandText
            fbCommand.Connection = _ConnectionService.GetNewFbConnection(ConnType)
            fbCommand.ExecuteNonQuery()
            Return If(DoesColumnForTableExist(tablename, columnname, ConnType), 0, 1)
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return -999
        Finally
            _ConnectionService.ReleaseDbObjects(fbCommand.Connection, fbCommand, dr)
        End Try
    End Function

    ''' <summary>
    ''' Moves a column's data by adding newColumnName with columnSettings, copying values with an
    ''' UPDATE and dropping oldColumnName. Returns -1 when the old column is gone and the new one
    ''' exists afterwards, 0 for any other outcome, and -99 on an exception.
    ''' </summary>
    Public Function RenameColumn(tableName As String, oldColumnName As String, newColumnName As String, columnSettings As String, connectionType As DBConnectionType) As Integer Implements IFirebirdTableService.RenameColumn
        Dim fbCommand As New FbCommand
        ' The old name is double-quoted, which makes Firebird match it case-sensitively, so it
        ' must be given in stored case, such as 'BEZ'. The new name is unquoted and gets
        ' upper-cased by Firebird.
        Dim updateCommandText As String = $"UPDATE {tableName} SET {newColumnName} = ""{oldColumnName}"""
        Dim ret As Integer = 0

        Try
            ' This connection serves only the UPDATE. AddColumn and DropColumn each open and
            ' release their own, and their results are not checked, so the two lookups at the end
            ' decide the outcome.
            fbCommand.Connection = _ConnectionService.GetNewFbConnection(connectionType)

            'column hinzufügen
            AddColumn(tableName, newColumnName, columnSettings, connectionType)

            'daten übertragen 
            fbCommand.CommandText = updateCommandText
            ' Copies every row, since there is no WHERE clause. It must run after the new column
            ' exists and before the old one is dropped.
            fbCommand.ExecuteNonQuery()

            'dropping old column
            DropColumn(tableName, oldColumnName, connectionType)

            Dim oldColumnDropped As Boolean = Not DoesColumnForTableExist(tableName, oldColumnName, connectionType)
            Dim newColumnExist As Boolean = DoesColumnForTableExist(tableName, newColumnName, connectionType)

            Return If(oldColumnDropped AndAlso newColumnExist, -1, 0)
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            ' Reached when an earlier step throws, for example an UPDATE failing on incompatible
            ' types. At that point the new column may already exist, because AddColumn ran first.
            ret = -99
        Finally
            _ConnectionService.ReleaseDbObjects(fbCommand.Connection, fbCommand, Nothing)
        End Try
        ' Only the exception path reaches this line.
        Return ret
    End Function

    ''' <summary>
    ''' Answers through GetColumnNamesForTable with a case-insensitive match, so 'bez' finds BEZ. An
    ''' error and an empty column list both give False.
    ''' </summary>
    Public Function DoesColumnForTableExist(tableName As String, columnName As String, connectionType As DBConnectionType) As Boolean Implements IFirebirdTableService.DoesColumnForTableExist
        Try
            ' An unknown table, or one named in a case other than the stored one, yields an empty
            ' list here and therefore False.
            Dim cols As List(Of String) = GetColumnNamesForTable(tableName, connectionType)

            If cols.Count = 0 Then
                Return False
            Else
                Return cols.Any(Function(x) x.Equals(columnName, StringComparison.InvariantCultureIgnoreCase))
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads column names from RDB$RELATION_FIELDS; a blank tableName returns an empty list without
    ''' querying. On failure the error is logged and whatever was collected so far is returned, so
    ''' an empty list can mean no table or an error.
    ''' </summary>
    Public Function GetColumnNamesForTable(tableName As String, connectionType As DBConnectionType) As List(Of String) Implements IFirebirdTableService.GetColumnNamesForTable
        If String.IsNullOrWhiteSpace(tableName) Then
            Return New List(Of String)
        End If

        Dim result As New List(Of String)
        Dim cmd As IDbCommand = Nothing
        Dim dr As IDataReader = Nothing
        Try
            ' The table name is bound unchanged, not upper-cased as in TableExists, so it must
            ' match the stored name exactly.
            cmd = _QueryService.GetDBCommand("Select rdb$field_name from rdb$relation_fields where rdb$relation_name=@tablename", connectionType)
            ' Clearing first ensures @tablename is the only bound parameter.
            cmd.Parameters.Clear()
            _QueryService.AddCommandParameter(cmd, "@tablename", tableName)


            dr = _QueryService.DoExecuteReader(cmd)

            While dr.Read
                Dim name As String = ""
                ' RDB$FIELD_NAME is blank-padded CHAR, hence the Trim below; DBNull or blank names
                ' are skipped.
                If Not PortingFromFramework.IsDBNull(dr.Item("rdb$field_name")) Then name = dr.Item("rdb$field_name")?.ToString
                If String.IsNullOrWhiteSpace(name) Then Continue While
                result.Add(name.Trim)
            End While
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ' cmd stays Nothing when GetDBCommand threw, and in that case nothing is released.
            If cmd IsNot Nothing Then _ConnectionService.ReleaseDbObjects(cmd.Connection, cmd, dr)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Deletes all rows of an existing table through the query service. Any result from
    ''' DoesTableExist other than 0 returns False without deleting.
    ''' </summary>
    Public Function TruncateTable(tableName As String, connectionType As DBConnectionType) As Boolean Implements IFirebirdTableService.TruncateTable
        Try
            ' DoesTableExist returns 0 for a found table and -1 otherwise, including on a query
            ' error.
            If DoesTableExist(tableName, connectionType) <> 0 Then Return False

            _QueryService.DeleteAllFromTable(tableName, connectionType)

            Return True
        Catch ex As Exception
            LogInfo($"Failed to truncate table {tableName}", True, False)
            modLogWrapperDB.LogError(ex, True, False)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs TruncateTable over every name SIMON.TableNames gives for the connection type and keeps
    ''' going after a failure. Returns False if any table failed; for example, 12 names with 2
    ''' missing tables logs 'Truncated 10 tables' and returns False.
    ''' </summary>
    Public Function TruncateAllTables(connectionType As DBConnectionType) As Boolean Implements IFirebirdTableService.TruncateAllTables
        Dim allTableNames As List(Of String) = SIMON.TableNames.GetTableNames(connectionType, True).ToList
        LogInfo($"Truncating tables ({allTableNames.Count}): {String.Join(", ", allTableNames)}", True, False)

        Dim truncationSuccess As Boolean = True
        Dim truncatedTableCount As Integer = 0

        Try
            For Each tableName In allTableNames
                Dim truncated As Boolean = TruncateTable(tableName, connectionType)
                If Not truncated Then
                    truncationSuccess = False
                    ' A failure only clears the overall flag and the loop moves on, so one missing
                    ' table does not stop the others.
                    Continue For
                End If
                truncatedTableCount += 1
            Next
        Catch ex As Exception
            ' TruncateTable catches its own errors, so this handler covers the loop itself. An
            ' exception here ends the loop but leaves the success flag as it was.
            modLogWrapperDB.LogError(ex, True, False)
        End Try

        LogInfo($"Truncated {truncatedTableCount} tables", True, False)

        Return truncationSuccess

    End Function
End Class
