' Creates the Firebird schema for the configuration and history databases and checks whether a
' table is listed in the Firebird system catalog. Both creation methods follow the same path. A
' single FbCommand gets a connection for the target database. Each table is handed to CreateTable
' with its name, a column list built by interpolating base-class type fields, a key argument ("id"
' or empty) and the connection type. A version record is then written, and indexes are created on
' a newly obtained connection. Any exception is logged and ends the remaining steps, and Finally
' passes the command and its current connection to ReleaseFBObjects, while DoesTableExist runs a
' parameterized lookup against RDB$RELATIONS and reports 0, -1 or -99.
Partial Public Class SQLDBHandlingFirebird
    Inherits SIMON.SQLDBHandlingBase

    ''' <summary>
    ''' Builds every configuration table in a fixed order, then writes the schema version and adds
    ''' three indexes. The order matters: the version record is written only after the table from
    ''' getXNSystemNameByConnType has been created, and the indexes come after TDATAKONFIG and
    ''' TLASTGANG exist.
    ''' </summary>
    Public Overrides Sub CreateAllTablesInConfigDatabase()
        ' One command object is reused for all CreateTable calls and the index statements, so
        ' whatever connection it holds at the end is what Finally releases.
        Dim xcmd As New FirebirdSql.Data.FirebirdClient.FbCommand

        Try
            ' CreateTable receives the command rather than a connection, so the Config connection
            ' assigned here travels with the command into every call below.
            xcmd.Connection = GetNewFBConnection(SiMon_Classes.DBConnectionType.Config, True, "")

            ' Tables with an ID column pass "id" as the key argument. The column list is plain SQL
            ' text built by interpolation, so each placeholder must expand to a valid Firebird
            ' type clause.
            CreateTable(xcmd, "TBILDER",
                        $"ID int not null, pfad {_VarcharMaxFunction}, orgname {_Varchar255Function} default NULL, binarydata BLOB default NULL",
                        "id", SiMon_Classes.DBConnectionType.Config)
            ' Class bodies go into a text BLOB (SUB_TYPE TEXT), so their length is not bounded by
            ' the varchar placeholders.
            CreateTable(xcmd, "TCONFIGAPICLASS",
                        $"ID int not null, SNAME {_Varchar255Function} not null, CLASS_BODY BLOB SUB_TYPE TEXT",
                        "id", SiMon_Classes.DBConnectionType.Config)
            ' RETURNVALUETYPE is NOT NULL with default 'object', so an insert that omits it still
            ' gets a value instead of failing the constraint.
            CreateTable(xcmd, "TCONFIGAPIMETHOD",
                        $"ID int not null, SNAME {_Varchar255Function} not null, RETURNVALUETYPE {_Varchar255Function} default 'object' not null, METHOD_BODY BLOB SUB_TYPE TEXT, IS_ACTIVE int default 0, minversion int, maxversion int",
                        "id", SiMon_Classes.DBConnectionType.Config)
            ' An empty key argument is passed for tables with no ID column, like this one whose
            ' columns are all text or int with defaults.
            CreateTable(xcmd, "TCONFIGBACNETPROP",
                        $"DEVICE {_Varchar255Function} default '', INSTANCE {_Varchar255Function} default '', REFDK {_Varchar255Function} default '', IP {_Varchar255Function} default '', INTERVAL int default 0",
                        "", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGBACNETTRANSPORT",
                        $"SNAME {_Varchar255Function} default '', PORT int default 47808, TRANSPORTTYP int default 0",
                        "", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGBECKHOFFR",
                        $"ID int not null, PORT int default 0, IGRP {_Varchar255Function} default '', IOFFS {_Varchar255Function} default '', BTYPE {_Varchar255Function}, DEZIMALEN int default 0, INTERVAL int default 1000, REFSNAME {_Varchar255Function} default '', AKTIV int default 0",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGBECKHOFFW",
                        $"ID int not null, PORT int default 0, IGRP {_Varchar255Function} default '', IOFFS {_Varchar255Function} default '', BTYPE {_Varchar255Function}, DEZIMALEN int default 0, REFSNAME {_Varchar255Function} default '', AKTIV int default 0",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGCMICGIDATA",
                        $"ID int not null, DIVTAG {_Varchar255Function}, REFSNAME {_Varchar255Function} default ''",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGCMICGINET",
                        $"ID int not null, BEZ {_Varchar255Function}, IP varchar(15), CGI {_Varchar255Function}, USERNAME {_Varchar255Function}, PASS {_Varchar255Function}, INTERVAL int",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGKNXNET",
                        $"SNAME {_Varchar255Function} default '', IP {_Varchar255Function} default '', PORT int default 3671, IPTYP int default 0, INTERVAL int default 0",
                        "", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGKNXR",
                        $"ID int not null, REFNET {_Varchar255Function} default '', ADDRESS {_Varchar255Function} default '', KNXTYP {_Varchar255Function} default '', REFDK {_Varchar255Function} default '', DOREQUEST int default 0",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGKNXW",
                        $"ID int not null, REFNET {_Varchar255Function} default '', ADDRESS {_Varchar255Function} default '', KNXTYP {_Varchar255Function} default '', REFDK {_Varchar255Function} default ''",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGNMODBUSMASTER",
                        $"ID int not null, SNAME {_Varchar255Function} default '', BEZ {_Varchar255Function} default '', IP {_Varchar255Function} default '', PORT int default 0, ACTIVE int default 0, DEFREGDATAFORMAT int default 1, DEFCROSSREGDATAFORMAT int default 1, DEFSLAVEID int default 1, INTERVAL int default 1000",
                        "id", SiMon_Classes.DBConnectionType.Config)
            ' The master's address tables carry a REFSNAME text column instead of an ID and
            ' therefore pass an empty key argument, unlike TCONFIGNMODBUSMASTER above.
            CreateTable(xcmd, "TCONFIGNMODBUSMASTERREADADDR",
                        $"REFSNAME {_Varchar255Function} default '', DK {_Varchar255Function} default '', FUNCTYPE int default 0, REGDATAFORMAT int default 0, CROSSREGDATAFORMAT int default 0, SLAVEID int default 0, DATATYPE int default 0, STARTADDR int default 0, POINTS int default 0, TEILER int default 1, CYCLESINTERVAL int default 1",
                        "", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGNMODBUSMASTERWRITEADDR",
                        $"REFSNAME {_Varchar255Function} default '', DK {_Varchar255Function} default '', FUNCTYPE int default 0, REGDATAFORMAT int default 0, CROSSREGDATAFORMAT int default 0, SLAVEID int default 0, DATATYPE int default 0, STARTADDR int default 0, POINTS int default 0, TEILER int default 1",
                        "", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGNMODBUSSLAVE",
                        $"ID int not null, SNAME {_Varchar255Function} default '', BEZ {_Varchar255Function} default '', PORT int default 502, ACTIVE int default 0, DEFREGDATAFORMAT int default 1, DEFCROSSREGDATAFORMAT int default 1, UNITIDS {_Varchar255Function} default ''",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGNMODBUSSLAVEDKADDR",
                        $"REFSNAME {_Varchar255Function} default '', DK {_Varchar255Function} default '', FUNCTYPE int default 0, REGDATAFORMAT int default 0, CROSSREGDATAFORMAT int default 0, UNITID int default 0, DATATYPE int default 0, STARTADDR int default 0, POINTS int default 0, TEILER int default 1",
                        "", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGOPCCLIENT",
                        $"ID int not null, SNAME {_Varchar255Function} default '', BEZ {_Varchar255Function} default '', ENDPOINT {_Varchar255Function} default '', ACTIVE int default 0, INTERVAL int default 1000",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGOPCCLIENTREADADD",
                        $"ID int not null, REFSNAME {_Varchar255Function} default '', DK {_Varchar255Function} default '', NODEID {_Varchar255Function} default '', TEILER int default 1",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGOPCCLIENTWRITEADD",
                        $"ID int not null, REFSNAME {_Varchar255Function} default '', DK {_Varchar255Function} default '', NODEID {_Varchar255Function} default '', TEILER int default 1",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGSNMP",
                        $"ID int not null, SNAME {_Varchar255Function} default '', BEZ {_Varchar255Function} default '', IP {_Varchar255Function} default '', PORT int default 161, COMMUNITY {_Varchar255Function} default '', VERSION {_Varchar255Function} default 'V1', ACTIVE int default 0, INTERVAL int default 1000, TIMEOUT int default 5000",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGSNMPREADADDR",
                        $"ID int not null, REFSNAME {_Varchar255Function} default '', DK {_Varchar255Function} default '', OID {_Varchar255Function} default '', CYCLESINTERVAL int default 1, TEILER int default 1, TIMEOUT int default 0",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGSNMPWRITEADDR",
                        $"ID int not null, REFSNAME {_Varchar255Function} default '', DK {_Varchar255Function} default '', OID {_Varchar255Function} default '', TEILER int default 1",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGUDPCMIREAD",
                        $"ID int not null, IP varchar(15), KNOTEN int, PDO int, ANALOG_DIGITAL char(1), REFSNAME {_Varchar255Function} default ''",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TCONFIGUDPCMIWRITE",
                        $"ID int not null, IP varchar(15), KNOTEN int, PDO int, ANALOG_DIGITAL char(1), RAW int default 0, RAW_VALUE {_Numeric18_6Function}, AKTIV int default 0, REFSNAME {_Varchar255Function} default ''",
                        "id", SiMon_Classes.DBConnectionType.Config)
            ' TDATAKONFIG keeps the last value in four typed columns (numeric, smallint for
            ' booleans, int and text) plus LASTVALUEUPDATE. The ID and SNAME indexes are added to
            ' this table at the end of the method.
            CreateTable(xcmd, "TDATAKONFIG",
                        $"ID int not null, BEZ {_Varchar255Function}, DEZIMALEN int, EINHEIT {_Varchar10Function}, VALUETYP int, LASTVALUENUMERIC {_Numeric18_6Function}, LASTVALUEBOOL smallint, LASTVALUEINT int, LASTVALUETEXT {_VarcharMaxFunction}, LASTVALUEUPDATE timestamp, TIMEPERIOD int default 0, SNAME {_Varchar255Function} default '', HISTORY int default 0, FILTEROUT int default 0, ONLYONCHANGE int, TIME2CHANGE int, ONLYONCHANGELEVEL {_Numeric18_6Function}, MINVALUE {_Numeric18_6Function} default 0, MAXVALUE {_Numeric18_6Function} default 0, VALUECHANGERANGE {_Numeric18_6Function} default 0, VALUECHANGETIMERANGE int default 0, IGNOREVALUES {_Varchar255Function}, ROUTERTARGETNETWORK {_Varchar255Function}, MAXHISTORYCOUNT int default 0, REVISIONSSICHER int default 0, TIMEPERIODHISTORY int default 0, FALLBACKWERT {_Numeric18_6Function} default 0, FALLBACKZEIT bigint default 0, INITWERTVERWENDEN int default 0, INITWERT {_Numeric18_6Function} default 0",
                        "id", SiMon_Classes.DBConnectionType.Config)

            ' Holds only an SNAME and a text BLOB, with no ID column, so the key argument is
            ' empty.
            CreateTable(xcmd, "TDATAKONFIGBLOB",
                        $"SNAME {_Varchar255Function} default '', LASTVALUE BLOB SUB_TYPE TEXT",
                        "", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TEXPORT",
                        $"ID int not null, SNAME {_Varchar255Function}, VON {_Varchar255Function}, BIS {_Varchar255Function}, PFAD {_Varchar255Function}, FILENAME {_Varchar255Function}, SINGLEFILE int, VORLAGE BLOB SUB_TYPE TEXT, DATEITYP {_Varchar255Function} default '', EXPORTTYP int default 0",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TEXPORTDATAKONFIGS",
                        $"ID int not null, SNAME {_Varchar255Function}, REFEXPORT {_Varchar255Function}",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TFILTERIN",
                        $"ID int not null, SOURCESIMON {_Varchar255Function}, SOURCESNAME {_Varchar255Function}, ZIELSNAME {_Varchar255Function}",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TFORMEL",
                        $"ID int not null, SNAME {_Varchar255Function}, BEZ {_Varchar255Function}, FORMEL {_VarcharMaxFunction}, ZIELSNAME {_Varchar255Function}, ISTAKTIV int default 0",
                        "id", SiMon_Classes.DBConnectionType.Config)
            ' TLASTGANG is the only table here that declares ID as unique inside its column list.
            ' A unique index on the same column is also created at the end of the method.
            CreateTable(xcmd, "TLASTGANG",
                        $"ID int unique not null, SNAME {_Varchar255Function} default '', REFSNAME {_Varchar255Function} default '', BEZ {_Varchar255Function} default '', CALCULATIONS BLOB SUB_TYPE TEXT, LASTVALUEUPDATE timestamp, CALCINTERVALBEGIN timestamp, CALCINTERVALEND timestamp, CALCMODE int default 0, AUTOCALC int default 0",
                        "id", SiMon_Classes.DBConnectionType.Config)
            ' Macro parameters are fixed column sets: 10 names, 10 numeric, 10 int and 25 string
            ' columns. Adding a parameter slot means adding a column to this list.
            CreateTable(xcmd, "TMACROS",
                        $"ID int not null, SNAME {_Varchar255Function}, REFMACROVORLAGE {_Varchar255Function}, ISTAKTIV int, MACROTEXT BLOB SUB_TYPE TEXT, PARAMNAME01 {_Varchar255Function}, PARAMNAME02 {_Varchar255Function}, PARAMNAME03 {_Varchar255Function}, PARAMNAME04 {_Varchar255Function}, PARAMNAME05 {_Varchar255Function}, PARAMNAME06 {_Varchar255Function}, PARAMNAME07 {_Varchar255Function}, PARAMNAME08 {_Varchar255Function}, PARAMNAME09 {_Varchar255Function}, PARAMNAME10 {_Varchar255Function}, NUMERICPARAM01 {_Numeric18_6Function}, NUMERICPARAM02 {_Numeric18_6Function}, NUMERICPARAM03 {_Numeric18_6Function}, NUMERICPARAM04 {_Numeric18_6Function}, NUMERICPARAM05 {_Numeric18_6Function}, NUMERICPARAM06 {_Numeric18_6Function}, NUMERICPARAM07 {_Numeric18_6Function}, NUMERICPARAM08 {_Numeric18_6Function}, NUMERICPARAM09 {_Numeric18_6Function}, NUMERICPARAM10 {_Numeric18_6Function}, INTPARAM01 int, INTPARAM02 int, INTPARAM03 int, INTPARAM04 int, INTPARAM05 int, INTPARAM06 int, INTPARAM07 int, INTPARAM08 int, INTPARAM09 int, INTPARAM10 int, STRINGPARAM01 {_Varchar255Function}, STRINGPARAM02 {_Varchar255Function}, STRINGPARAM03 {_Varchar255Function}, STRINGPARAM04 {_Varchar255Function}, STRINGPARAM05 {_Varchar255Function}, STRINGPARAM06 {_Varchar255Function}, STRINGPARAM07 {_Varchar255Function}, STRINGPARAM08 {_Varchar255Function}, STRINGPARAM09 {_Varchar255Function}, STRINGPARAM10 {_Varchar255Function}, STRINGPARAM11 {_Varchar255Function}, STRINGPARAM12 {_Varchar255Function}, STRINGPARAM13 {_Varchar255Function}, STRINGPARAM14 {_Varchar255Function}, STRINGPARAM15 {_Varchar255Function}, STRINGPARAM16 {_Varchar255Function}, STRINGPARAM17 {_Varchar255Function}, STRINGPARAM18 {_Varchar255Function}, STRINGPARAM19 {_Varchar255Function}, STRINGPARAM20 {_Varchar255Function}, STRINGPARAM21 {_Varchar255Function}, STRINGPARAM22 {_Varchar255Function}, STRINGPARAM23 {_Varchar255Function}, STRINGPARAM24 {_Varchar255Function}, STRINGPARAM25 {_Varchar255Function}",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TMACROVORLAGEN",
                        $"ID int not null, SNAME {_Varchar255Function}, MACROTEXT BLOB SUB_TYPE TEXT, MACROXAML BLOB SUB_TYPE TEXT, PARAMNAME01 {_Varchar255Function}, PARAMNAME02 {_Varchar255Function}, PARAMNAME03 {_Varchar255Function}, PARAMNAME04 {_Varchar255Function}, PARAMNAME05 {_Varchar255Function}, PARAMNAME06 {_Varchar255Function}, PARAMNAME07 {_Varchar255Function}, PARAMNAME08 {_Varchar255Function}, PARAMNAME09 {_Varchar255Function}, PARAMNAME10 {_Varchar255Function}",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TMAILING",
                        $"ID int not null, SNAME {_Varchar255Function}, SERVER {_Varchar255Function}, USERNAME {_Varchar255Function}, PASSWORT {_Varchar255Function}, SSL int default 0, PORT int default 0",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TMELDUNG",
                        $"ID int not null, SNAME {_Varchar255Function}, TYP int, ZIEL {_Varchar255Function}, TEXT1 {_Varchar255Function}, TEXT2 {_Varchar255Function}, TEXT3 {_Varchar255Function}, TEXT4 {_Varchar255Function}, TEXT5 {_Varchar255Function}",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TNEURALNETWORKBASE",
                        $"ID int not null, SNAME {_Varchar255Function} default '', BEZ {_Varchar255Function} default '', INPUTDK {_Varchar255Function} default '', INPUTNEURONS {_Varchar255Function} default '', NEURONTYPES {_Varchar255Function} default '', HIDDENCOUNT int default 0, LEARNINGRATE {_Numeric18_6Function} default 0, MOMENTUM {_Numeric18_6Function} default 0, EPOCHS int default 0, WEIGHTS BLOB SUB_TYPE TEXT, STDMEANS {_Varchar255Function} default '', STDDEV {_Varchar255Function} default '', STDDISTINCT {_Varchar255Function} default '', STANDARDIZE int default 0, ISACTIVE int default 0, TRAINROWPERCENT {_Numeric18_6Function} default 0, TRAININTERVAL int default 0, TRAININTERVALAMOUNT int default 0, TRAINLASTDATE timestamp",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TREGEL",
                        $"ID int not null, SNAME {_Varchar255Function}, BOPERATOR {_Varchar10Function}, TTARGETDATAKONFIG {_Varchar255Function}, TTYP int, TVALUE {_Varchar255Function}, FTARGETDATAKONFIG {_Varchar255Function}, FTYP int, FVALUE {_Varchar255Function}, ISTAKTIV int default 0, TRIGGERALWAYS int default 0",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TREGELDETAIL",
                        $"ID int not null, REFSNAME {_Varchar255Function}, OPERATOR {_Varchar10Function}, REFDATAKONFIG {_Varchar255Function}, CTYP int, CVALUE {_Varchar255Function}",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TREGELERG",
                        $"ID int not null, REFSNAME {_Varchar255Function}, ERGTYP int default 0, REGTYP int default 0, ERGVALUE {_Varchar255Function}, TARGETDATAKONFIG {_Varchar255Function}, POS int default 0",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TS7BASE",
                        $"ID int not null, SNAME {_Varchar255Function}, IP varchar(50), RACK int default 0, SLOT int default 0, READINTERVAL bigint default 0, ISTAKTIV int default 0",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TS7READBASE",
                        $"ID int not null, REFSNAME {_Varchar255Function}, DBNUMBER int default 0, BUFFERSIZE int default 0, ISTAKTIV int default 0",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TS7READCONFIGS",
                        $"ID int not null, REFSNAME {_Varchar255Function}, REFDBNUMBER int default 0, MPOSITION int default 0, BITPOSITION int default 0, TYP int default 0, REFDK {_Varchar255Function}, ISTAKTIV int default 0",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TS7WRITECONFIGS",
                        $"ID int not null, REFSNAME {_Varchar255Function}, REFDK {_Varchar255Function}, DBNUMBER int default 0, MPOSITION int default 0, BITPOSITION int default 0, TYP int default 0, ISTAKTIV int default 0",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TSCHEMA",
                        $"ID int not null, BEZ {_Varchar255Function}, SNAME {_Varchar255Function}, BXAML BLOB SUB_TYPE TEXT",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TUDPRECEIVE",
                        $"ID int not null, SNAME {_Varchar255Function} default '', PORT int default 0, IP varchar(20) default '255.255.255.255', REFSNAME {_Varchar255Function} default '', CRYPT int default 0, AKTIV int default 1",
                        "id", SiMon_Classes.DBConnectionType.Config)
            ' User rows carry a text password column and also PasswortHash and HashSalt as BLOBs
            ' without SUB_TYPE TEXT, so those two hold binary data, together with an iteration
            ' count.
            CreateTable(xcmd, "TUSER",
                        $"ID int not null, BENUTZERNAME {_Varchar255Function}, PASSWORT {_Varchar255Function}, STARTUPSCHEMA {_Varchar255Function}, RIGHTCONFIG int default 0, RIGHTUSER int default 0, RIGHTREGELN int default 0, RIGHTXAML int default 0, RIGHTDK int default 0, RIGHTCALC int default 0, USERXAMLTAG {_Varchar255Function}, PasswortHash BLOB, HashSalt BLOB, HashIterations int",
                        "id", SiMon_Classes.DBConnectionType.Config)
            CreateTable(xcmd, "TWWWSCHEMA",
                        $"ID int not null, SNAME {_Varchar255Function}, BEZ {_Varchar255Function}, BHTML BLOB SUB_TYPE TEXT",
                        "id", SiMon_Classes.DBConnectionType.Config)

            ' The XN system table name is resolved by connection type, so the config and history
            ' databases each get their own table with the same ID, BEZ, WERTNR, WERTTEXT layout.
            CreateTable(xcmd, SIMON.TableNames.getXNSystemNameByConnType(SiMon_Classes.DBConnectionType.Config),
                        $"ID int not null, BEZ {_Varchar255Function}, WERTNR int, WERTTEXT BLOB SUB_TYPE TEXT",
                        "id", SiMon_Classes.DBConnectionType.Config)

            ' This is the only table named in mixed case. DoesTableExist upper-cases its argument,
            ' so looking up "TConfigBACnetServerProp" searches the catalog for
            ' "TCONFIGBACNETSERVERPROP".
            CreateTable(xcmd, "TConfigBACnetServerProp",
                        $"REFDK {_Varchar255Function}, BACnetKey {_Varchar255Function}, BACnetType integer default 0",
                        "", SiMon_Classes.DBConnectionType.Config)

            ' Stores version "10.5" for the config database. This line is reached only if every
            ' CreateTable call above returned without an exception.
            schreibeXNSystem(New SiMon_Classes.clsXNSystem With {.BEZ = "version", .WERTTEXT = "10.5"}, SiMon_Classes.DBConnectionType.Config)
            ' Called only in the config path; the history method writes its version record without
            ' this call.
            SetXNSystemVariables()

            ' A fresh Config connection is assigned to the command before the index statements,
            ' replacing the one used for the tables. Finally releases whichever connection the
            ' command holds at that point.
            xcmd.Connection = GetNewFBConnection(SiMon_Classes.DBConnectionType.Config, True, "")
            ' Firebird matches double-quoted identifiers case-sensitively, so table and column
            ' names are written in uppercase. Two separate single-column indexes cover ID and
            ' SNAME.
            xcmd.CommandText = "CREATE INDEX ""INDEXIDDATAKONFIG"" ON ""TDATAKONFIG"" (""ID"")"
            xcmd.ExecuteNonQuery()
            xcmd.CommandText = "CREATE INDEX ""INDEXSNAMEDATAKONFIG"" ON ""TDATAKONFIG"" (""SNAME"")"
            xcmd.ExecuteNonQuery()
            ' The TLASTGANG index follows the TDATAKONFIG indexes in the same Try, so it is
            ' skipped whenever either of those fails.
            xcmd.CommandText = "CREATE UNIQUE INDEX ""INDEXUNIQUEIDLASTGANG"" ON ""TLASTGANG"" (""ID"")"
            xcmd.ExecuteNonQuery()

        Catch ex As Exception
            ' Catches a failure from any step, logs it and returns normally without rethrowing.
            ' For example, if the TFORMEL call throws, then TLASTGANG and every later table, the
            ' version record and all three indexes are skipped.
            modLogWrapperDB.LogError(ex, True, True)
        Finally
            ' The null-conditional operator guards the access to xcmd, and the reader argument is
            ' Nothing because this method opens no reader.
            ReleaseFBObjects(xcmd?.Connection, xcmd, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the history database. It creates four value tables, one per value type, each with
    ''' REFID, WERT and DATUM and no ID column. It then creates the XN system table, writes a
    ''' version record and adds one composite index per value table.
    ''' </summary>
    Public Overrides Sub CreateAllTablesInHistoryDatabase()
        Dim xcmd As New FirebirdSql.Data.FirebirdClient.FbCommand

        Try
            xcmd.Connection = GetNewFBConnection(SiMon_Classes.DBConnectionType.History, True, "")
            ' Boolean values are stored as smallint, the same type as LASTVALUEBOOL in
            ' TDATAKONFIG.
            CreateTable(xcmd, "TDATAWERTEBOOL", "REFID int not null, WERT smallint, DATUM timestamp",
                        "", SiMon_Classes.DBConnectionType.History)
            CreateTable(xcmd, "TDATAWERTEINT", "REFID int not null, WERT int, DATUM timestamp",
                        "", SiMon_Classes.DBConnectionType.History)
            ' Numeric values use the same numeric placeholder as LASTVALUENUMERIC in the config
            ' database, so values keep the same precision in both databases.
            CreateTable(xcmd, "TDATAWERTENUMERIC", $"REFID int not null, WERT {_Numeric18_6Function}, DATUM timestamp",
                        "", SiMon_Classes.DBConnectionType.History)
            CreateTable(xcmd, "TDATAWERTETEXT", $"REFID int not null, WERT {_VarcharMaxFunction}, DATUM timestamp",
                        "", SiMon_Classes.DBConnectionType.History)
            ' Same layout as the config XN system table, but the name is resolved for the History
            ' connection type.
            CreateTable(xcmd, SIMON.TableNames.getXNSystemNameByConnType(SiMon_Classes.DBConnectionType.History),
                        $"ID int not null, BEZ {_Varchar255Function}, WERTNR int, WERTTEXT BLOB SUB_TYPE TEXT",
                        "id", SiMon_Classes.DBConnectionType.History)

            ' Reached only if all five tables were created without an exception. Unlike the config
            ' path, SetXNSystemVariables is not called afterward.
            schreibeXNSystem(New SiMon_Classes.clsXNSystem With {.BEZ = "version", .WERTTEXT = "10.5"}, SiMon_Classes.DBConnectionType.History)

            ' As in the config method, a new History connection replaces the table-creation
            ' connection before the index statements run.
            xcmd.Connection = GetNewFBConnection(SiMon_Classes.DBConnectionType.History, True, "")
            ' Each index spans (REFID, DATUM), so rows for one REFID can be found and ordered by
            ' timestamp through the index. Because the statements run one after another, a failure
            ' on one index skips all later ones.
            xcmd.CommandText = "CREATE INDEX ""INDEXIDDATUMBOOL"" ON ""TDATAWERTEBOOL"" (""REFID"", ""DATUM"")"
            xcmd.ExecuteNonQuery()
            xcmd.CommandText = "CREATE INDEX ""INDEXIDDATUMINT"" ON ""TDATAWERTEINT"" (""REFID"", ""DATUM"")"
            xcmd.ExecuteNonQuery()
            xcmd.CommandText = "CREATE INDEX ""INDEXIDDATUMNUMERIC"" ON ""TDATAWERTENUMERIC"" (""REFID"", ""DATUM"")"
            xcmd.ExecuteNonQuery()
            xcmd.CommandText = "CREATE INDEX ""INDEXIDDATUMTEXT"" ON ""TDATAWERTETEXT"" (""REFID"", ""DATUM"")"
            xcmd.ExecuteNonQuery()

        Catch ex As Exception
            ' Logs and returns without rethrowing, just like the config method. A failure on
            ' TDATAWERTEINT, for example, also skips the numeric and text tables, the XN table,
            ' the version record and all indexes.
            modLogWrapperDB.LogError(ex, True, True)
        Finally
            ReleaseFBObjects(xcmd?.Connection, xcmd, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when the catalog has a row for the name, -1 when the query ran but found no row or
    ''' a NULL name, and -99 on any exception. For a table absent from the catalog, Read returns
    ''' False and the result stays -1.
    ''' </summary>
    Public Overrides Function DoesTableExist(tabelle_name As String, conntype As SiMon_Classes.DBConnectionType) As Integer
        Dim FBReader As FirebirdSql.Data.FirebirdClient.FbDataReader = Nothing
        Dim xcmd As New FirebirdSql.Data.FirebirdClient.FbCommand
        ' The name is bound as a parameter rather than concatenated into the SQL.
        ' RDB$RELATION_NAME is a fixed-length CHAR column, and CHAR comparison ignores trailing
        ' pad blanks, so the unpadded name still matches.
        Dim querystring As String = "SELECT RDB$RELATION_NAME FROM RDB$RELATIONS WHERE RDB$RELATION_NAME = @tablename"
        Dim functionReturnValue As Integer = 0

        Try
            xcmd.CommandText = querystring
            ' Upper-casing matches how Firebird stores unquoted identifiers in the catalog. A
            ' Nothing tabelle_name throws here and yields -99.
            xcmd.Parameters.AddWithValue("@tablename", tabelle_name.ToUpper)
            xcmd.Connection = GetNewFBConnection(conntype, True, "")
            FBReader = xcmd.ExecuteReader
            ' Setting -1 only after ExecuteReader succeeds separates "query ran, no match" from
            ' the -99 failure case.
            functionReturnValue = -1

            If FBReader.Read Then
                ' A row whose RDB$RELATION_NAME is DBNull leaves the result at -1.
                If Not SiMon_Classes.PortingFromFramework.IsDBNull(FBReader("RDB$RELATION_NAME")) Then
                    Dim currentTablename As String
                    currentTablename = FBReader("RDB$RELATION_NAME").ToString
                    functionReturnValue = 0
                End If
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, True)
            ' -99 separates connection or query failures from a confirmed absence (-1), so callers
            ' can tell "missing" from "could not check".
            functionReturnValue = -99
        Finally
            ' FBReader is still Nothing if the connection or ExecuteReader failed, and it is
            ' passed on in that state.
            ReleaseFBObjects(xcmd.Connection, xcmd, FBReader)
        End Try

        ' Callers must compare against 0 specifically. Converted to Boolean in Visual Basic, 0
        ' becomes False and both -1 and -99 become True, which is the reverse of "exists".
        Return functionReturnValue
    End Function

End Class
