Imports System.Data
Imports System.Data.Common
Imports Microsoft.Data.Sqlite
Imports SiMon_Classes
Imports SIMON
Imports System.Threading

''' <summary>
''' Members use different integer conventions. DoesTableExist gives 0 for found and -1 otherwise;
''' CreateTable gives 1/0/-1; AddColumn and DropColumn give 1/0/-999; RenameColumn gives 0/-1/-99;
''' setup steps give 1/-1/-99. Compare each result against its own method's codes.
''' </summary>
Public Class SqliteTableService
    Implements ISqliteTableService

    ''' <summary>
    ''' Supplies a new connection for a DBConnectionType and releases connections, commands and
    ''' readers; methods here that open a connection pass it back to ReleaseDbObjects in their
    ''' Finally block.
    ''' </summary>
    Private ReadOnly _ConnectionService As ISqliteConnectionService
    ''' <summary>
    ''' Runs the index statements during setup and the row deletion behind TruncateTable.
    ''' </summary>
    Private ReadOnly _QueryService As ISqliteQueryService
    ''' <summary>
    ''' Writes the version record into each database during setup; only the config path also calls
    ''' SetXNSystemVariables afterwards.
    ''' </summary>
    Private ReadOnly _XnsystemService As SIMON.IDBHandlerXNSystem
    Public Sub New(connectionService As ISqliteConnectionService,
                   queryService As ISqliteQueryService,
                   xnsystemService As SIMON.IDBHandlerXNSystem)
        _ConnectionService = connectionService
        _QueryService = queryService
        _XnsystemService = xnsystemService
    End Sub

    ''' <summary>
    ''' Runs the config database first, then the history database; the two setups are independent.
    ''' Because this is a Sub, their outcome surfaces only through the log.
    ''' </summary>
    Public Sub CreateAllTables() Implements ISqliteTableService.CreateAllTables
        CreateAllTablesInConfigDatabase()
        CreateAllTablesInHistoryDatabase()
    End Sub

    Public Sub CreateAllTablesInConfigDatabase() Implements ISqliteTableService.CreateAllTablesInConfigDatabase
        InitialiseConfigDb()
    End Sub

    Public Sub CreateAllTablesInHistoryDatabase() Implements ISqliteTableService.CreateAllTablesInHistoryDatabase
        InitialiseHistoryDb()
    End Sub

    ''' <remarks>Needs to be extended each time a table is added or renamed</remarks>
    Friend Function InitialiseConfigDb() As Integer
        ' Starts at minus the number of steps, so three successful steps (1 each) sum to 0. A
        ' table count mismatch gives -3 + (-1) + 1 + 1 = -2, and a caught exception in one step
        ' gives -3 + (-99) + 1 + 1 = -100. Only all three returning 1 reaches 0.
        Dim returnValue As Integer = -3
        Try
            ' Tables must exist before the third step, because CREATE INDEX on a missing table
            ' fails. Each step catches its own exceptions, so a failure here still lets the
            ' version write and the index step run and log their own outcome.
            returnValue += CreateConfigDbTables()
            returnValue += InitialiseConfigXNSystem()
            returnValue += CreateConfigDbTableIndices()
        Catch ex As Exception
            LogError(ex)
        End Try
        Return returnValue
    End Function

    ''' <remarks>Needs to be extended each time a table is added or renamed</remarks>
    Friend Function InitialiseHistoryDb() As Integer
        ' Same scheme as the config initialiser: three steps worth 1 each against a start of -3. A
        ' result of 0 means the five tables, the version record and the four indices were all set
        ' up.
        Dim returnValue As Integer = -3
        Try
            returnValue += CreateHistoryDbTables()
            returnValue += InitialiseHistoryXNSystem()
            returnValue += CreateHistoryDbTableIndices()
        Catch ex As Exception
            LogError(ex)
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Opens a Config connection on one command and lets CreateConfigTables run all CREATE TABLE
    ''' statements through it. Returns 1 when the summed results equal the expected count, -1 when
    ''' they differ, and -99 on exception.
    ''' </summary>
    Private Function CreateConfigDbTables() As Integer
        Dim cmd As New SqliteCommand
        ' Must match the number of CreateTable calls in CreateConfigTables, which is 50. Each call
        ' contributes at most 1, so the sum reaches 50 only when every table is confirmed: one
        ' table not found gives 49, one error gives 48. Adding a table without raising this
        ' constant makes every run report -1.
        Const nTableCount As Integer = 50
        Dim nTablesCreated As Integer
        Try
            cmd.Connection = _ConnectionService.GetNewSqliteConnection(DBConnectionType.Config, True)
            nTablesCreated = CreateConfigTables(cmd)
            ' The count is logged before the comparison, so it appears in the log even when all
            ' tables succeed.
            LogInfo(String.Format("{0} config tables have been created", nTablesCreated))
            If nTablesCreated <> nTableCount Then
                LogInfo(String.Format("[WARN] Not all expected config tables were created, expected tables: {0}", nTableCount))
                Return -1
            End If
            Return 1
        Catch ex As Exception
            LogError(ex)
            Return -99
        Finally
            ' Runs on every path, including the -1 and -99 returns. CreateTable may have attached
            ' a new connection to cmd through its ConnectionIsUsable check, so the connection
            ' released here is whichever one the command holds last.
            _ConnectionService.ReleaseDbObjects(cmd.Connection, cmd)
        End Try
    End Function

    Private Function InitialiseConfigXNSystem() As Integer
        Try
            ' Written only after CreateConfigDbTables has run. The version text is a literal and
            ' is the same for both databases.
            _XnsystemService.schreibeXNSystem(New clsXNSystem With {.BEZ = "version",
                                            .WERTTEXT = "10.5"}, DBConnectionType.Config)
            ' Called only on the config path and only after the version write returned. If the
            ' write throws, this call is skipped and -99 is returned.
            _XnsystemService.SetXNSystemVariables()
            Return 1
        Catch ex As Exception
            LogError(ex)
            Return -99
        End Try
    End Function

    Private Function CreateConfigDbTableIndices() As Integer
        Try
            ' Starts at -3 to balance the three statements below. The code counts a result of 1
            ' per statement as success, so 0 means all three succeeded; results of 1, 1 and 0
            ' leave -1 and trigger the warning.
            Dim nIndiciesNotCreated As Integer = -3
            ' IF NOT EXISTS turns a rerun on an existing database into a no-op instead of an
            ' error.
            nIndiciesNotCreated += _QueryService.DoExecuteNonQuery("CREATE INDEX IF NOT EXISTS ""INDEXIDDATAKONFIG"" ON ""TDATAKONFIG"" (""ID"")", DBConnectionType.Config, Nothing)
            nIndiciesNotCreated += _QueryService.DoExecuteNonQuery("CREATE INDEX IF NOT EXISTS ""INDEXSNAMEDATAKONFIG"" ON ""TDATAKONFIG"" (""SNAME"")", DBConnectionType.Config, Nothing)
            ' As a unique index it makes later inserts with a duplicate ID in TLASTGANG fail. If
            ' duplicate IDs already exist in the table, creating the index fails.
            nIndiciesNotCreated += _QueryService.DoExecuteNonQuery("CREATE UNIQUE INDEX IF NOT EXISTS ""RDB$1"" ON ""TLASTGANG"" (""ID"")", DBConnectionType.Config, Nothing)

            If nIndiciesNotCreated <> 0 Then
                LogInfo("[WARN] Not all config table indices have been created!")
                Return -1
            End If
            Return 1
        Catch ex As Exception
            LogError(ex)
            Return -99
        End Try
    End Function

    ''' <summary>
    ''' History counterpart of CreateConfigDbTables: the same 1/-1/-99 result scheme, but with a
    ''' History connection and CreateHistoryTables.
    ''' </summary>
    Private Function CreateHistoryDbTables() As Integer
        Dim cmd As New SqliteCommand()
        ' Matches the five CreateTable calls in CreateHistoryTables. Five confirmed tables sum to
        ' 5 and return 1; four confirmed plus one not found sum to 4 and return -1.
        Const nTableCount As Integer = 5
        Dim nTablesCreated As Integer
        Try
            cmd.Connection = _ConnectionService.GetNewSqliteConnection(DBConnectionType.History, True)
            nTablesCreated = CreateHistoryTables(cmd)
            LogInfo(String.Format("{0} history tables have been created", nTablesCreated))
            If nTablesCreated <> nTableCount Then
                LogInfo(String.Format("[WARN] Not all expected history tables were created, expected tables: {0}", nTableCount))
                Return -1
            End If
            Return 1
        Catch ex As Exception
            LogError(ex)
            Return -99
        Finally
            _ConnectionService.ReleaseDbObjects(cmd.Connection, cmd)
        End Try
    End Function

    Private Function InitialiseHistoryXNSystem() As Integer
        Try
            ' Writes the same version record as the config database, but into the history database
            ' and without calling SetXNSystemVariables afterwards.
            _XnsystemService.schreibeXNSystem(New clsXNSystem With {.BEZ = "version",
                                            .WERTTEXT = "10.5"}, DBConnectionType.History)
            Return 1
        Catch ex As Exception
            LogError(ex)
            Return -99
        End Try
    End Function

    Private Function CreateHistoryDbTableIndices() As Integer
        Try
            ' The start of -4 balances the four statements below, one per value table. Each index
            ' covers REFID and DATUM, so the result is 0 only when every statement contributes 1.
            Dim nIndiciesNotCreated As Integer = -4
            nIndiciesNotCreated += _QueryService.DoExecuteNonQuery("CREATE INDEX IF NOT EXISTS ""INDEXIDDATUMBOOL"" ON ""TDATAWERTEBOOL"" (""REFID"", ""DATUM"")", DBConnectionType.History, Nothing)
            nIndiciesNotCreated += _QueryService.DoExecuteNonQuery("CREATE INDEX IF NOT EXISTS ""INDEXIDDATUMINT"" ON ""TDATAWERTEINT"" (""REFID"", ""DATUM"")", DBConnectionType.History, Nothing)
            nIndiciesNotCreated += _QueryService.DoExecuteNonQuery("CREATE INDEX IF NOT EXISTS ""INDEXIDDATUMNUMERIC"" ON ""TDATAWERTENUMERIC"" (""REFID"", ""DATUM"")", DBConnectionType.History, Nothing)
            nIndiciesNotCreated += _QueryService.DoExecuteNonQuery("CREATE INDEX IF NOT EXISTS ""INDEXIDDATUMTEXT"" ON ""TDATAWERTETEXT"" (""REFID"", ""DATUM"")", DBConnectionType.History, Nothing)

            If nIndiciesNotCreated <> 0 Then
                LogInfo("[WARN] Not all history table indices have been created!")
                Return -1
            End If
            Return 1
        Catch ex As Exception
            LogError(ex)
            Return -99
        End Try
    End Function

    ''' <summary>
    ''' Issues the CREATE TABLE IF NOT EXISTS statements for the config database in order and sums
    ''' each CreateTable result (1 confirmed, 0 not found, -1 error). No ConnType is passed, so each
    ''' call uses the Config default for both its reconnect and its existence check.
    ''' </summary>
    Private Function CreateConfigTables(cmd As SqliteCommand) As Integer
        Dim returnValue As Integer = 0

        ' Column types come from the DBSymbols snippets interpolated into each definition. IF NOT
        ' EXISTS leaves an existing table and its columns untouched, so a changed definition here
        ' does not reach a database that already has that table; AddColumn handles that case.
        returnValue += CreateTable(cmd, "TCONFIGAPICLASS", $"ID {DBSymbols.AutoIncText}, SNAME {DBSymbols.TextDatatype} not null, CLASS_BODY {DBSymbols.BlobDatatype}")
        returnValue += CreateTable(cmd, "TCONFIGAPIMETHOD", $"ID {DBSymbols.AutoIncText}, SNAME {DBSymbols.TextDatatype} not null, RETURNVALUETYPE {DBSymbols.TextDatatype} default 'object' not null, METHOD_BODY {DBSymbols.BlobDatatype}, IS_ACTIVE {DBSymbols.IntegerDatatype} default 0, minversion {DBSymbols.IntegerDatatype}, maxversion {DBSymbols.IntegerDatatype}")
        returnValue += CreateTable(cmd, "TCONFIGBACNETPROP", $"DEVICE {DBSymbols.TextDatatype} {DBSymbols.PrimaryKey}, INSTANCE {DBSymbols.TextDatatype} default '', REFDK {DBSymbols.TextDatatype} default '', IP {DBSymbols.TextDatatype} default '', INTERVAL {DBSymbols.IntegerDatatype} default 0")
        returnValue += CreateTable(cmd, "TCONFIGBACNETSERVERPROP", $"REFDK {DBSymbols.TextDatatype} {DBSymbols.PrimaryKey}, BACnetKey {DBSymbols.TextDatatype}, BACnetType {DBSymbols.IntegerDatatype} default 0")
        returnValue += CreateTable(cmd, "TCONFIGBACNETTRANSPORT", $"SNAME {DBSymbols.TextDatatype} {DBSymbols.PrimaryKey}, PORT {DBSymbols.IntegerDatatype} default 47808, TRANSPORTTYP {DBSymbols.IntegerDatatype} default 0")
        returnValue += CreateTable(cmd, "TCONFIGBECKHOFFR", $"ID {DBSymbols.AutoIncText}, PORT {DBSymbols.IntegerDatatype} default 0, IGRP {DBSymbols.TextDatatype} default '', IOFFS {DBSymbols.TextDatatype} default '', BTYPE {DBSymbols.TextDatatype}, DEZIMALEN {DBSymbols.IntegerDatatype} default 0, INTERVAL {DBSymbols.IntegerDatatype} default 1000, REFSNAME {DBSymbols.TextDatatype} default '', AKTIV {DBSymbols.IntegerDatatype} default 0")
        returnValue += CreateTable(cmd, "TCONFIGBECKHOFFW", $"ID {DBSymbols.AutoIncText}, PORT {DBSymbols.IntegerDatatype} default 0, IGRP {DBSymbols.TextDatatype} default '', IOFFS {DBSymbols.TextDatatype} default '', BTYPE {DBSymbols.TextDatatype}, DEZIMALEN {DBSymbols.IntegerDatatype} default 0, REFSNAME {DBSymbols.TextDatatype} default '', AKTIV {DBSymbols.IntegerDatatype} default 0")
        returnValue += CreateTable(cmd, "TCONFIGCMICGIDATA", $"ID {DBSymbols.AutoIncText}, DIVTAG {DBSymbols.TextDatatype} not null, REFSNAME {DBSymbols.TextDatatype} default ''")
        returnValue += CreateTable(cmd, "TCONFIGCMICGINET", $"ID {DBSymbols.AutoIncText}, BEZ {DBSymbols.TextDatatype} Not null, IP {DBSymbols.TextDatatype}, CGI {DBSymbols.TextDatatype}, USERNAME {DBSymbols.TextDatatype}, PASS {DBSymbols.TextDatatype}, INTERVAL {DBSymbols.IntegerDatatype}")
        returnValue += CreateTable(cmd, "TCONFIGUDPCMIREAD", $"ID {DBSymbols.AutoIncText}, IP {DBSymbols.TextDatatype}, KNOTEN {DBSymbols.IntegerDatatype}, PDO {DBSymbols.IntegerDatatype}, ANALOG_DIGITAL char(1), REFSNAME {DBSymbols.TextDatatype} default ''")
        returnValue += CreateTable(cmd, "TCONFIGUDPCMIWRITE", $"ID {DBSymbols.AutoIncText}, IP {DBSymbols.TextDatatype}, KNOTEN {DBSymbols.IntegerDatatype}, PDO {DBSymbols.IntegerDatatype}, ANALOG_DIGITAL char(1), RAW {DBSymbols.IntegerDatatype} default 0, RAW_VALUE {DBSymbols.NumericDatatype}, AKTIV {DBSymbols.IntegerDatatype} default 0, REFSNAME {DBSymbols.TextDatatype} default ''")
        ' SNAME is declared UNIQUE with default '', so only one row can keep the empty default.
        ' The index step adds further indices on ID and SNAME.
        returnValue += CreateTable(cmd, "TDATAKONFIG", $"ID {DBSymbols.AutoIncText}, BEZ {DBSymbols.TextDatatype}, DEZIMALEN {DBSymbols.IntegerDatatype}, EINHEIT {DBSymbols.TextDatatype}, VALUETYP {DBSymbols.IntegerDatatype}, LASTVALUENUMERIC {DBSymbols.NumericDatatype}, LASTVALUEBOOL {DBSymbols.BooleanDatatype}, LASTVALUEINT {DBSymbols.IntegerDatatype}, LASTVALUETEXT {DBSymbols.TextDatatype}, LASTVALUEUPDATE {DBSymbols.DateTimeDatatype}, TIMEPERIOD {DBSymbols.IntegerDatatype} default 0, SNAME {DBSymbols.TextDatatype} UNIQUE default '', HISTORY {DBSymbols.IntegerDatatype} default 0, FILTEROUT {DBSymbols.IntegerDatatype} default 0, ONLYONCHANGE {DBSymbols.IntegerDatatype}, TIME2CHANGE {DBSymbols.IntegerDatatype}, ONLYONCHANGELEVEL {DBSymbols.NumericDatatype}, MINVALUE {DBSymbols.NumericDatatype} default 0, MAXVALUE {DBSymbols.NumericDatatype} default 0, VALUECHANGERANGE {DBSymbols.NumericDatatype} default 0, VALUECHANGETIMERANGE {DBSymbols.IntegerDatatype} default 0, IGNOREVALUES {DBSymbols.TextDatatype}, ROUTERTARGETNETWORK {DBSymbols.TextDatatype}, MAXHISTORYCOUNT {DBSymbols.IntegerDatatype} default 0, REVISIONSSICHER {DBSymbols.IntegerDatatype} default 0, TIMEPERIODHISTORY {DBSymbols.IntegerDatatype} default 0, FALLBACKWERT {DBSymbols.NumericDatatype} default 0, FALLBACKZEIT {DBSymbols.IntegerDatatype} default 0, INITWERTVERWENDEN {DBSymbols.IntegerDatatype} default 0, INITWERT {DBSymbols.NumericDatatype} default 0")
        returnValue += CreateTable(cmd, "TDATAKONFIGBLOB", $"SNAME {DBSymbols.TextDatatype} default '', LASTVALUE {DBSymbols.BlobDatatype}")
        returnValue += CreateTable(cmd, "TEXPORT", $"ID {DBSymbols.AutoIncText}, SNAME {DBSymbols.TextDatatype}, VON {DBSymbols.TextDatatype}, BIS {DBSymbols.TextDatatype}, PFAD {DBSymbols.TextDatatype}, FILENAME {DBSymbols.TextDatatype}, SINGLEFILE {DBSymbols.IntegerDatatype}, VORLAGE {DBSymbols.BlobDatatype}, DATEITYP {DBSymbols.TextDatatype} default '', EXPORTTYP {DBSymbols.IntegerDatatype} default 0")
        returnValue += CreateTable(cmd, "TEXPORTDATAKONFIGS", $"ID {DBSymbols.AutoIncText}, SNAME {DBSymbols.TextDatatype}, REFEXPORT {DBSymbols.TextDatatype}")
        returnValue += CreateTable(cmd, "TFILTERIN", $"ID {DBSymbols.AutoIncText}, SOURCESIMON {DBSymbols.TextDatatype}, SOURCESNAME {DBSymbols.TextDatatype}, ZIELSNAME {DBSymbols.TextDatatype}")
        returnValue += CreateTable(cmd, "TFORMEL", $"ID {DBSymbols.AutoIncText}, SNAME {DBSymbols.TextDatatype}, BEZ {DBSymbols.TextDatatype}, FORMEL {DBSymbols.TextDatatype}, ZIELSNAME {DBSymbols.TextDatatype}, ISTAKTIV {DBSymbols.IntegerDatatype} default 0")
        returnValue += CreateTable(cmd, "TBILDER", $"ID {DBSymbols.AutoIncText}, pfad {DBSymbols.TextDatatype}, orgname {DBSymbols.TextDatatype} default NULL, binary {DBSymbols.BlobDatatype} default NULL")
        returnValue += CreateTable(cmd, "TCONFIGKNXNET", $"SNAME {DBSymbols.TextDatatype} default '', IP {DBSymbols.TextDatatype} default '', PORT {DBSymbols.IntegerDatatype} default 3671, IPTYP {DBSymbols.IntegerDatatype} default 0, INTERVAL {DBSymbols.IntegerDatatype} default 0")
        ' The table-level unique constraint allows each REFDK only once per REFNET; inserting a
        ' duplicate pair fails. TCONFIGKNXW uses the same constraint.
        returnValue += CreateTable(cmd, "TCONFIGKNXR", $"ID {DBSymbols.AutoIncText}, REFNET {DBSymbols.TextDatatype} default '', ADDRESS {DBSymbols.TextDatatype} default '', KNXTYP {DBSymbols.TextDatatype} default '', REFDK {DBSymbols.TextDatatype} default '', DOREQUEST {DBSymbols.IntegerDatatype} default 0, unique (REFNET, REFDK)")
        returnValue += CreateTable(cmd, "TCONFIGKNXW", $"ID {DBSymbols.AutoIncText}, REFNET {DBSymbols.TextDatatype} default '', ADDRESS {DBSymbols.TextDatatype} default '', KNXTYP {DBSymbols.TextDatatype} default '', REFDK {DBSymbols.TextDatatype} default '', unique (REFNET, REFDK)")
        returnValue += CreateTable(cmd, "TLASTGANG", $"ID {DBSymbols.AutoIncText}, SNAME {DBSymbols.TextDatatype} default '', REFSNAME {DBSymbols.TextDatatype} default '', BEZ {DBSymbols.TextDatatype} default '', CALCULATIONS {DBSymbols.BlobDatatype}, LASTVALUEUPDATE {DBSymbols.DateTimeDatatype}, CALCINTERVALBEGIN {DBSymbols.DateTimeDatatype}, CALCINTERVALEND {DBSymbols.DateTimeDatatype}, CALCMODE {DBSymbols.IntegerDatatype} default 0, AUTOCALC {DBSymbols.IntegerDatatype} default 0")
        returnValue += CreateTable(cmd, "TMACROS", $"ID {DBSymbols.AutoIncText}, SNAME {DBSymbols.TextDatatype}, REFMACROVORLAGE {DBSymbols.TextDatatype}, ISTAKTIV {DBSymbols.IntegerDatatype}, MACROTEXT {DBSymbols.BlobDatatype}, PARAMNAME01 {DBSymbols.TextDatatype}, PARAMNAME02 {DBSymbols.TextDatatype}, PARAMNAME03 {DBSymbols.TextDatatype}, PARAMNAME04 {DBSymbols.TextDatatype}, PARAMNAME05 {DBSymbols.TextDatatype}, PARAMNAME06 {DBSymbols.TextDatatype}, PARAMNAME07 {DBSymbols.TextDatatype}, PARAMNAME08 {DBSymbols.TextDatatype}, PARAMNAME09 {DBSymbols.TextDatatype}, PARAMNAME10 {DBSymbols.TextDatatype}, NUMERICPARAM01 {DBSymbols.NumericDatatype}, NUMERICPARAM02 {DBSymbols.NumericDatatype}, NUMERICPARAM03 {DBSymbols.NumericDatatype}, NUMERICPARAM04 {DBSymbols.NumericDatatype}, NUMERICPARAM05 {DBSymbols.NumericDatatype}, NUMERICPARAM06 {DBSymbols.NumericDatatype}, NUMERICPARAM07 {DBSymbols.NumericDatatype}, NUMERICPARAM08 {DBSymbols.NumericDatatype}, NUMERICPARAM09 {DBSymbols.NumericDatatype}, NUMERICPARAM10 {DBSymbols.NumericDatatype}, INTPARAM01 {DBSymbols.IntegerDatatype}, INTPARAM02 {DBSymbols.IntegerDatatype}, INTPARAM03 {DBSymbols.IntegerDatatype}, INTPARAM04 {DBSymbols.IntegerDatatype}, INTPARAM05 {DBSymbols.IntegerDatatype}, INTPARAM06 {DBSymbols.IntegerDatatype}, INTPARAM07 {DBSymbols.IntegerDatatype}, INTPARAM08 {DBSymbols.IntegerDatatype}, INTPARAM09 {DBSymbols.IntegerDatatype}, INTPARAM10 {DBSymbols.IntegerDatatype}, STRINGPARAM01 {DBSymbols.TextDatatype}, STRINGPARAM02 {DBSymbols.TextDatatype}, STRINGPARAM03 {DBSymbols.TextDatatype}, STRINGPARAM04 {DBSymbols.TextDatatype}, STRINGPARAM05 {DBSymbols.TextDatatype}, STRINGPARAM06 {DBSymbols.TextDatatype}, STRINGPARAM07 {DBSymbols.TextDatatype}, STRINGPARAM08 {DBSymbols.TextDatatype}, STRINGPARAM09 {DBSymbols.TextDatatype}, STRINGPARAM10 {DBSymbols.TextDatatype}, STRINGPARAM11 {DBSymbols.TextDatatype}, STRINGPARAM12 {DBSymbols.TextDatatype}, STRINGPARAM13 {DBSymbols.TextDatatype}, STRINGPARAM14 {DBSymbols.TextDatatype}, STRINGPARAM15 {DBSymbols.TextDatatype}, STRINGPARAM16 {DBSymbols.TextDatatype}, STRINGPARAM17 {DBSymbols.TextDatatype}, STRINGPARAM18 {DBSymbols.TextDatatype}, STRINGPARAM19 {DBSymbols.TextDatatype}, STRINGPARAM20 {DBSymbols.TextDatatype}, STRINGPARAM21 {DBSymbols.TextDatatype}, STRINGPARAM22 {DBSymbols.TextDatatype}, STRINGPARAM23 {DBSymbols.TextDatatype}, STRINGPARAM24 {DBSymbols.TextDatatype}, STRINGPARAM25 {DBSymbols.TextDatatype}")
        returnValue += CreateTable(cmd, "TMACROVORLAGEN", $"ID {DBSymbols.AutoIncText}, SNAME {DBSymbols.TextDatatype}, MACROTEXT {DBSymbols.BlobDatatype}, MACROXAML {DBSymbols.BlobDatatype}, PARAMNAME01 {DBSymbols.TextDatatype}, PARAMNAME02 {DBSymbols.TextDatatype}, PARAMNAME03 {DBSymbols.TextDatatype}, PARAMNAME04 {DBSymbols.TextDatatype}, PARAMNAME05 {DBSymbols.TextDatatype}, PARAMNAME06 {DBSymbols.TextDatatype}, PARAMNAME07 {DBSymbols.TextDatatype}, PARAMNAME08 {DBSymbols.TextDatatype}, PARAMNAME09 {DBSymbols.TextDatatype}, PARAMNAME10 {DBSymbols.TextDatatype}")
        returnValue += CreateTable(cmd, "TMAILING", $"ID {DBSymbols.AutoIncText}, SNAME {DBSymbols.TextDatatype}, SERVER {DBSymbols.TextDatatype}, USERNAME {DBSymbols.TextDatatype}, PASSWORT {DBSymbols.TextDatatype}, SSL {DBSymbols.IntegerDatatype} default 0, PORT {DBSymbols.IntegerDatatype} default 0")
        returnValue += CreateTable(cmd, "TCONFIGNMODBUSMASTER", $"ID {DBSymbols.AutoIncText}, SNAME {DBSymbols.TextDatatype} default '', BEZ {DBSymbols.TextDatatype} default '', IP {DBSymbols.TextDatatype} default '', PORT {DBSymbols.IntegerDatatype} default 0, ACTIVE {DBSymbols.IntegerDatatype} default 0, DEFREGDATAFORMAT {DBSymbols.IntegerDatatype} default 1, DEFCROSSREGDATAFORMAT {DBSymbols.IntegerDatatype} default 1, DEFSLAVEID {DBSymbols.IntegerDatatype} default 1, INTERVAL {DBSymbols.IntegerDatatype} default 1000")
        returnValue += CreateTable(cmd, "TCONFIGNMODBUSMASTERREADADDR", $"REFSNAME {DBSymbols.TextDatatype} default '', DK {DBSymbols.TextDatatype} default '', FUNCTYPE {DBSymbols.IntegerDatatype} default 0, REGDATAFORMAT {DBSymbols.IntegerDatatype} default 0, CROSSREGDATAFORMAT {DBSymbols.IntegerDatatype} default 0, SLAVEID {DBSymbols.IntegerDatatype} default 0, DATATYPE {DBSymbols.IntegerDatatype} default 0, STARTADDR {DBSymbols.IntegerDatatype} default 0, POINTS {DBSymbols.IntegerDatatype} default 0, TEILER {DBSymbols.IntegerDatatype} default 1, CYCLESINTERVAL {DBSymbols.IntegerDatatype} default 1")
        returnValue += CreateTable(cmd, "TCONFIGNMODBUSMASTERWRITEADDR", $"REFSNAME {DBSymbols.TextDatatype} default '', DK {DBSymbols.TextDatatype} default '', FUNCTYPE {DBSymbols.IntegerDatatype} default 0, REGDATAFORMAT {DBSymbols.IntegerDatatype} default 0, CROSSREGDATAFORMAT {DBSymbols.IntegerDatatype} default 0, SLAVEID {DBSymbols.IntegerDatatype} default 0, DATATYPE {DBSymbols.IntegerDatatype} default 0, STARTADDR {DBSymbols.IntegerDatatype} default 0, POINTS {DBSymbols.IntegerDatatype} default 0, TEILER {DBSymbols.IntegerDatatype} default 1")
        returnValue += CreateTable(cmd, "TCONFIGNMODBUSSLAVE", $"ID {DBSymbols.AutoIncText}, SNAME {DBSymbols.TextDatatype} default '', BEZ {DBSymbols.TextDatatype} default '', PORT {DBSymbols.IntegerDatatype} default 502, ACTIVE {DBSymbols.IntegerDatatype} default 0, DEFREGDATAFORMAT {DBSymbols.IntegerDatatype} default 1, DEFCROSSREGDATAFORMAT {DBSymbols.IntegerDatatype} default 1, UNITIDS {DBSymbols.TextDatatype} default ''")
        returnValue += CreateTable(cmd, "TCONFIGNMODBUSSLAVEDKADDR", $"REFSNAME {DBSymbols.TextDatatype} default '', DK {DBSymbols.TextDatatype} default '', FUNCTYPE {DBSymbols.IntegerDatatype} default 0, REGDATAFORMAT {DBSymbols.IntegerDatatype} default 0, CROSSREGDATAFORMAT {DBSymbols.IntegerDatatype} default 0, UNITID {DBSymbols.IntegerDatatype} default 0, DATATYPE {DBSymbols.IntegerDatatype} default 0, STARTADDR {DBSymbols.IntegerDatatype} default 0, POINTS {DBSymbols.IntegerDatatype} default 0, TEILER {DBSymbols.IntegerDatatype} default 1")
        returnValue += CreateTable(cmd, "TNEURALNETWORKBASE", $"ID {DBSymbols.AutoIncText}, SNAME {DBSymbols.TextDatatype} default '', BEZ {DBSymbols.TextDatatype} default '', INPUTDK {DBSymbols.TextDatatype} default '', INPUTNEURONS {DBSymbols.TextDatatype} default '', NEURONTYPES {DBSymbols.TextDatatype} default '', HIDDENCOUNT {DBSymbols.IntegerDatatype} default 0, LEARNINGRATE {DBSymbols.NumericDatatype} default 0, MOMENTUM {DBSymbols.NumericDatatype} default 0, EPOCHS {DBSymbols.IntegerDatatype} default 0, WEIGHTS {DBSymbols.BlobDatatype}, STDMEANS {DBSymbols.TextDatatype} default '', STDDEV {DBSymbols.TextDatatype} default '', STDDISTINCT {DBSymbols.TextDatatype} default '', STANDARDIZE {DBSymbols.IntegerDatatype} default 0, ISACTIVE {DBSymbols.IntegerDatatype} default 0, TRAINROWPERCENT {DBSymbols.NumericDatatype} default 0, TRAININTERVAL {DBSymbols.IntegerDatatype} default 0, TRAININTERVALAMOUNT {DBSymbols.IntegerDatatype} default 0, TRAINLASTDATE timestamp")
        returnValue += CreateTable(cmd, "TMELDUNG", $"ID {DBSymbols.AutoIncText}, SNAME {DBSymbols.TextDatatype}, TYP {DBSymbols.IntegerDatatype}, ZIEL {DBSymbols.TextDatatype}, TEXT1 {DBSymbols.TextDatatype}, TEXT2 {DBSymbols.TextDatatype}, TEXT3 {DBSymbols.TextDatatype}, TEXT4 {DBSymbols.TextDatatype}, TEXT5 {DBSymbols.TextDatatype}")
        returnValue += CreateTable(cmd, "TCONFIGOPCCLIENT", $"ID {DBSymbols.AutoIncText}, SNAME {DBSymbols.TextDatatype} default '', BEZ {DBSymbols.TextDatatype} default '', ENDPOINT {DBSymbols.TextDatatype} default '', ACTIVE {DBSymbols.IntegerDatatype} default 0, INTERVAL {DBSymbols.IntegerDatatype} default 1000")
        returnValue += CreateTable(cmd, "TCONFIGOPCCLIENTREADADD", $"ID {DBSymbols.AutoIncText}, REFSNAME {DBSymbols.TextDatatype} default '', DK {DBSymbols.TextDatatype} default '', NODEID {DBSymbols.TextDatatype} default '', TEILER {DBSymbols.IntegerDatatype} default 1")
        returnValue += CreateTable(cmd, "TCONFIGOPCCLIENTWRITEADD", $"ID {DBSymbols.AutoIncText}, REFSNAME {DBSymbols.TextDatatype} default '', DK {DBSymbols.TextDatatype} default '', NODEID {DBSymbols.TextDatatype} default '', TEILER {DBSymbols.IntegerDatatype} default 1")
        returnValue += CreateTable(cmd, "TREGEL", $"ID {DBSymbols.AutoIncText}, SNAME {DBSymbols.TextDatatype}, BOPERATOR {DBSymbols.TextDatatype}, TTARGETDATAKONFIG {DBSymbols.TextDatatype}, TTYP {DBSymbols.IntegerDatatype}, TVALUE {DBSymbols.TextDatatype}, FTARGETDATAKONFIG {DBSymbols.TextDatatype}, FTYP {DBSymbols.IntegerDatatype}, FVALUE {DBSymbols.TextDatatype}, ISTAKTIV {DBSymbols.IntegerDatatype} default 0, TRIGGERALWAYS {DBSymbols.IntegerDatatype} default 0")
        returnValue += CreateTable(cmd, "TREGELDETAIL", $"ID {DBSymbols.AutoIncText}, REFSNAME {DBSymbols.TextDatatype}, OPERATOR {DBSymbols.TextDatatype}, REFDATAKONFIG {DBSymbols.TextDatatype}, CTYP {DBSymbols.IntegerDatatype}, CVALUE {DBSymbols.TextDatatype}")
        returnValue += CreateTable(cmd, "TREGELERG", $"ID {DBSymbols.AutoIncText}, REFSNAME {DBSymbols.TextDatatype}, ERGTYP {DBSymbols.IntegerDatatype} default 0, REGTYP {DBSymbols.IntegerDatatype} default 0, ERGVALUE {DBSymbols.TextDatatype}, TARGETDATAKONFIG {DBSymbols.TextDatatype}, POS {DBSymbols.IntegerDatatype} default 0")
        returnValue += CreateTable(cmd, "TS7BASE", $"ID {DBSymbols.AutoIncText}, SNAME {DBSymbols.TextDatatype}, IP {DBSymbols.TextDatatype}, RACK {DBSymbols.IntegerDatatype} default 0, SLOT {DBSymbols.IntegerDatatype} default 0, READINTERVAL {DBSymbols.IntegerDatatype} default 0, ISTAKTIV {DBSymbols.IntegerDatatype} default 0")
        returnValue += CreateTable(cmd, "TS7READBASE", $"ID {DBSymbols.AutoIncText}, REFSNAME {DBSymbols.TextDatatype}, DBNUMBER {DBSymbols.IntegerDatatype} default 0, BUFFERSIZE {DBSymbols.IntegerDatatype} default 0, ISTAKTIV {DBSymbols.IntegerDatatype} default 0")
        returnValue += CreateTable(cmd, "TS7READCONFIGS", $"ID {DBSymbols.AutoIncText}, REFSNAME {DBSymbols.TextDatatype}, REFDBNUMBER {DBSymbols.IntegerDatatype} default 0, MPOSITION {DBSymbols.IntegerDatatype} default 0, BITPOSITION {DBSymbols.IntegerDatatype} default 0, TYP {DBSymbols.IntegerDatatype} default 0, REFDK {DBSymbols.TextDatatype}, ISTAKTIV {DBSymbols.IntegerDatatype} default 0")
        returnValue += CreateTable(cmd, "TS7WRITECONFIGS", $"ID {DBSymbols.AutoIncText}, REFSNAME {DBSymbols.TextDatatype}, REFDK {DBSymbols.TextDatatype}, DBNUMBER {DBSymbols.IntegerDatatype} default 0, MPOSITION {DBSymbols.IntegerDatatype} default 0, BITPOSITION {DBSymbols.IntegerDatatype} default 0, TYP {DBSymbols.IntegerDatatype} default 0, ISTAKTIV {DBSymbols.IntegerDatatype} default 0")
        returnValue += CreateTable(cmd, "TCONFIGSNMP", $"ID {DBSymbols.AutoIncText}, SNAME {DBSymbols.TextDatatype} default '', BEZ {DBSymbols.TextDatatype} default '', IP {DBSymbols.TextDatatype} default '', PORT {DBSymbols.IntegerDatatype} default 161, COMMUNITY {DBSymbols.TextDatatype} default '', VERSION {DBSymbols.TextDatatype} default 'V1', ACTIVE {DBSymbols.IntegerDatatype} default 0, INTERVAL {DBSymbols.IntegerDatatype} default 1000, TIMEOUT {DBSymbols.IntegerDatatype} default 5000")
        returnValue += CreateTable(cmd, "TCONFIGSNMPREADADDR", $"ID {DBSymbols.AutoIncText}, REFSNAME {DBSymbols.TextDatatype} default '', DK {DBSymbols.TextDatatype} default '', OID {DBSymbols.TextDatatype} default '', CYCLESINTERVAL {DBSymbols.IntegerDatatype} default 1, TEILER {DBSymbols.IntegerDatatype} default 1, TIMEOUT {DBSymbols.IntegerDatatype} default 0")
        returnValue += CreateTable(cmd, "TCONFIGSNMPWRITEADDR", $"ID {DBSymbols.AutoIncText}, REFSNAME {DBSymbols.TextDatatype} default '', DK {DBSymbols.TextDatatype} default '', OID {DBSymbols.TextDatatype} default '', TEILER {DBSymbols.IntegerDatatype} default 1")
        returnValue += CreateTable(cmd, "TWWWSCHEMA", $"ID {DBSymbols.AutoIncText}, SNAME {DBSymbols.TextDatatype}, BEZ {DBSymbols.TextDatatype}, BHTML {DBSymbols.BlobDatatype}")
        returnValue += CreateTable(cmd, "TSCHEMA", $"ID {DBSymbols.AutoIncText}, BEZ {DBSymbols.TextDatatype}, SNAME {DBSymbols.TextDatatype}, BXAML {DBSymbols.BlobDatatype}")
        returnValue += CreateTable(cmd, "TUDPRECEIVE", $"ID {DBSymbols.AutoIncText}, SNAME {DBSymbols.TextDatatype} default '', PORT {DBSymbols.IntegerDatatype} default 0, IP {DBSymbols.TextDatatype} default '255.255.255.255', REFSNAME {DBSymbols.TextDatatype} default '', CRYPT {DBSymbols.IntegerDatatype} default 0, AKTIV {DBSymbols.IntegerDatatype} default 1")
        returnValue += CreateTable(cmd, "TUSER", $"ID {DBSymbols.AutoIncText}, BENUTZERNAME {DBSymbols.TextDatatype}, PASSWORT {DBSymbols.TextDatatype}, STARTUPSCHEMA {DBSymbols.TextDatatype}, RIGHTCONFIG {DBSymbols.IntegerDatatype} default 0, RIGHTUSER {DBSymbols.IntegerDatatype} default 0, RIGHTREGELN {DBSymbols.IntegerDatatype} default 0, RIGHTXAML {DBSymbols.IntegerDatatype} default 0, RIGHTDK {DBSymbols.IntegerDatatype} default 0, RIGHTCALC {DBSymbols.IntegerDatatype} default 0, USERXAMLTAG {DBSymbols.TextDatatype}, PasswortHash varbinary(256), HashSalt varbinary(256), HashIterations {DBSymbols.IntegerDatatype}")
        ' The XNSystem table name is looked up by connection type rather than written out. It is
        ' the fiftieth and last table counted toward nTableCount.
        returnValue += CreateTable(cmd, SIMON.TableNames.getXNSystemNameByConnType(DBConnectionType.Config), $"ID {DBSymbols.AutoIncText}, BEZ {DBSymbols.TextDatatype}, WERTNR {DBSymbols.IntegerDatatype}, WERTTEXT {DBSymbols.BlobDatatype}")

        Return returnValue
    End Function

    ''' <summary>
    ''' Creates the four value tables and the history XNSystem table. Each call passes
    ''' DBConnectionType.History explicitly; without it the Config default would apply, so a
    ''' reconnect or the existence check inside CreateTable would target the config database.
    ''' </summary>
    Private Function CreateHistoryTables(cmd As SqliteCommand) As Integer
        Dim returnValue As Integer = 0

        ' The composite primary key allows only one row per REFID and DATUM; a second insert for
        ' the same pair fails with a constraint error.
        returnValue += CreateTable(cmd, "TDATAWERTEBOOL", $"REFID {DBSymbols.IntegerDatatype} not null, WERT {DBSymbols.IntegerDatatype}, DATUM {DBSymbols.DateTimeDatatype}, PRIMARY KEY (REFID, DATUM)", DBConnectionType.History)
        returnValue += CreateTable(cmd, "TDATAWERTEINT", $"REFID {DBSymbols.IntegerDatatype} not null, WERT {DBSymbols.IntegerDatatype}, DATUM {DBSymbols.DateTimeDatatype}, PRIMARY KEY (REFID, DATUM)", DBConnectionType.History)
        returnValue += CreateTable(cmd, "TDATAWERTENUMERIC", $"REFID {DBSymbols.IntegerDatatype} not null, WERT {DBSymbols.NumericDatatype}, DATUM {DBSymbols.DateTimeDatatype}, PRIMARY KEY (REFID, DATUM)", DBConnectionType.History)
        returnValue += CreateTable(cmd, "TDATAWERTETEXT", $"REFID {DBSymbols.IntegerDatatype} not null, WERT {DBSymbols.TextDatatype}, DATUM {DBSymbols.DateTimeDatatype}, PRIMARY KEY (REFID, DATUM)", DBConnectionType.History)
        returnValue += CreateTable(cmd, SIMON.TableNames.getXNSystemNameByConnType(DBConnectionType.History), $"ID {DBSymbols.AutoIncText}, BEZ {DBSymbols.TextDatatype}, WERTNR {DBSymbols.IntegerDatatype}, WERTTEXT {DBSymbols.BlobDatatype}", DBConnectionType.History)

        Return returnValue
    End Function

    ''' <summary>
    ''' Returns 0 when sqlite_master lists a matching table and -1 when none matches or the query
    ''' throws. Callers must therefore compare against 0 rather than read the result as a count or
    ''' Boolean.
    ''' </summary>
    Public Function DoesTableExist(tableName As String, conntype As DBConnectionType) As Integer Implements ISqliteTableService.DoesTableExist
        Dim reader As SqliteDataReader = Nothing
        Dim cmd = New SqliteCommand
        ' LIKE compares ASCII letters case-insensitively and treats _ and % in the bound name as
        ' pattern characters, so 'tuser' matches TUSER. The name is bound as a parameter rather
        ' than spliced into the text.
        Dim sql = "SELECT name FROM sqlite_master WHERE type='table' AND name like @tablename"
        Try
            cmd.Connection = _ConnectionService.GetNewSqliteConnection(conntype, True)
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@tablename", tableName)
            reader = cmd.ExecuteReader()
            ' Only the first row is read; one matching row is enough to report the table as
            ' present.
            Return If(reader.Read(), 0, -1)
        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ' The reader is still Nothing here when ExecuteReader was never reached.
            _ConnectionService.ReleaseDbObjects(cmd.Connection, cmd, reader)
        End Try
    End Function

    ''' <returns>
    ''' <para>1 if the table exists after creation</para>
    ''' <para>0 if the table could not be found afterwards</para>
    ''' <para>-1 on error</para>
    ''' </returns>
    Public Function CreateTable(ByVal tableName As String, ByVal data As String, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements ISqliteTableService.CreateTable
        ' Wraps a new command that has no connection yet and delegates to the other overload,
        ' whose ConnectionIsUsable check decides whether to attach a connection for ConnType.
        Return CreateTable(New SqliteCommand, tableName, data, ConnType)
    End Function
    ''' <summary>
    ''' Reuses the command's connection when ConnectionIsUsable allows, otherwise opens one for
    ''' ConnType. After the statement, it judges success by a separate existence check rather than
    ''' by the ExecuteNonQuery return value.
    ''' </summary>
    Public Function CreateTable(cmd As IDbCommand, tableName As String, data As String, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements ISqliteTableService.CreateTable
        Try
            If Not cmd.ConnectionIsUsable Then
                cmd.Connection = _ConnectionService.GetNewSqliteConnection(ConnType, True)
            End If

            ' tableName and data are placed into the SQL text verbatim, with data being the whole
            ' column list. For example, ("TMAILING", "ID ..., SNAME ...") yields CREATE TABLE IF
            ' NOT EXISTS TMAILING (ID ..., SNAME ...).
            cmd.CommandText = $"CREATE TABLE IF NOT EXISTS {tableName} ({data})"
            cmd.ExecuteNonQuery()
            ' DoesTableExist runs on its own connection. Its 0 (found) maps to 1 and its -1
            ' (absent or lookup failed) maps to 0.
            Return If(DoesTableExist(tableName, ConnType) <> 0, 0, 1)
        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ' Releases only the connection, not the command. A command supplied by
            ' CreateConfigTables or CreateHistoryTables can be passed again, and the next call
            ' re-checks ConnectionIsUsable before use.
            _ConnectionService.ReleaseDbObjects(cmd.Connection)
        End Try

    End Function

    ''' <summary>
    ''' Deletes a table if exists.
    ''' </summary>
    ''' <param name="tableName"></param>
    ''' <returns>
    ''' <para>1 on success</para>
    ''' <para>0 on failure</para>
    ''' <para>-1 on error</para>
    ''' </returns>
    Public Function DropTable(tableName As String, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements ISqliteTableService.DropTable
        ' Same pattern as CreateTable: a new command whose connection is settled by the other
        ' overload's ConnectionIsUsable check.
        Return DropTable(New SqliteCommand, tableName, ConnType)
    End Function
    ''' <summary>
    ''' Drops the table on the existing or newly obtained connection, then confirms it is gone. DROP
    ''' TABLE is issued without IF EXISTS, so a missing table raises an error that is logged and
    ''' returned as -1.
    ''' </summary>
    Public Function DropTable(cmd As IDbCommand, tableName As String, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements ISqliteTableService.DropTable
        Try
            If Not cmd.ConnectionIsUsable Then
                cmd.Connection = _ConnectionService.GetNewSqliteConnection(ConnType, True)
            End If

            cmd.CommandText = $"DROP TABLE {tableName}"
            cmd.ExecuteNonQuery()
            ' DoesTableExist returns -1 both for an absent table and for a failed lookup, and
            ' either case maps to 1 here. 0 means the table is still listed.
            Return If(-1 = DoesTableExist(tableName, ConnType), 1, 0)
        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            _ConnectionService.ReleaseDbObjects(cmd.Connection)
        End Try
    End Function

    ''' <summary>
    ''' Add column to a table.
    ''' </summary>
    ''' <param name="tablename"></param>
    ''' <param name="columnname"></param>
    ''' <param name="columnProperties"></param>
    ''' <returns>
    ''' <para>1 on success</para>
    ''' <para>0 on failure</para>
    ''' <para>-999 on exception</para>
    ''' </returns>
    Public Function AddColumn(tablename As String, columnname As String, columnProperties As String, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements ISqliteTableService.AddColumn
        Dim cmd As New SqliteCommand
        ' columnProperties follows the column name verbatim. For example, ("TUSER", "EMAIL", "TEXT
        ' default ''") gives ALTER TABLE TUSER ADD COLUMN EMAIL TEXT default ''. Adding a column
        ' that already exists makes SQLite raise an error, which returns -999.
        Dim strSQL = String.Format("ALTER TABLE {0} ADD COLUMN {1} {2}", tablename, columnname, columnProperties)
        Try
            cmd.CommandText = strSQL
            cmd.Connection = _ConnectionService.GetNewSqliteConnection(ConnType, True)
            cmd.ExecuteNonQuery()
            ' Confirmed through GetColumnNamesForTable on another connection with case-insensitive
            ' matching, so differing case in columnname still counts as found.
            Return If(DoesColumnForTableExist(tablename, columnname, ConnType), 1, 0)
        Catch ex As Exception
            LogError(ex)
            Return -999
        Finally
            _ConnectionService.ReleaseDbObjects(cmd.Connection, cmd)
        End Try
    End Function

    ''' <returns>
    ''' <see cref="DBReturnCodes"/>
    ''' </returns>
    Public Function DropColumn(ByVal tablename As String, ByVal columnname As String, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements ISqliteTableService.DropColumn
        Dim reader As SqliteDataReader = Nothing
        Dim cmd = New SqliteCommand
        ' SQLite refuses to drop a column that belongs to a primary key, a unique constraint or an
        ' index, such as SNAME in TDATAKONFIG, which is UNIQUE and indexed. Such a refusal is
        ' logged and returns -999.
        Dim strSQL = String.Format("ALTER TABLE {0} DROP COLUMN {1}", tablename, columnname)

        Try
            cmd.CommandText = strSQL
            cmd.Connection = _ConnectionService.GetNewSqliteConnection(ConnType, True)
            cmd.ExecuteNonQuery()
            ' The inverse of AddColumn's check: 1 when the column is no longer listed, 0 when it
            ' still is.
            Return If(DoesColumnForTableExist(tablename, columnname, ConnType), 0, 1)
        Catch ex As Exception
            LogError(ex)
            Return -999
        Finally
            _ConnectionService.ReleaseDbObjects(cmd.Connection, cmd, reader)
        End Try
    End Function

    ''' <summary>
    ''' Renames a sqlite table column (SqLite does not support renaming of columns on its own)
    ''' </summary>
    ''' <param name="tableName">Name of the table that contains the column</param>
    ''' <param name="oldColumnName">Current name of column that will become the old</param>
    ''' <param name="newColumnName">New name of column</param>
    ''' <param name="columnSettings">New column settings e.g. "INTEGER"</param>
    ''' <returns>0 on success, -1 on error</returns>
    Public Function RenameColumn(tableName As String, oldColumnName As String, newColumnName As String, columnSettings As String, connectionType As DBConnectionType) As Integer Implements ISqliteTableService.RenameColumn
        ' Emulates a rename in steps: add the new column, copy every row's old value into it, drop
        ' the old column, then check both names. Returns 0 when the old name is gone and the new
        ' one present, -1 otherwise, and -99 after a logged exception.
        Dim cmd = New SqliteCommand
        Dim strSql1 = String.Format("ALTER TABLE {0} ADD {1} {2}", tableName, newColumnName, columnSettings)
        ' The old name is double-quoted, which SQLite reads as a column identifier, so each row's
        ' own value is copied. With no WHERE clause every row is updated; for example,
        ' ("TMAILING", "SSL", "USESSL", "INTEGER default 0") fills USESSL from SSL in all rows.
        Dim strSql2 = String.Format("UPDATE {0} SET {1} = ""{2}""", tableName, newColumnName, oldColumnName)

        Try
            ' The ADD and UPDATE share this one connection, while DropColumn and the two column
            ' checks open connections of their own.
            cmd.Connection = _ConnectionService.GetNewSqliteConnection(connectionType, True)
            cmd.CommandText = strSql1
            cmd.ExecuteNonQuery()

            cmd.CommandText = strSql2
            cmd.ExecuteNonQuery()

            ' Its return code is not used. The two checks below decide the result, so a refused
            ' drop shows up as -1 because the old column is still listed.
            DropColumn(tableName, oldColumnName, connectionType)

            Dim oldColumnGone = Not DoesColumnForTableExist(tableName, oldColumnName, connectionType)
            Dim newColumnFound = DoesColumnForTableExist(tableName, newColumnName, connectionType)
            Return If(oldColumnGone AndAlso newColumnFound, 0, -1)
        Catch ex As Exception
            LogError(ex)
        Finally
            _ConnectionService.ReleaseDbObjects(cmd.Connection, cmd)
        End Try

        ' Reached only after the Catch, because the Try returns on every path that completes
        ' normally.
        Return -99
    End Function

    ''' <summary>
    ''' Matches case-insensitively against GetColumnNamesForTable. A missing table and a failed
    ''' lookup both produce an empty list and thus False, as does an exception here.
    ''' </summary>
    Public Function DoesColumnForTableExist(tableName As String, columnName As String, connectionType As DBConnectionType) As Boolean Implements ISqliteTableService.DoesColumnForTableExist
        Try
            Dim colNames = GetColumnNamesForTable(tableName, connectionType)

            If (colNames.Count = 0) Then Return False

            Return colNames.Any(Function(x) x.Equals(columnName, StringComparison.InvariantCultureIgnoreCase))
        Catch ex As Exception
            LogError(ex)
        End Try
        Return False
    End Function

    Public Function GetColumnNamesForTable(tableName As String, connectionType As DBConnectionType) As List(Of String) Implements ISqliteTableService.GetColumnNamesForTable
        Dim result As New List(Of String)
        Dim cmd = New SqliteCommand
        Dim reader As SqliteDataReader = Nothing
        Try
            cmd.Connection = _ConnectionService.GetNewSqliteConnection(connectionType, True)
            ' &= appends to the new command's empty text, so the command holds exactly this query.
            cmd.CommandText &= "select name from pragma_table_info(@tablename)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@tablename", tableName)
            reader = cmd.ExecuteReader()

            While reader.Read
                Dim colName As String = ""
                If Not IsDBNull(reader.Item("name")) Then
                    colName = reader.Item("name")
                End If

                If (String.IsNullOrWhiteSpace(colName)) Then Continue While

                result.Add(colName.Trim)
            End While
        Catch ex As Exception
            ' After an exception, the names collected before the failure are still returned,
            ' possibly none.
            LogError(ex)
        Finally
            _ConnectionService.ReleaseDbObjects(cmd.Connection, cmd, reader)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Truncates content of a table
    ''' </summary>
    ''' <param name="tableName">Name of the table to truncate</param>
    ''' <returns>True if truncated, False if the table does not exist or in exception case.</returns>
    Public Function TruncateTable(tableName As String, connectionType As DBConnectionType) As Boolean Implements ISqliteTableService.TruncateTable
        Try
            ' The existence check comes first so that a missing table returns False instead of
            ' reaching the delete; a result of 0 from DoesTableExist means found.
            If DoesTableExist(tableName, connectionType) <> 0 Then
                Return False
            End If

            ' True is returned once this call completes without throwing; the value it returns is
            ' not examined.
            _QueryService.DeleteAllFromTable(tableName, connectionType)
            Return True
        Catch ex As Exception
            LogInfo($"Failed to truncate table {tableName}")
            LogError(ex)
        End Try
        Return False
    End Function

    Public Function TruncateAllTables(connectionType As DBConnectionType) As Boolean Implements ISqliteTableService.TruncateAllTables
        ' The list comes from TableNames for this connection type, not from the database itself.
        ' An exception from this lookup occurs before the Try and reaches the caller.
        Dim tableNames As List(Of String) = SIMON.TableNames.GetTableNames(connectionType, True).ToList()
        LogInfo($"Truncating tables ({tableNames.Count}): {String.Join(", ", tableNames)}")
        Dim success = True
        Dim truncatedTables = 0
        Try
            ' A failed table does not stop the loop. For example, five names with one missing give
            ' success False and the log line "Truncated 4 tables".
            For Each table In tableNames
                Dim result = TruncateTable(table, connectionType)
                If Not result Then
                    success = False
                Else
                    truncatedTables += 1
                End If
            Next

        Catch ex As Exception
            LogError(ex)
        End Try
        LogInfo($"Truncated {truncatedTables} tables")

        ' True only when every listed table was truncated. An empty list gives True with a logged
        ' count of 0.
        Return success
    End Function

End Class
