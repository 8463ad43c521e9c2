' Creates the SQL Server schema for the config and history databases and checks whether a table
' exists. Each create method puts a config or history connection on one SqlCommand and passes that
' command to CreateTable for every table. The column list for each table is built with
' String.Format from type fragments such as autoincText and varchar255Function. After the tables
' exist, the method writes a "version" row into the system table. It then disposes the connection,
' opens a new one, and creates the indexes on it. Any exception is logged and ends the whole
' sequence, and the Finally block always releases the command and whichever connection it holds at
' that point.
Imports System.Data.SqlClient
Imports SiMon_Classes
Imports GarroDor.DB

Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase

    ''' <summary>
    ''' Builds every config-database table in a fixed order, writes the version row, stores the
    ''' default system variables and then creates three indexes. The first exception stops all later
    ''' steps, and the caller is not told, because the exception is only logged.
    ''' </summary>
    Public Overrides Sub CreateAllTablesInConfigDatabase()
        ' This one command is shared by every CreateTable call and by the index statements, so its
        ' Connection must be set before the first CreateTable call.
        Dim sqlcmd As New SqlCommand
        Try
            ' The same arguments are used again when the connection is replaced before the index
            ' statements.
            sqlcmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            ' String.Format replaces each {n} with the argument at index n. For example, "ID {0},
            ' pfad {1}" with autoincText and varcharMaxFunction gives "ID " + autoincText + ",
            ' pfad " + varcharMaxFunction. If you add a column, add a placeholder and an argument
            ' at the matching position. A placeholder index beyond the argument count throws
            ' FormatException, and that skips every table after this one.
            CreateTable(sqlcmd, "TBILDER", String.Format("ID {0}, pfad {1}, orgname {2} default NULL, binary {3} default NULL", autoincText, varcharMaxFunction, varchar255Function, BlobFunction), DBConnectionType.Config)
            CreateTable(sqlcmd, "TCONFIGAPICLASS", String.Format("ID {0}, SNAME {1} not null, CLASS_BODY {2}", autoincText, varchar255Function, BlobTextFunction), DBConnectionType.Config)
            ' RETURNVALUETYPE cannot be null and defaults to 'object'. minversion and maxversion
            ' have no default, so they stay NULL unless a value is written.
            CreateTable(sqlcmd, "TCONFIGAPIMETHOD", String.Format("ID {0}, SNAME {1} not null, RETURNVALUETYPE {2} default 'object' not null, METHOD_BODY {3}, IS_ACTIVE int default 0, minversion int, maxversion int", autoincText, varchar255Function, varchar255Function, BlobTextFunction), DBConnectionType.Config)
            ' This table has no ID column, and every column has a default, so a row inserted with
            ' no values is valid. TCONFIGBACNETTRANSPORT, TCONFIGKNXNET, the Modbus address
            ' tables, TDATAKONFIGBLOB and TConfigBACnetServerProp are also created without an ID.
            CreateTable(sqlcmd, "TCONFIGBACNETPROP", String.Format("DEVICE {0} default '', INSTANCE {1} default '', REFDK {2} default '', IP {3} default '', INTERVAL int default 0", varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TCONFIGBACNETTRANSPORT", String.Format("SNAME {0} default '', PORT int default 47808, TRANSPORTTYP int default 0", varchar255Function), DBConnectionType.Config)
            ' The Beckhoff read table has INTERVAL (default 1000). The write table has the same
            ' columns except INTERVAL. BTYPE has no default, so it is NULL unless set.
            CreateTable(sqlcmd, "TCONFIGBECKHOFFR", String.Format("ID {0}, PORT int default 0, IGRP {1} default '', IOFFS {2} default '', BTYPE {3}, DEZIMALEN int default 0, INTERVAL int default 1000, REFSNAME {4} default '', AKTIV int default 0", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TCONFIGBECKHOFFW", String.Format("ID {0}, PORT int default 0, IGRP {1} default '', IOFFS {2} default '', BTYPE {3}, DEZIMALEN int default 0, REFSNAME {4} default '', AKTIV int default 0", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TCONFIGCMICGIDATA", String.Format("ID {0}, DIVTAG {1}, REFSNAME {2} default ''", autoincText, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TCONFIGCMICGINET", String.Format("ID {0}, BEZ {1}, IP varchar(15), CGI {2}, USERNAME {3}, PASS {4}, INTERVAL int", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TCONFIGKNXNET", String.Format("SNAME {0} default '', IP {1} default '', PORT int default 3671, IPTYP int default 0, INTERVAL int default 0", varchar255Function, varchar255Function), DBConnectionType.Config)
            ' KNX read rows point to a network row through the REFNET string. No foreign key is
            ' declared here, so the database does not check that the referenced network row
            ' exists.
            CreateTable(sqlcmd, "TCONFIGKNXR", String.Format("ID {0}, REFNET {1} default '', ADDRESS {2} default '', KNXTYP {3} default '', REFDK {4} default '', DOREQUEST int default 0", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TCONFIGKNXW", String.Format("ID {0}, REFNET {1} default '', ADDRESS {2} default '', KNXTYP {3} default '', REFDK {4} default ''", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            ' Master rows default to PORT 0, slave ID 1 and INTERVAL 1000. The address tables
            ' below link to a master through REFSNAME, not through its ID.
            CreateTable(sqlcmd, "TCONFIGNMODBUSMASTER", String.Format("ID {0}, SNAME {1} default '', BEZ {2} default '', IP {3} default '', PORT int default 0, ACTIVE int default 0, DEFREGDATAFORMAT int default 1, DEFCROSSREGDATAFORMAT int default 1, DEFSLAVEID int default 1, INTERVAL int default 1000", autoincText, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            ' The read and write address tables have the same columns, except that only the read
            ' table has CYCLESINTERVAL. TEILER defaults to 1 in both.
            CreateTable(sqlcmd, "TCONFIGNMODBUSMASTERREADADDR", String.Format("REFSNAME {0} default '', DK {1} default '', FUNCTYPE int default 0, REGDATAFORMAT int default 0, CROSSREGDATAFORMAT int default 0, SLAVEID int default 0, DATATYPE int default 0, STARTADDR int default 0, POINTS int default 0, TEILER int default 1, CYCLESINTERVAL int default 1", varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TCONFIGNMODBUSMASTERWRITEADDR", String.Format("REFSNAME {0} default '', DK {1} default '', FUNCTYPE int default 0, REGDATAFORMAT int default 0, CROSSREGDATAFORMAT int default 0, SLAVEID int default 0, DATATYPE int default 0, STARTADDR int default 0, POINTS int default 0, TEILER int default 1", varchar255Function, varchar255Function), DBConnectionType.Config)
            ' The slave defaults to PORT 502. UNITIDS is a single varchar255 text column, and the
            ' per-address rows in TCONFIGNMODBUSSLAVEDKADDR carry their own int UNITID.
            CreateTable(sqlcmd, "TCONFIGNMODBUSSLAVE", String.Format("ID {0}, SNAME {1} default '', BEZ {2} default '', PORT int default 502, ACTIVE int default 0, DEFREGDATAFORMAT int default 1, DEFCROSSREGDATAFORMAT int default 1, UNITIDS {3} default ''", autoincText, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TCONFIGNMODBUSSLAVEDKADDR", String.Format("REFSNAME {0} default '', DK {1} default '', FUNCTYPE int default 0, REGDATAFORMAT int default 0, CROSSREGDATAFORMAT int default 0, UNITID int default 0, DATATYPE int default 0, STARTADDR int default 0, POINTS int default 0, TEILER int default 1", varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TCONFIGOPCCLIENT", String.Format("ID {0}, SNAME {1} default '', BEZ {2} default '', ENDPOINT {3} default '', ACTIVE int default 0, INTERVAL int default 1000", autoincText, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TCONFIGOPCCLIENTREADADD", String.Format("ID {0}, REFSNAME {1} default '', DK {2} default '', NODEID {3} default '', TEILER int default 1", autoincText, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TCONFIGOPCCLIENTWRITEADD", String.Format("ID {0}, REFSNAME {1} default '', DK {2} default '', NODEID {3} default '', TEILER int default 1", autoincText, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            ' SNMP master defaults: PORT 161, VERSION 'V1', INTERVAL 1000, TIMEOUT 5000. The
            ' per-address TIMEOUT in TCONFIGSNMPREADADDR defaults to 0.
            CreateTable(sqlcmd, "TCONFIGSNMP", String.Format("ID {0}, SNAME {1} default '', BEZ {2} default '', IP {3} default '', PORT int default 161, COMMUNITY {4} default '', VERSION {5} default 'V1', ACTIVE int default 0, INTERVAL int default 1000, TIMEOUT int default 5000", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TCONFIGSNMPREADADDR", String.Format("ID {0}, REFSNAME {1} default '', DK {2} default '', OID {3} default '', CYCLESINTERVAL int default 1, TEILER int default 1, TIMEOUT int default 0", autoincText, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TCONFIGSNMPWRITEADDR", String.Format("ID {0}, REFSNAME {1} default '', DK {2} default '', OID {3} default '', TEILER int default 1", autoincText, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TCONFIGUDPCMIREAD", String.Format("ID {0}, IP varchar(15), KNOTEN int, PDO int, ANALOG_DIGITAL char(1), REFSNAME {1} default ''", autoincText, varchar255Function), DBConnectionType.Config)
            ' RAW_VALUE uses the numeric fragment, while RAW and AKTIV are ints that default to 0.
            CreateTable(sqlcmd, "TCONFIGUDPCMIWRITE", String.Format("ID {0}, IP varchar(15), KNOTEN int, PDO int, ANALOG_DIGITAL char(1), RAW int default 0, RAW_VALUE {1}, AKTIV int default 0, REFSNAME {2} default ''", autoincText, numeric18_6Function, varchar255Function), DBConnectionType.Config)
            ' Fifteen placeholders, {0} to {14}, are filled in this exact order. {5} is the
            ' timestamp for LASTVALUEUPDATE. {7} to {10} are numeric for ONLYONCHANGELEVEL,
            ' MINVALUE, MAXVALUE and VALUECHANGERANGE. {13} and {14} are numeric for FALLBACKWERT
            ' and INITWERT. The last value is stored in separate columns by type: numeric,
            ' smallint bool, int and text.
            CreateTable(sqlcmd, "TDATAKONFIG", String.Format("ID {0}, BEZ {1}, DEZIMALEN int, EINHEIT {2}, VALUETYP int, LASTVALUENUMERIC {3}, LASTVALUEBOOL smallint, LASTVALUEINT int, LASTVALUETEXT {4}, LASTVALUEUPDATE {5}, TIMEPERIOD int default 0, SNAME {6} default '', HISTORY int default 0, FILTEROUT int default 0, ONLYONCHANGE int, TIME2CHANGE int, ONLYONCHANGELEVEL {7}, MINVALUE {8} default 0, MAXVALUE {9} default 0, VALUECHANGERANGE {10} default 0, VALUECHANGETIMERANGE int default 0, IGNOREVALUES {11}, ROUTERTARGETNETWORK {12}, MAXHISTORYCOUNT int default 0, REVISIONSSICHER int default 0, TIMEPERIODHISTORY int default 0, FALLBACKWERT {13} default 0, FALLBACKZEIT bigint default 0, INITWERTVERWENDEN int default 0, INITWERT {14} default 0", autoincText, varchar255Function, varchar10Function, numeric18_6Function, varcharMaxFunction, timestampFunction, varchar255Function, numeric18_6Function, numeric18_6Function, numeric18_6Function, numeric18_6Function, varchar255Function, varchar255Function, numeric18_6Function, numeric18_6Function), DBConnectionType.Config)
            ' Holds one large text last value per SNAME, next to TDATAKONFIG's own LASTVALUE*
            ' columns.
            CreateTable(sqlcmd, "TDATAKONFIGBLOB", String.Format("SNAME {0} default '', LASTVALUE {1}", varchar255Function, BlobTextFunction), DBConnectionType.Config)
            ' VON, BIS, PFAD and FILENAME are plain varchar255 columns. VORLAGE uses the large
            ' text fragment.
            CreateTable(sqlcmd, "TEXPORT", String.Format("ID {0}, SNAME {1}, VON {2}, BIS {3}, PFAD {4}, FILENAME {5}, SINGLEFILE int, VORLAGE {6}, DATEITYP {7} default '', EXPORTTYP int default 0", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, BlobTextFunction, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TEXPORTDATAKONFIGS", String.Format("ID {0}, SNAME {1}, REFEXPORT {2}", autoincText, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TFILTERIN", String.Format("ID {0}, SOURCESIMON {1}, SOURCESNAME {2}, ZIELSNAME {3}", autoincText, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TFORMEL", String.Format("ID {0}, SNAME {1}, BEZ {2}, FORMEL {3}, ZIELSNAME {4}, ISTAKTIV int default 0", autoincText, varchar255Function, varchar255Function, varcharMaxFunction, varchar255Function), DBConnectionType.Config)
            ' The three timestamp columns LASTVALUEUPDATE, CALCINTERVALBEGIN and CALCINTERVALEND
            ' are placeholders {5} to {7}. CALCULATIONS is large text.
            CreateTable(sqlcmd, "TLASTGANG", String.Format("ID {0}, SNAME {1} default '', REFSNAME {2} default '', BEZ {3} default '', CALCULATIONS {4}, LASTVALUEUPDATE {5}, CALCINTERVALBEGIN {6}, CALCINTERVALEND {7}, CALCMODE int default 0, AUTOCALC int default 0", autoincText, varchar255Function, varchar255Function, varchar255Function, BlobTextFunction, timestampFunction, timestampFunction, timestampFunction), DBConnectionType.Config)
            ' Uses 49 placeholders. {0} is the ID, {1} is SNAME, {2} is REFMACROVORLAGE and {3} is
            ' MACROTEXT. Then come 10 parameter names ({4} to {13}) and 10 numeric parameters
            ' ({14} to {23}). The int parameters are written literally and use no placeholders.
            ' The 25 string parameters are {24} to {48}. To add a string parameter, add both a
            ' placeholder and one more varchar255Function argument.
            CreateTable(sqlcmd, "TMACROS", String.Format("ID {0}, SNAME {1}, REFMACROVORLAGE {2}, ISTAKTIV int, MACROTEXT {3}, PARAMNAME01 {4}, PARAMNAME02 {5}, PARAMNAME03 {6}, PARAMNAME04 {7}, PARAMNAME05 {8}, PARAMNAME06 {9}, PARAMNAME07 {10}, PARAMNAME08 {11}, PARAMNAME09 {12}, PARAMNAME10 {13}, NUMERICPARAM01 {14}, NUMERICPARAM02 {15}, NUMERICPARAM03 {16}, NUMERICPARAM04 {17}, NUMERICPARAM05 {18}, NUMERICPARAM06 {19}, NUMERICPARAM07 {20}, NUMERICPARAM08 {21}, NUMERICPARAM09 {22}, NUMERICPARAM10 {23}, INTPARAM01 int, INTPARAM02 int, INTPARAM03 int, INTPARAM04 int, INTPARAM05 int, INTPARAM06 int, INTPARAM07 int, INTPARAM08 int, INTPARAM09 int, INTPARAM10 int, STRINGPARAM01 {24}, STRINGPARAM02 {25}, STRINGPARAM03 {26}, STRINGPARAM04 {27}, STRINGPARAM05 {28}, STRINGPARAM06 {29}, STRINGPARAM07 {30}, STRINGPARAM08 {31}, STRINGPARAM09 {32}, STRINGPARAM10 {33}, STRINGPARAM11 {34}, STRINGPARAM12 {35}, STRINGPARAM13 {36}, STRINGPARAM14 {37}, STRINGPARAM15 {38}, STRINGPARAM16 {39}, STRINGPARAM17 {40}, STRINGPARAM18 {41}, STRINGPARAM19 {42}, STRINGPARAM20 {43}, STRINGPARAM21 {44}, STRINGPARAM22 {45}, STRINGPARAM23 {46}, STRINGPARAM24 {47}, STRINGPARAM25 {48}", autoincText, varchar255Function, varchar255Function, BlobTextFunction, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, numeric18_6Function, numeric18_6Function, numeric18_6Function, numeric18_6Function, numeric18_6Function, numeric18_6Function, numeric18_6Function, numeric18_6Function, numeric18_6Function, numeric18_6Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            ' The template table repeats TMACROS's ten PARAMNAME columns and adds MACROXAML.
            ' TMACROS points to a template through the REFMACROVORLAGE string.
            CreateTable(sqlcmd, "TMACROVORLAGEN", String.Format("ID {0}, SNAME {1}, MACROTEXT {2}, MACROXAML {3}, PARAMNAME01 {4}, PARAMNAME02 {5}, PARAMNAME03 {6}, PARAMNAME04 {7}, PARAMNAME05 {8}, PARAMNAME06 {9}, PARAMNAME07 {10}, PARAMNAME08 {11}, PARAMNAME09 {12}, PARAMNAME10 {13}", autoincText, varchar255Function, BlobTextFunction, BlobTextFunction, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TMAILING", String.Format("ID {0}, SNAME {1}, SERVER {2}, USERNAME {3}, PASSWORT {4}, SSL int default 0, PORT int default 0", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TMELDUNG", String.Format("ID {0}, SNAME {1}, TYP int, ZIEL {2}, TEXT1 {3}, TEXT2 {4}, TEXT3 {5}, TEXT4 {6}, TEXT5 {7}", autoincText, varchar255Function, varchar255Function, varcharMaxFunction, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TNEURALNETWORKBASE", String.Format("ID {0}, SNAME {1} default '', BEZ {2} default '', INPUTDK {3} default '', INPUTNEURONS {4} default '', NEURONTYPES {5} default '', HIDDENCOUNT int default 0, LEARNINGRATE {6} default 0, MOMENTUM {7} default 0, EPOCHS int default 0, WEIGHTS {8}, STDMEANS {9} default '', STDDEV {10} default '', STDDISTINCT {11} default '', STANDARDIZE int default 0, ISACTIVE int default 0, TRAINROWPERCENT {12} default 0, TRAININTERVAL int default 0, TRAININTERVALAMOUNT int default 0, TRAINLASTDATE {13}", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function, numeric18_6Function, numeric18_6Function, BlobTextFunction, varchar255Function, varchar255Function, varchar255Function, numeric18_6Function, timestampFunction), DBConnectionType.Config)
            ' BOPERATOR and TREGELDETAIL's OPERATOR use the 10-character varchar fragment. Detail
            ' and result rows link to a rule through REFSNAME.
            CreateTable(sqlcmd, "TREGEL", String.Format("ID {0}, SNAME {1}, BOPERATOR {2}, TTARGETDATAKONFIG {3}, TTYP int, TVALUE {4}, FTARGETDATAKONFIG {5}, FTYP int, FVALUE {6}, ISTAKTIV int default 0, TRIGGERALWAYS int default 0", autoincText, varchar255Function, varchar10Function, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TREGELDETAIL", String.Format("ID {0}, REFSNAME {1}, OPERATOR {2}, REFDATAKONFIG {3}, CTYP int, CVALUE {4}", autoincText, varchar255Function, varchar10Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TREGELERG", String.Format("ID {0}, REFSNAME {1}, ERGTYP int default 0, REGTYP int default 0, ERGVALUE {2}, TARGETDATAKONFIG {3}, POS int default 0", autoincText, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            ' The S7 read and write tables link to this base row through REFSNAME. READINTERVAL is
            ' bigint, not int.
            CreateTable(sqlcmd, "TS7BASE", String.Format("ID {0}, SNAME {1}, IP varchar(50), RACK int default 0, SLOT int default 0, READINTERVAL bigint default 0, ISTAKTIV int default 0", autoincText, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TS7READBASE", String.Format("ID {0}, REFSNAME {1}, DBNUMBER int default 0, BUFFERSIZE int default 0, ISTAKTIV int default 0", autoincText, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TS7READCONFIGS", String.Format("ID {0}, REFSNAME {1}, REFDBNUMBER int default 0, MPOSITION int default 0, BITPOSITION int default 0, TYP int default 0, REFDK {2}, ISTAKTIV int default 0", autoincText, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TS7WRITECONFIGS", String.Format("ID {0}, REFSNAME {1}, REFDK {2}, DBNUMBER int default 0, MPOSITION int default 0, BITPOSITION int default 0, TYP int default 0, ISTAKTIV int default 0", autoincText, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TSCHEMA", String.Format("ID {0}, BEZ {1}, SNAME {2}, BXAML {3}", autoincText, varchar255Function, varchar255Function, BlobTextFunction), DBConnectionType.Config)
            CreateTable(sqlcmd, "TUDPRECEIVE", String.Format("ID {0}, SNAME {1} default '', PORT int default 0, IP varchar(20) default '255.255.255.255', REFSNAME {2} default '', CRYPT int default 0, AKTIV int default 1", autoincText, varchar255Function, varchar255Function), DBConnectionType.Config)
            ' PasswortHash, HashSalt and HashIterations are written as literal SQL Server types,
            ' not format placeholders, so changing the type fragments does not affect them.
            CreateTable(sqlcmd, "TUSER", String.Format("ID {0}, BENUTZERNAME {1}, PASSWORT {2}, STARTUPSCHEMA {3}, RIGHTCONFIG int default 0, RIGHTUSER int default 0, RIGHTREGELN int default 0, RIGHTXAML int default 0, RIGHTDK int default 0, RIGHTCALC int default 0, USERXAMLTAG {4}, PasswortHash varbinary(256), HashSalt varbinary(256), HashIterations int", autoincText, varchar255Function, varchar255Function, varchar255Function, varchar255Function), DBConnectionType.Config)
            CreateTable(sqlcmd, "TWWWSCHEMA", String.Format("ID {0}, SNAME {1}, BEZ {2}, BHTML {3}", autoincText, varchar255Function, varchar255Function, BlobTextFunction), DBConnectionType.Config)

            ' The system table name comes from getXNSystemNameByConnType with the connection type,
            ' not from a literal. History uses the same column layout. This table must exist
            ' before schreibeXNSystem writes into it.
            CreateTable(sqlcmd, SIMON.TableNames.getXNSystemNameByConnType(DBConnectionType.Config), String.Format("ID {0}, BEZ {1}, WERTNR int, WERTTEXT {2}", autoincText, varchar255Function, BlobTextFunction), DBConnectionType.Config)

            ' 4.0.1:
            CreateTable(sqlcmd, "TConfigBACnetServerProp", String.Format("REFDK {0}, BACnetKey {1}, BACnetType integer default 0", varchar255Function, varchar255Function), DBConnectionType.Config)

            ' Runs after every config table exists. It stores BEZ "version" with WERTTEXT "10.5"
            ' in the system table. The history method writes the same value.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "version", .WERTTEXT = "10.5"}, DBConnectionType.Config)

            ' Standardwerte hineinschreiben:
            SetXNSystemVariables()
            ' The current connection (Nothing-safe) is disposed and a new one is assigned. The
            ' index statements below run on that new connection.
            sqlcmd.Connection?.Dispose()
            sqlcmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            ' Double-quoted names are treated as identifiers under SQL Server's default
            ' QUOTED_IDENTIFIER ON. These are plain CREATE INDEX statements, so running this
            ' method on a database that already has the index throws, and the exception is logged.
            sqlcmd.CommandText = "CREATE INDEX ""INDEXIDDATAKONFIG"" ON ""TDATAKONFIG"" (""ID"")"
            sqlcmd.ExecuteNonQuery()
            sqlcmd.CommandText = "CREATE INDEX ""INDEXSNAMEDATAKONFIG"" ON ""TDATAKONFIG"" (""SNAME"")"
            sqlcmd.ExecuteNonQuery()
            ' This index is unique. Creating it fails if TLASTGANG already holds duplicate ID
            ' values, and that failure goes to the Catch like any other.
            sqlcmd.CommandText = "CREATE UNIQUE INDEX ""RDB$1"" ON ""TLASTGANG"" (""ID"")"
            sqlcmd.ExecuteNonQuery()
        Catch ex As Exception
            ' The exception is not rethrown, so a partly created schema gives the caller no
            ' signal. Tables created before the failure stay in place.
            LogError(ex, True, True)
        Finally
            ' Releases whichever connection the command holds at this point: the new index
            ' connection if the code got that far, otherwise the first one.
            ReleaseSQLObjects(sqlcmd?.Connection, sqlcmd, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Creates one value table per value type in the history database, plus that database's system
    ''' table. It then writes the version row and creates a (REFID, DATUM) index on each value
    ''' table, with the same error handling as the config method.
    ''' </summary>
    Public Overrides Sub CreateAllTablesInHistoryDatabase()
        Dim sqlcmd As New SqlCommand
        Try
            sqlcmd.Connection = GetNewSqlConnection(DBConnectionType.History, True, "")

            ' Historyconfig:
            CreateTable(sqlcmd, "TDATAWERTEBOOL", String.Format("REFID int not null, WERT smallint, DATUM {0}", timestampFunction), DBConnectionType.History)
            ' The four value tables share the REFID, WERT and DATUM layout. Only WERT's type
            ' differs: smallint, int, numeric or varchar(max). REFID cannot be null.
            CreateTable(sqlcmd, "TDATAWERTEINT", String.Format("REFID int not null, WERT int, DATUM {0}", timestampFunction), DBConnectionType.History)
            CreateTable(sqlcmd, "TDATAWERTENUMERIC", String.Format("REFID int not null, WERT {0}, DATUM {1}", numeric18_6Function, timestampFunction), DBConnectionType.History)
            CreateTable(sqlcmd, "TDATAWERTETEXT", String.Format("REFID int not null, WERT {0}, DATUM {1}", varcharMaxFunction, timestampFunction), DBConnectionType.History)
            ' The system table name is resolved for History, so it may differ from the config
            ' database's name.
            CreateTable(sqlcmd, SIMON.TableNames.getXNSystemNameByConnType(DBConnectionType.History), String.Format("ID {0}, BEZ {1}, WERTNR int, WERTTEXT {2}", autoincText, varchar255Function, BlobTextFunction), DBConnectionType.History)

            ' Must follow the system-table creation above, because it inserts the version row into
            ' that table.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "version", .WERTTEXT = "10.5"}, DBConnectionType.History)
            ' Like the config method, this swaps in a new connection before the index statements.
            sqlcmd.Connection?.Dispose()
            sqlcmd.Connection = GetNewSqlConnection(DBConnectionType.History, True, "")
            ' With REFID as the leading column and DATUM second, a query that fixes one REFID can
            ' seek that REFID and read a DATUM range in order. A query on DATUM alone cannot use
            ' the index that way.
            sqlcmd.CommandText = "CREATE INDEX ""INDEXIDDATUMBOOL"" ON ""TDATAWERTEBOOL"" (""REFID"", ""DATUM"")"
            sqlcmd.ExecuteNonQuery()
            sqlcmd.CommandText = "CREATE INDEX ""INDEXIDDATUMINT"" ON ""TDATAWERTEINT"" (""REFID"", ""DATUM"")"
            sqlcmd.ExecuteNonQuery()
            sqlcmd.CommandText = "CREATE INDEX ""INDEXIDDATUMNUMERIC"" ON ""TDATAWERTENUMERIC"" (""REFID"", ""DATUM"")"
            sqlcmd.ExecuteNonQuery()
            sqlcmd.CommandText = "CREATE INDEX ""INDEXIDDATUMTEXT"" ON ""TDATAWERTETEXT"" (""REFID"", ""DATUM"")"
            sqlcmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, True)
        Finally
            ReleaseSQLObjects(sqlcmd?.Connection, sqlcmd, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Gibt an, ob eine Tabelle existiert
    ''' </summary>
    Public Overrides Function DoesTableExist(tabelle_name As String, conntype As SiMon_Classes.DBConnectionType) As Integer
        ' Never assigned, so Nothing is what gets passed to ReleaseSQLObjects.
        Dim sqlReader As SqlDataReader = Nothing
        Dim sqlcmd As New SqlCommand
        ' The name is uppercased and placed directly into the query, so "tdatakonfig" becomes
        ' "SELECT * FROM TDATAKONFIG". A Nothing name throws here, before the Try, so it reaches
        ' the caller instead of returning -1.
        Dim SQLString As String = String.Format("SELECT * FROM {0}", tabelle_name.ToUpper)
        Try

            sqlcmd.CommandText = SQLString
            sqlcmd.Connection = GetNewSqlConnection(conntype, True, "")
            ' The SELECT is run with ExecuteNonQuery, so no rows are read. The only thing that
            ' matters is whether the server accepts the statement. A missing table raises
            ' SqlException.
            sqlcmd.ExecuteNonQuery()

            ' 0 means the statement ran, which is taken to mean the table exists.
            Return 0
        Catch ex As Exception
            LogError(ex, True, True)
            ' -1 is returned for any exception, including a failed connection, and the error is
            ' logged. So -1 does not prove the table is absent.
            Return -1    ' Failed
        Finally
            ' Also runs after the Return in the Try or Catch, so the connection is released on
            ' both paths.
            ReleaseSQLObjects(sqlcmd.Connection, sqlcmd, sqlReader)
        End Try
    End Function

End Class
