' Builds the SQLite schema for two separate databases and checks whether a table exists in either
' one. CreateConfigTables and CreateHistoryTables each make a fixed series of CreateTable calls
' against the caller's command, adding up the integer each call returns, and tag every call with
' the DBConnectionType of the database it belongs to. Column type names come from shared
' properties such as TextDatatype, IntegerDatatype and AutoIncText, which are interpolated into
' each column list, so the type mapping is set in one place rather than per table. DoesTableExist
' is independent of the creation path: it opens its own connection for the requested database,
' queries sqlite_master, and always hands the connection, command and reader back to
' ReleaseSqliteObjects.
Imports System.Data.Common
Imports Microsoft.Data.Sqlite
Imports GarroDor.DB
Imports SiMon_Classes
Imports SiMon_Common

Partial Public Class SQLDBHandlingSQLite
    Inherits SIMON.SQLDBHandlingBase

#Region "create tables"
    ''' <summary>
    ''' Creates every configuration table in turn with the same command object. The result is the
    ''' plain sum of the CreateTable return values, so it does not record which table produced which
    ''' value. A caller that needs per-table outcomes has to check the tables afterwards, for
    ''' example with DoesTableExist.
    ''' </summary>
    Private Function CreateConfigTables(cmd As SqliteCommand) As Integer
        ' Accumulator for the summed CreateTable results; it starts at zero so an empty run would
        ' return zero.
        Dim rc As Integer = 0
        rc += CreateTable(cmd, "TCONFIGAPICLASS", $"ID {AutoIncText}, SNAME {TextDatatype} not null, CLASS_BODY {BlobDatatype}", DBConnectionType.Config)
        rc += CreateTable(cmd, "TCONFIGAPIMETHOD", $"ID {AutoIncText}, SNAME {TextDatatype} not null, RETURNVALUETYPE {TextDatatype} default 'object' not null, METHOD_BODY {BlobDatatype}, IS_ACTIVE {IntegerDatatype} default 0, minversion {IntegerDatatype}, maxversion {IntegerDatatype}", DBConnectionType.Config)
        ' DEVICE is the primary key here, so the table holds at most one BACnet property row per
        ' device value, and a second insert with the same DEVICE is rejected by SQLite.
        rc += CreateTable(cmd, "TCONFIGBACNETPROP", $"DEVICE {TextDatatype} {PrimaryKey}, INSTANCE {TextDatatype} default '', REFDK {TextDatatype} default '', IP {TextDatatype} default '', INTERVAL {IntegerDatatype} default 0", DBConnectionType.Config)
        ' REFDK is the primary key, which allows only one BACnet server mapping per REFDK value.
        rc += CreateTable(cmd, "TCONFIGBACNETSERVERPROP", $"REFDK {TextDatatype} {PrimaryKey}, BACnetKey {TextDatatype}, BACnetType {IntegerDatatype} default 0", DBConnectionType.Config)
        ' The PORT default of 47808 is the standard BACnet/IP UDP port. It applies only when an
        ' insert leaves PORT out.
        rc += CreateTable(cmd, "TCONFIGBACNETTRANSPORT", $"SNAME {TextDatatype} {PrimaryKey}, PORT {IntegerDatatype} default 47808, TRANSPORTTYP {IntegerDatatype} default 0", DBConnectionType.Config)
        ' The read table has an INTERVAL column with a default of 1000, while the matching write
        ' table on the next line has none. Code shared between the two must not assume that column
        ' exists in both.
        rc += CreateTable(cmd, "TCONFIGBECKHOFFR", $"ID {AutoIncText}, PORT {IntegerDatatype} default 0, IGRP {TextDatatype} default '', IOFFS {TextDatatype} default '', BTYPE {TextDatatype}, DEZIMALEN {IntegerDatatype} default 0, INTERVAL {IntegerDatatype} default 1000, REFSNAME {TextDatatype} default '', AKTIV {IntegerDatatype} default 0", DBConnectionType.Config)
        rc += CreateTable(cmd, "TCONFIGBECKHOFFW", $"ID {AutoIncText}, PORT {IntegerDatatype} default 0, IGRP {TextDatatype} default '', IOFFS {TextDatatype} default '', BTYPE {TextDatatype}, DEZIMALEN {IntegerDatatype} default 0, REFSNAME {TextDatatype} default '', AKTIV {IntegerDatatype} default 0", DBConnectionType.Config)
        rc += CreateTable(cmd, "TCONFIGCMICGIDATA", $"ID {AutoIncText}, DIVTAG {TextDatatype} not null, REFSNAME {TextDatatype} default ''", DBConnectionType.Config)
        rc += CreateTable(cmd, "TCONFIGCMICGINET", $"ID {AutoIncText}, BEZ {TextDatatype} Not null, IP {TextDatatype}, CGI {TextDatatype}, USERNAME {TextDatatype}, PASS {TextDatatype}, INTERVAL {IntegerDatatype}", DBConnectionType.Config)
        ' ANALOG_DIGITAL is declared with the literal type char(1) instead of one of the shared
        ' datatype properties, so changing those properties does not change this column.
        rc += CreateTable(cmd, "TCONFIGUDPCMIREAD", $"ID {AutoIncText}, IP {TextDatatype}, KNOTEN {IntegerDatatype}, PDO {IntegerDatatype}, ANALOG_DIGITAL char(1), REFSNAME {TextDatatype} default ''", DBConnectionType.Config)
        rc += CreateTable(cmd, "TCONFIGUDPCMIWRITE", $"ID {AutoIncText}, IP {TextDatatype}, KNOTEN {IntegerDatatype}, PDO {IntegerDatatype}, ANALOG_DIGITAL char(1), RAW {IntegerDatatype} default 0, RAW_VALUE {NumericDatatype}, AKTIV {IntegerDatatype} default 0, REFSNAME {TextDatatype} default ''", DBConnectionType.Config)
        ' SNAME is UNIQUE and also has a default. Two inserts that both omit SNAME would both
        ' receive the same default and collide on the constraint, so every row should be given its
        ' own SNAME.
        rc += CreateTable(cmd, "TDATAKONFIG", $"ID {AutoIncText}, BEZ {TextDatatype}, DEZIMALEN {IntegerDatatype}, EINHEIT {TextDatatype}, VALUETYP {IntegerDatatype}, LASTVALUENUMERIC {NumericDatatype}, LASTVALUEBOOL {BooleanDatatype}, LASTVALUEINT {IntegerDatatype}, LASTVALUETEXT {TextDatatype}, LASTVALUEUPDATE {DateTimeDatatype}, TIMEPERIOD {IntegerDatatype} default 0, SNAME {TextDatatype} UNIQUE default '', HISTORY {IntegerDatatype} default 0, FILTEROUT {IntegerDatatype} default 0, ONLYONCHANGE {IntegerDatatype}, TIME2CHANGE {IntegerDatatype}, ONLYONCHANGELEVEL {NumericDatatype}, MINVALUE {NumericDatatype} default 0, MAXVALUE {NumericDatatype} default 0, VALUECHANGERANGE {NumericDatatype} default 0, VALUECHANGETIMERANGE {IntegerDatatype} default 0, IGNOREVALUES {TextDatatype}, ROUTERTARGETNETWORK {TextDatatype}, MAXHISTORYCOUNT {IntegerDatatype} default 0, REVISIONSSICHER {IntegerDatatype} default 0, TIMEPERIODHISTORY {IntegerDatatype} default 0, FALLBACKWERT {NumericDatatype} default 0, FALLBACKZEIT {IntegerDatatype} default 0, INITWERTVERWENDEN {IntegerDatatype} default 0, INITWERT {NumericDatatype} default 0", DBConnectionType.Config)
        ' This table has no ID and no declared key, so nothing stops several rows with the same
        ' SNAME. Lookups by SNAME may therefore return more than one row.
        rc += CreateTable(cmd, "TDATAKONFIGBLOB", $"SNAME {TextDatatype} default '', LASTVALUE {BlobDatatype}", DBConnectionType.Config)
        rc += CreateTable(cmd, "TEXPORT", $"ID {AutoIncText}, SNAME {TextDatatype}, VON {TextDatatype}, BIS {TextDatatype}, PFAD {TextDatatype}, FILENAME {TextDatatype}, SINGLEFILE {IntegerDatatype}, VORLAGE {BlobDatatype}, DATEITYP {TextDatatype} default '', EXPORTTYP {IntegerDatatype} default 0", DBConnectionType.Config)
        rc += CreateTable(cmd, "TEXPORTDATAKONFIGS", $"ID {AutoIncText}, SNAME {TextDatatype}, REFEXPORT {TextDatatype}", DBConnectionType.Config)
        rc += CreateTable(cmd, "TFILTERIN", $"ID {AutoIncText}, SOURCESIMON {TextDatatype}, SOURCESNAME {TextDatatype}, ZIELSNAME {TextDatatype}", DBConnectionType.Config)
        rc += CreateTable(cmd, "TFORMEL", $"ID {AutoIncText}, SNAME {TextDatatype}, BEZ {TextDatatype}, FORMEL {TextDatatype}, ZIELSNAME {TextDatatype}, ISTAKTIV {IntegerDatatype} default 0", DBConnectionType.Config)
        ' The column names are lower case here, but SQLite treats identifiers case-insensitively,
        ' so queries may spell them either way.
        rc += CreateTable(cmd, "TBILDER", $"ID {AutoIncText}, pfad {TextDatatype}, orgname {TextDatatype} default NULL, binary {BlobDatatype} default NULL", DBConnectionType.Config)
        ' The PORT default of 3671 is the standard KNXnet/IP port. This table has no ID or key, so
        ' SNAME is not enforced unique.
        rc += CreateTable(cmd, "TCONFIGKNXNET", $"SNAME {TextDatatype} default '', IP {TextDatatype} default '', PORT {IntegerDatatype} default 3671, IPTYP {IntegerDatatype} default 0, INTERVAL {IntegerDatatype} default 0", DBConnectionType.Config)
        ' The table-level unique (REFNET, REFDK) allows one read mapping per network and REFDK
        ' pair. For example, a second row with REFNET 'A' and REFDK 'X' fails even if ADDRESS
        ' differs, while 'B' and 'X' is accepted.
        rc += CreateTable(cmd, "TCONFIGKNXR", $"ID {AutoIncText}, REFNET {TextDatatype} default '', ADDRESS {TextDatatype} default '', KNXTYP {TextDatatype} default '', REFDK {TextDatatype} default '', DOREQUEST {IntegerDatatype} default 0, unique (REFNET, REFDK)", DBConnectionType.Config)
        ' This is the same pair constraint as the read table, applied separately to write
        ' mappings. The same REFNET and REFDK pair may therefore appear once in each table.
        rc += CreateTable(cmd, "TCONFIGKNXW", $"ID {AutoIncText}, REFNET {TextDatatype} default '', ADDRESS {TextDatatype} default '', KNXTYP {TextDatatype} default '', REFDK {TextDatatype} default '', unique (REFNET, REFDK)", DBConnectionType.Config)
        rc += CreateTable(cmd, "TLASTGANG", $"ID {AutoIncText}, SNAME {TextDatatype} default '', REFSNAME {TextDatatype} default '', BEZ {TextDatatype} default '', CALCULATIONS {BlobDatatype}, LASTVALUEUPDATE {DateTimeDatatype}, CALCINTERVALBEGIN {DateTimeDatatype}, CALCINTERVALEND {DateTimeDatatype}, CALCMODE {IntegerDatatype} default 0, AUTOCALC {IntegerDatatype} default 0", DBConnectionType.Config)
        ' The column list is long but regular: 10 parameter names, 10 numeric, 10 integer and 25
        ' string parameters, together with the macro text and its template reference. Code that
        ' maps parameters by index must keep these counts.
        rc += CreateTable(cmd, "TMACROS", $"ID {AutoIncText}, SNAME {TextDatatype}, REFMACROVORLAGE {TextDatatype}, ISTAKTIV {IntegerDatatype}, MACROTEXT {BlobDatatype}, PARAMNAME01 {TextDatatype}, PARAMNAME02 {TextDatatype}, PARAMNAME03 {TextDatatype}, PARAMNAME04 {TextDatatype}, PARAMNAME05 {TextDatatype}, PARAMNAME06 {TextDatatype}, PARAMNAME07 {TextDatatype}, PARAMNAME08 {TextDatatype}, PARAMNAME09 {TextDatatype}, PARAMNAME10 {TextDatatype}, NUMERICPARAM01 {NumericDatatype}, NUMERICPARAM02 {NumericDatatype}, NUMERICPARAM03 {NumericDatatype}, NUMERICPARAM04 {NumericDatatype}, NUMERICPARAM05 {NumericDatatype}, NUMERICPARAM06 {NumericDatatype}, NUMERICPARAM07 {NumericDatatype}, NUMERICPARAM08 {NumericDatatype}, NUMERICPARAM09 {NumericDatatype}, NUMERICPARAM10 {NumericDatatype}, INTPARAM01 {IntegerDatatype}, INTPARAM02 {IntegerDatatype}, INTPARAM03 {IntegerDatatype}, INTPARAM04 {IntegerDatatype}, INTPARAM05 {IntegerDatatype}, INTPARAM06 {IntegerDatatype}, INTPARAM07 {IntegerDatatype}, INTPARAM08 {IntegerDatatype}, INTPARAM09 {IntegerDatatype}, INTPARAM10 {IntegerDatatype}, STRINGPARAM01 {TextDatatype}, STRINGPARAM02 {TextDatatype}, STRINGPARAM03 {TextDatatype}, STRINGPARAM04 {TextDatatype}, STRINGPARAM05 {TextDatatype}, STRINGPARAM06 {TextDatatype}, STRINGPARAM07 {TextDatatype}, STRINGPARAM08 {TextDatatype}, STRINGPARAM09 {TextDatatype}, STRINGPARAM10 {TextDatatype}, STRINGPARAM11 {TextDatatype}, STRINGPARAM12 {TextDatatype}, STRINGPARAM13 {TextDatatype}, STRINGPARAM14 {TextDatatype}, STRINGPARAM15 {TextDatatype}, STRINGPARAM16 {TextDatatype}, STRINGPARAM17 {TextDatatype}, STRINGPARAM18 {TextDatatype}, STRINGPARAM19 {TextDatatype}, STRINGPARAM20 {TextDatatype}, STRINGPARAM21 {TextDatatype}, STRINGPARAM22 {TextDatatype}, STRINGPARAM23 {TextDatatype}, STRINGPARAM24 {TextDatatype}, STRINGPARAM25 {TextDatatype}", DBConnectionType.Config)
        ' Templates carry the same 10 PARAMNAME columns as TMACROS, which lets names be copied one
        ' to one from a template to a macro. They have no typed parameter value columns.
        rc += CreateTable(cmd, "TMACROVORLAGEN", $"ID {AutoIncText}, SNAME {TextDatatype}, MACROTEXT {BlobDatatype}, MACROXAML {BlobDatatype}, PARAMNAME01 {TextDatatype}, PARAMNAME02 {TextDatatype}, PARAMNAME03 {TextDatatype}, PARAMNAME04 {TextDatatype}, PARAMNAME05 {TextDatatype}, PARAMNAME06 {TextDatatype}, PARAMNAME07 {TextDatatype}, PARAMNAME08 {TextDatatype}, PARAMNAME09 {TextDatatype}, PARAMNAME10 {TextDatatype}", DBConnectionType.Config)
        rc += CreateTable(cmd, "TMAILING", $"ID {AutoIncText}, SNAME {TextDatatype}, SERVER {TextDatatype}, USERNAME {TextDatatype}, PASSWORT {TextDatatype}, SSL {IntegerDatatype} default 0, PORT {IntegerDatatype} default 0", DBConnectionType.Config)
        rc += CreateTable(cmd, "TCONFIGNMODBUSMASTER", $"ID {AutoIncText}, SNAME {TextDatatype} default '', BEZ {TextDatatype} default '', IP {TextDatatype} default '', PORT {IntegerDatatype} default 0, ACTIVE {IntegerDatatype} default 0, DEFREGDATAFORMAT {IntegerDatatype} default 1, DEFCROSSREGDATAFORMAT {IntegerDatatype} default 1, DEFSLAVEID {IntegerDatatype} default 1, INTERVAL {IntegerDatatype} default 1000", DBConnectionType.Config)
        ' The read address rows have no ID or key and are linked to a master only through
        ' REFSNAME. CYCLESINTERVAL appears here but not in the write address table on the next
        ' line.
        rc += CreateTable(cmd, "TCONFIGNMODBUSMASTERREADADDR", $"REFSNAME {TextDatatype} default '', DK {TextDatatype} default '', FUNCTYPE {IntegerDatatype} default 0, REGDATAFORMAT {IntegerDatatype} default 0, CROSSREGDATAFORMAT {IntegerDatatype} default 0, SLAVEID {IntegerDatatype} default 0, DATATYPE {IntegerDatatype} default 0, STARTADDR {IntegerDatatype} default 0, POINTS {IntegerDatatype} default 0, TEILER {IntegerDatatype} default 1, CYCLESINTERVAL {IntegerDatatype} default 1", DBConnectionType.Config)
        rc += CreateTable(cmd, "TCONFIGNMODBUSMASTERWRITEADDR", $"REFSNAME {TextDatatype} default '', DK {TextDatatype} default '', FUNCTYPE {IntegerDatatype} default 0, REGDATAFORMAT {IntegerDatatype} default 0, CROSSREGDATAFORMAT {IntegerDatatype} default 0, SLAVEID {IntegerDatatype} default 0, DATATYPE {IntegerDatatype} default 0, STARTADDR {IntegerDatatype} default 0, POINTS {IntegerDatatype} default 0, TEILER {IntegerDatatype} default 1", DBConnectionType.Config)
        ' The default PORT of 502 is the standard Modbus TCP port. The master table above defaults
        ' PORT to 0 instead.
        rc += CreateTable(cmd, "TCONFIGNMODBUSSLAVE", $"ID {AutoIncText}, SNAME {TextDatatype} default '', BEZ {TextDatatype} default '', PORT {IntegerDatatype} default 502, ACTIVE {IntegerDatatype} default 0, DEFREGDATAFORMAT {IntegerDatatype} default 1, DEFCROSSREGDATAFORMAT {IntegerDatatype} default 1, UNITIDS {TextDatatype} default ''", DBConnectionType.Config)
        rc += CreateTable(cmd, "TCONFIGNMODBUSSLAVEDKADDR", $"REFSNAME {TextDatatype} default '', DK {TextDatatype} default '', FUNCTYPE {IntegerDatatype} default 0, REGDATAFORMAT {IntegerDatatype} default 0, CROSSREGDATAFORMAT {IntegerDatatype} default 0, UNITID {IntegerDatatype} default 0, DATATYPE {IntegerDatatype} default 0, STARTADDR {IntegerDatatype} default 0, POINTS {IntegerDatatype} default 0, TEILER {IntegerDatatype} default 1", DBConnectionType.Config)
        ' TRAINLASTDATE uses the literal type name timestamp, not DateTimeDatatype. It therefore
        ' does not follow any change made to the shared datetime mapping.
        rc += CreateTable(cmd, "TNEURALNETWORKBASE", $"ID {AutoIncText}, SNAME {TextDatatype} default '', BEZ {TextDatatype} default '', INPUTDK {TextDatatype} default '', INPUTNEURONS {TextDatatype} default '', NEURONTYPES {TextDatatype} default '', HIDDENCOUNT {IntegerDatatype} default 0, LEARNINGRATE {NumericDatatype} default 0, MOMENTUM {NumericDatatype} default 0, EPOCHS {IntegerDatatype} default 0, WEIGHTS {BlobDatatype}, STDMEANS {TextDatatype} default '', STDDEV {TextDatatype} default '', STDDISTINCT {TextDatatype} default '', STANDARDIZE {IntegerDatatype} default 0, ISACTIVE {IntegerDatatype} default 0, TRAINROWPERCENT {NumericDatatype} default 0, TRAININTERVAL {IntegerDatatype} default 0, TRAININTERVALAMOUNT {IntegerDatatype} default 0, TRAINLASTDATE timestamp", DBConnectionType.Config)
        rc += CreateTable(cmd, "TMELDUNG", $"ID {AutoIncText}, SNAME {TextDatatype}, TYP {IntegerDatatype}, ZIEL {TextDatatype}, TEXT1 {TextDatatype}, TEXT2 {TextDatatype}, TEXT3 {TextDatatype}, TEXT4 {TextDatatype}, TEXT5 {TextDatatype}", DBConnectionType.Config)
        rc += CreateTable(cmd, "TCONFIGOPCCLIENT", $"ID {AutoIncText}, SNAME {TextDatatype} default '', BEZ {TextDatatype} default '', ENDPOINT {TextDatatype} default '', ACTIVE {IntegerDatatype} default 0, INTERVAL {IntegerDatatype} default 1000", DBConnectionType.Config)
        rc += CreateTable(cmd, "TCONFIGOPCCLIENTREADADD", $"ID {AutoIncText}, REFSNAME {TextDatatype} default '', DK {TextDatatype} default '', NODEID {TextDatatype} default '', TEILER {IntegerDatatype} default 1", DBConnectionType.Config)
        rc += CreateTable(cmd, "TCONFIGOPCCLIENTWRITEADD", $"ID {AutoIncText}, REFSNAME {TextDatatype} default '', DK {TextDatatype} default '', NODEID {TextDatatype} default '', TEILER {IntegerDatatype} default 1", DBConnectionType.Config)
        rc += CreateTable(cmd, "TREGEL", $"ID {AutoIncText}, SNAME {TextDatatype}, BOPERATOR {TextDatatype}, TTARGETDATAKONFIG {TextDatatype}, TTYP {IntegerDatatype}, TVALUE {TextDatatype}, FTARGETDATAKONFIG {TextDatatype}, FTYP {IntegerDatatype}, FVALUE {TextDatatype}, ISTAKTIV {IntegerDatatype} default 0, TRIGGERALWAYS {IntegerDatatype} default 0", DBConnectionType.Config)
        rc += CreateTable(cmd, "TREGELDETAIL", $"ID {AutoIncText}, REFSNAME {TextDatatype}, OPERATOR {TextDatatype}, REFDATAKONFIG {TextDatatype}, CTYP {IntegerDatatype}, CVALUE {TextDatatype}", DBConnectionType.Config)
        rc += CreateTable(cmd, "TREGELERG", $"ID {AutoIncText}, REFSNAME {TextDatatype}, ERGTYP {IntegerDatatype} default 0, REGTYP {IntegerDatatype} default 0, ERGVALUE {TextDatatype}, TARGETDATAKONFIG {TextDatatype}, POS {IntegerDatatype} default 0", DBConnectionType.Config)
        rc += CreateTable(cmd, "TS7BASE", $"ID {AutoIncText}, SNAME {TextDatatype}, IP {TextDatatype}, RACK {IntegerDatatype} default 0, SLOT {IntegerDatatype} default 0, READINTERVAL {IntegerDatatype} default 0, ISTAKTIV {IntegerDatatype} default 0", DBConnectionType.Config)
        rc += CreateTable(cmd, "TS7READBASE", $"ID {AutoIncText}, REFSNAME {TextDatatype}, DBNUMBER {IntegerDatatype} default 0, BUFFERSIZE {IntegerDatatype} default 0, ISTAKTIV {IntegerDatatype} default 0", DBConnectionType.Config)
        rc += CreateTable(cmd, "TS7READCONFIGS", $"ID {AutoIncText}, REFSNAME {TextDatatype}, REFDBNUMBER {IntegerDatatype} default 0, MPOSITION {IntegerDatatype} default 0, BITPOSITION {IntegerDatatype} default 0, TYP {IntegerDatatype} default 0, REFDK {TextDatatype}, ISTAKTIV {IntegerDatatype} default 0", DBConnectionType.Config)
        rc += CreateTable(cmd, "TS7WRITECONFIGS", $"ID {AutoIncText}, REFSNAME {TextDatatype}, REFDK {TextDatatype}, DBNUMBER {IntegerDatatype} default 0, MPOSITION {IntegerDatatype} default 0, BITPOSITION {IntegerDatatype} default 0, TYP {IntegerDatatype} default 0, ISTAKTIV {IntegerDatatype} default 0", DBConnectionType.Config)
        ' The SNMP defaults are port 161, the standard SNMP agent port, version text 'V1', a
        ' polling INTERVAL of 1000 and a TIMEOUT of 5000.
        rc += CreateTable(cmd, "TCONFIGSNMP", $"ID {AutoIncText}, SNAME {TextDatatype} default '', BEZ {TextDatatype} default '', IP {TextDatatype} default '', PORT {IntegerDatatype} default 161, COMMUNITY {TextDatatype} default '', VERSION {TextDatatype} default 'V1', ACTIVE {IntegerDatatype} default 0, INTERVAL {IntegerDatatype} default 1000, TIMEOUT {IntegerDatatype} default 5000", DBConnectionType.Config)
        ' A per-address TIMEOUT with a default of 0 sits alongside the TIMEOUT on the device
        ' table. How the two interact is decided by the code that reads them, not by the schema.
        rc += CreateTable(cmd, "TCONFIGSNMPREADADDR", $"ID {AutoIncText}, REFSNAME {TextDatatype} default '', DK {TextDatatype} default '', OID {TextDatatype} default '', CYCLESINTERVAL {IntegerDatatype} default 1, TEILER {IntegerDatatype} default 1, TIMEOUT {IntegerDatatype} default 0", DBConnectionType.Config)
        rc += CreateTable(cmd, "TCONFIGSNMPWRITEADDR", $"ID {AutoIncText}, REFSNAME {TextDatatype} default '', DK {TextDatatype} default '', OID {TextDatatype} default '', TEILER {IntegerDatatype} default 1", DBConnectionType.Config)
        rc += CreateTable(cmd, "TWWWSCHEMA", $"ID {AutoIncText}, SNAME {TextDatatype}, BEZ {TextDatatype}, BHTML {BlobDatatype}", DBConnectionType.Config)
        rc += CreateTable(cmd, "TSCHEMA", $"ID {AutoIncText}, BEZ {TextDatatype}, SNAME {TextDatatype}, BXAML {BlobDatatype}", DBConnectionType.Config)
        ' The default IP here is the IPv4 limited broadcast address, and AKTIV defaults to 1. A
        ' row inserted without these values is therefore active and not bound to one sender
        ' address.
        rc += CreateTable(cmd, "TUDPRECEIVE", $"ID {AutoIncText}, SNAME {TextDatatype} default '', PORT {IntegerDatatype} default 0, IP {TextDatatype} default '255.255.255.255', REFSNAME {TextDatatype} default '', CRYPT {IntegerDatatype} default 0, AKTIV {IntegerDatatype} default 1", DBConnectionType.Config)
        ' PasswortHash and HashSalt use the literal type varbinary(256) rather than BlobDatatype.
        ' HashIterations sits beside them, so the hash, salt and iteration count are stored
        ' together per user row.
        rc += CreateTable(cmd, "TUSER", $"ID {AutoIncText}, BENUTZERNAME {TextDatatype}, PASSWORT {TextDatatype}, STARTUPSCHEMA {TextDatatype}, RIGHTCONFIG {IntegerDatatype} default 0, RIGHTUSER {IntegerDatatype} default 0, RIGHTREGELN {IntegerDatatype} default 0, RIGHTXAML {IntegerDatatype} default 0, RIGHTDK {IntegerDatatype} default 0, RIGHTCALC {IntegerDatatype} default 0, USERXAMLTAG {TextDatatype}, PasswortHash varbinary(256), HashSalt varbinary(256), HashIterations {IntegerDatatype}", DBConnectionType.Config)
        ' The system table name is resolved per connection type, and the history routine below
        ' creates a table with the same column layout. Each database therefore keeps its own
        ' separate system table.
        rc += CreateTable(cmd, SIMON.TableNames.getXNSystemNameByConnType(DBConnectionType.Config), $"ID {AutoIncText}, BEZ {TextDatatype}, WERTNR {IntegerDatatype}, WERTTEXT {BlobDatatype}", DBConnectionType.Config)
        Return rc
    End Function

    ''' <summary>
    ''' Creates the history tables. There is one value table per value kind (bool, int, numeric,
    ''' text), and they differ only in the declared type of WERT. As in the config routine, the
    ''' return value is the sum of the CreateTable results.
    ''' </summary>
    Private Function CreateHistoryTables(cmd As SqliteCommand) As Integer
        Dim rc As Integer = 0
        ' The composite key (REFID, DATUM) allows one value per reference and timestamp. Writing
        ' REFID 5 at the same DATUM twice fails, while the same DATUM under REFID 6 is accepted.
        ' Booleans are stored in an integer column.
        rc += CreateTable(cmd, "TDATAWERTEBOOL", $"REFID {IntegerDatatype} not null, WERT {IntegerDatatype}, DATUM {DateTimeDatatype}, PRIMARY KEY (REFID, DATUM)", DBConnectionType.History)
        rc += CreateTable(cmd, "TDATAWERTEINT", $"REFID {IntegerDatatype} not null, WERT {IntegerDatatype}, DATUM {DateTimeDatatype}, PRIMARY KEY (REFID, DATUM)", DBConnectionType.History)
        rc += CreateTable(cmd, "TDATAWERTENUMERIC", $"REFID {IntegerDatatype} not null, WERT {NumericDatatype}, DATUM {DateTimeDatatype}, PRIMARY KEY (REFID, DATUM)", DBConnectionType.History)
        ' Text values use the same key layout, so a reader can query any of the four tables with
        ' the same REFID and DATUM filter and only swap the table name.
        rc += CreateTable(cmd, "TDATAWERTETEXT", $"REFID {IntegerDatatype} not null, WERT {TextDatatype}, DATUM {DateTimeDatatype}, PRIMARY KEY (REFID, DATUM)", DBConnectionType.History)
        rc += CreateTable(cmd, SIMON.TableNames.getXNSystemNameByConnType(DBConnectionType.History), $"ID {AutoIncText}, BEZ {TextDatatype}, WERTNR {IntegerDatatype}, WERTTEXT {BlobDatatype}", DBConnectionType.History)
        Return rc
    End Function
#End Region

#Region "check for tables"
    ''' <summary>
    ''' Returns 0 when a matching table is found and -1 otherwise. The same -1 is returned after an
    ''' exception, so a failed check cannot be told apart from a missing table except through the
    ''' error log.
    ''' </summary>
    Public Overrides Function DoesTableExist(tabelle_name As String, conntype As DBConnectionType) As Integer
        ' A fresh command is created on every call, so concurrent checks share no command state
        ' within this method.
        Dim cmd As New SqliteCommand
        ' The name is compared with LIKE, not =, so % and _ in tabelle_name act as wildcards. For
        ' example, 'T_SER' also matches TUSER. SQLite's LIKE is also case-insensitive for ASCII
        ' letters, so 'tuser' matches TUSER.
        Dim cmdText As String = "SELECT name FROM sqlite_master WHERE type='table' AND name like @tablename"
        Dim reader As SqliteDataReader = Nothing

        Try
            ' The connection type picks which database is searched, so the same table name can
            ' exist in the config database and not in the history database.
            cmd.Connection = Me.GetNewSqliteConnection(conntype, True, "")
            cmd.CommandText = cmdText
            cmd.Parameters.Clear()
            ' The table name is bound as a parameter value and not spliced into the SQL text.
            cmd.Parameters.AddWithValue("@tablename", tabelle_name)

            reader = cmd.ExecuteReader()

            ' Read returns True as soon as one row exists, so a wildcard pattern that matches
            ' several tables still yields 0.
            Return If(reader.Read(), 0, -1)

        Catch ex As Exception
            ' The exception is logged and swallowed here. Callers never see it and only receive
            ' -1.
            modLogWrapperDB.LogError(ex, True, True)
            Return -1

        Finally
            ' The Finally block runs for both return paths and for exceptions. If the failure
            ' happened before ExecuteReader, reader is still Nothing when it is passed to
            ' ReleaseSqliteObjects, and that helper must accept this case.
            ReleaseSqliteObjects(cmd.Connection, cmd, reader)
        End Try
    End Function
#End Region

End Class
