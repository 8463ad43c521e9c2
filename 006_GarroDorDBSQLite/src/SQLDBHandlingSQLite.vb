' Implements the program's database handler on SQLite. Each database kind (config, history or
' data) is a separate file, and its connection string is built from a file name. Every query
' method opens its own connection through GetNewSqliteConnection, builds its SQL and parameters,
' and releases the connection, command and reader in a Finally block through ReleaseSqliteObjects.
' Errors are logged and a fallback value is returned instead of being rethrown. Schema setup runs
' in a fixed order: tables first, then the XNSystem version row, then the indices. Each step
' reports 1, -1 or -99, and the results are summed.
Imports Microsoft.Data.Sqlite
Imports GarroDor.DB
Imports SiMon_Classes
Imports CryptoLib
Imports System.Security.Cryptography
Imports Microsoft.Extensions.DependencyInjection
Imports SiMon_Common

Partial Public Class SQLDBHandlingSQLite
    Inherits SIMON.SQLDBHandlingBase
    Public Sub New(ByVal iniOutput As clsIniOutput, serviceManager As SIMON.IDBHandlerServiceManager, Optional CallBaseInit As Boolean = True)
        MyBase.New(iniOutput, serviceManager, CallBaseInit, False)
    End Sub
    Public Const ExecuteBlockGroupCount As Integer = 1000
    Public Const ExecuteBlockMaxLength As Long = 200000

    'SQLite has a hard limit on SQLITE_MAX_VARIABLE_NUMBER by default. Starting with SQLite 3.32.0, that was raised to 32,766. Previously it was 999 for years and years.
    'https://www.sqlite.org/limits.html#max_variable_number
    Public Const ExecuteBlockMaxParams As Long = 2100
#Region "Public Properties"
    ''' <summary>
    ''' The type names below are used to build table definitions; SQLite stores BLOB and date values
    ''' under TEXT affinity here.
    ''' </summary>
    Private Shared _TextDatatype As String = "TEXT"
    Public Shared ReadOnly Property TextDatatype As String
        Get
            Return _TextDatatype
        End Get
    End Property
    Private Shared _BlobDatatype As String = "TEXT"
    Public Shared ReadOnly Property BlobDatatype As String
        Get
            Return _BlobDatatype
        End Get
    End Property
    ''' <summary>
    ''' Dates are kept as text, so Datum range filters compare strings, which only orders correctly
    ''' when every stored value has the same format.
    ''' </summary>
    Private Shared _DateTimeDatatype As String = "TEXT"
    Public Shared ReadOnly Property DateTimeDatatype As String
        Get
            Return _DateTimeDatatype
        End Get
    End Property
    Private Shared _NumericDatatype As String = "REAL"
    Public Shared ReadOnly Property NumericDatatype As String
        Get
            Return _NumericDatatype
        End Get
    End Property
    Private Shared _IntegerDatatype As String = "INTEGER"
    Public Shared ReadOnly Property IntegerDatatype As String
        Get
            Return _IntegerDatatype
        End Get
    End Property
    ''' <summary>
    ''' SQLite has no boolean column type, so booleans are stored as INTEGER 0/1.
    ''' </summary>
    Private Shared _BooleanDatatype As String = "INTEGER"
    Public Shared ReadOnly Property BooleanDatatype As String
        Get
            Return _BooleanDatatype
        End Get
    End Property
    Private Shared _PrimaryKey As String = "PRIMARY KEY"
    Public Shared ReadOnly Property PrimaryKey As String
        Get
            Return _PrimaryKey
        End Get
    End Property
    ''' <summary>
    ''' AutoIncText below does not include this keyword.
    ''' </summary>
    Private Shared _Autoincrement As String = "AUTOINCREMENT"
    Public Shared ReadOnly Property Autoincrement As String
        Get
            Return _Autoincrement
        End Get
    End Property
    ''' <summary>
    ''' Shared initializers run in declaration order, so this works only while the INTEGER and
    ''' PRIMARY KEY fields stay above it; it yields "INTEGER PRIMARY KEY", which makes the column an
    ''' alias of the rowid so SQLite assigns values itself.
    ''' </summary>
    Private Shared _AutoIncText As String = String.Format("{0} {1}", IntegerDatatype, PrimaryKey)
    Public Shared ReadOnly Property AutoIncText As String
        Get
            Return _AutoIncText
        End Get
    End Property
    ''' <summary>
    ''' Builds a composite key clause, e.g. ("REFID", "DATUM") gives "PRIMARY KEY(REFID, DATUM)";
    ''' column names are inserted as given, without quoting, and no arguments give "PRIMARY KEY()".
    ''' </summary>
    Public Shared Function PrimaryKeys(ParamArray columns() As String) As String
        Dim strList As String = String.Join(", ", columns)
        Return String.Format("PRIMARY KEY({0})", strList)
    End Function
#End Region

    ''' <summary>
    ''' Is reading the count of all values from the TDATAWerte.. tables for the corresponding data config entry
    ''' </summary>
    ''' <param name="dk"></param>
    ''' <returns></returns>
    ''' <remarks>Will not check if value count is same as it is in hash table</remarks>
    Public Overrides Function GetHistoryValueCount(ByVal dk As clsDataKonfig) As Integer
        ' Returns -1 when no table name can be derived, the count on success, and stays 0 when
        ' anything throws.
        Dim result As Integer = 0
        ' Created outside the Try so the Finally block can reach cmd.Connection even after an
        ' early return.
        Dim cmd As New SqliteCommand
        Try
            Dim myTableName As String = SIMON.TableNames.GetHistoryValueTableName(dk)
            If String.IsNullOrWhiteSpace(myTableName) Then
                ' The Finally block still runs here; cmd.Connection is still Nothing, so the
                ' release call skips it.
                Return -1
            End If

            cmd.Connection = GetNewSqliteConnection(DBConnectionType.History)
            cmd.CommandText = "SELECT COUNT(*)"
            ' The table name cannot be a parameter, so it is concatenated; only refid is bound.
            cmd.CommandText &= " FROM " & myTableName

            ' Nach ID filtern
            cmd.CommandText &= " WHERE refid=@refid"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@refid", dk.ID)
            ' COUNT(*) comes back as a 64-bit value; a count beyond Int32 range makes Convert
            ' throw, which is logged and leaves 0.
            result = Convert.ToInt32(cmd.ExecuteScalar())
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, Nothing)
        End Try

        Return result

    End Function
    ''' <summary>
    ''' Is reading the count of all values from the TDATAWerte.. tables for the corresponding data config entry in a given timespan
    ''' </summary>
    ''' <param name="dk"></param>
    ''' <returns></returns>
    ''' <remarks>Will not check if value count is same as it is in hash table</remarks>
    Public Overrides Function GetHistoryValueCount(ByVal dk As clsDataKonfig, Optional ByVal Von As Date = Nothing, Optional ByVal Bis As Date = Nothing) As Integer
        ' Same return convention as the overload above: -1 for no table, 0 on error.
        Dim result As Integer = 0
        Dim cmd As New SqliteCommand
        Try
            ' A Date that is Nothing already equals Date.MinValue, so omitted bounds become
            ' MinValue and MaxValue and the filter covers all rows.
            If Von = Nothing Then Von = Date.MinValue
            If Bis = Nothing Then Bis = Date.MaxValue

            Dim myTableName As String = SIMON.TableNames.GetHistoryValueTableName(dk)
            If String.IsNullOrWhiteSpace(myTableName) Then
                Return -1
            End If

            cmd.Connection = GetNewSqliteConnection(DBConnectionType.History)
            cmd.CommandText = "SELECT COUNT(*)"
            cmd.CommandText &= " FROM " & myTableName

            ' Nach ID filtern
            cmd.CommandText &= " WHERE refid=@refid"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@refid", dk.ID)

            ' BETWEEN includes both ends.
            cmd.CommandText &= " AND (Datum BETWEEN @von AND @bis)"
            cmd.Parameters.AddWithValue("@von", Von)
            cmd.Parameters.AddWithValue("@bis", Bis)

            result = Convert.ToInt32(cmd.ExecuteScalar())
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, Nothing)
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Returns every value of one data config entry in the range as a single string of "datum$wert"
    ''' pairs joined by "#", e.g. two rows give "d1$1.5#d2$2"; with no rows group_concat yields NULL
    ''' and "" is returned.
    ''' </summary>
    Public Overrides Function GetHistoryValuesSingleString(ByVal ID As Long, Von As Date, Bis As Date) As String
        Dim result As String = ""
        Dim cmd As New SqliteCommand
        Dim dr As SqliteDataReader = Nothing
        Try
            '#Wert1(Datum,Wert)#Wert2(Datum,Wert)

            cmd.CommandText = "SELECT group_concat(datum||'$'||Wert2, '#') AS ResultString FROM (SELECT datum"
            Dim CustomDatumWert As String = ""

            ' The value table is chosen by the entry's value type; any other type leaves the FROM
            ' clause out, so execution fails, the error is logged and "" is returned.
            Select Case MyBase.getValueTypDataKonfigFromID(ID)
                Case clsDataKonfig.DataKonfigTyp._Integer
                    ' Stored integers are scaled by the entry's decimal count, e.g. 1234 with
                    ' getDez = 2 becomes 12.34.
                    cmd.CommandText &= " " & CustomDatumWert & ",CAST(Wert / POWER(10, " & MyBase.getDez(ID) & ") as numeric(18,6)) AS Wert2" &
                                                                     " FROM TDataWerteInt"
                Case clsDataKonfig.DataKonfigTyp._Bool
                    cmd.CommandText &= " " & CustomDatumWert & ",CAST(Wert as numeric(18,6)) AS Wert2" &
                                                                    " FROM TDataWerteBool"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    cmd.CommandText &= " " & CustomDatumWert & ",Wert as Wert2" &
                                                                    " FROM TDataWerteNumeric"
                Case clsDataKonfig.DataKonfigTyp._String
                    cmd.CommandText &= " " & CustomDatumWert & ",Wert as Wert2" &
                                                                    " FROM TDataWerteText"
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    cmd.CommandText &= " " & CustomDatumWert & ",Wert as Wert2" &
                                                                     " FROM TDataWerteDateTime"
            End Select

            ' The closing parenthesis ends the inner SELECT that group_concat reads from.
            cmd.CommandText &= " WHERE refID=@ID AND (Datum BETWEEN @von AND @bis))"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", ID)
            cmd.Parameters.AddWithValue("@von", Von)
            cmd.Parameters.AddWithValue("@bis", Bis)

            cmd.Connection = Me.GetNewSqliteConnection(DBConnectionType.History)
            dr = cmd.ExecuteReader

            Dim RetCurrentValueTyp As clsDataKonfig.DataKonfigTyp
            RetCurrentValueTyp = MyBase.getValueTypDataKonfigFromID(ID)
            ' The aggregate produces one row, so the loop sets result at most once.
            While dr.Read
                If Not (PortingFromFramework.IsDBNull(dr("ResultString"))) Then result = dr("ResultString").ToString
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, dr)
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Returns Nothing on failure; ExMessage is filled either by the Sqlite method below or by this
    ''' catch.
    ''' </summary>
    Public Overrides Function GetNewConnection(ConnType As SiMon_Classes.DBConnectionType, Optional ByVal GenerateLogOnException As Boolean = True, Optional ByRef ExMessage As String = "") As IDbConnection
        Try
            Return GetNewSqliteConnection(ConnType, GenerateLogOnException, ExMessage)
        Catch ex As Exception
            If GenerateLogOnException Then LogError(ex, True, False)
            ExMessage = ex.Message
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Returns an already opened connection that the caller owns and must release through
    ''' ReleaseSqliteObject(s); on failure returns Nothing, logs if asked, passes the message back
    ''' through ExMessage and also writes the exception to the console.
    ''' </summary>
    Public Function GetNewSqliteConnection(Optional ByVal ConnType As SiMon_Classes.DBConnectionType = SiMon_Classes.DBConnectionType.Config, Optional ByVal GenerateLogOnException As Boolean = True, Optional ByRef ExMessage As String = "") As SqliteConnection
        Try
            Dim myConnectionString As String = GetNewConnectionString(ConnType)
            Dim myConnection As New SqliteConnection(myConnectionString)
            myConnection.Open()
            Return myConnection
        Catch ex As Exception
            If GenerateLogOnException Then LogError(ex, True, False)
            ExMessage = ex.Message
            Console.WriteLine(ex)
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Returns "" for any connection type other than Config, History or Data, and also when
    ''' building fails.
    ''' </summary>
    Public Overrides Function GetNewConnectionString(ConnType As SiMon_Classes.DBConnectionType) As String
        Dim Result As String = ""
        Try

            Dim DatabaseFilename As String = ""
            Select Case ConnType
                Case SiMon_Classes.DBConnectionType.Config
                    DatabaseFilename = FullInitInfo.GLOBAL.DBNameC
                Case SiMon_Classes.DBConnectionType.History
                    DatabaseFilename = FullInitInfo.GLOBAL.DBNameH
                Case SiMon_Classes.DBConnectionType.Data
                    DatabaseFilename = FullInitInfo.GLOBAL.DBNameD
                Case Else
                    Return Result
            End Select

            Dim DBFilePathAndName As String = String.Format("Data source={0}", DatabaseFilename)
            ' ReadWriteCreate creates the database file when it does not exist, which lets
            ' initialisation start from an empty file; the shared cache lets connections in this
            ' process share one page cache.
            Dim myConnectionString As String = (New SqliteConnectionStringBuilder(DBFilePathAndName) With {
                                                .Mode = SqliteOpenMode.ReadWriteCreate,
                                                .Cache = SqliteCacheMode.Shared
                                                }).ToString()

            Result = myConnectionString
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' DirectCast throws if the object is not the SQLite type; only the local copy is set to
    ''' Nothing, so the caller's variable keeps its reference.
    ''' </summary>
    Public Overrides Sub ReleaseDBObject(ByRef someConnection As IDbConnection)
        Dim myConnection As SqliteConnection = DirectCast(someConnection, SqliteConnection)
        ReleaseSqliteObject(myConnection)
    End Sub
    Public Overrides Sub ReleaseDBObject(ByRef someCommand As IDbCommand)
        Dim myCommand As SqliteCommand = DirectCast(someCommand, SqliteCommand)
        ReleaseSqliteObject(myCommand)
    End Sub
    Public Overrides Sub ReleaseDBObject(ByRef someReader As IDataReader)
        Dim myReader As SqliteDataReader = DirectCast(someReader, SqliteDataReader)
        ReleaseSqliteObject(myReader)
    End Sub
    ''' <summary>
    ''' Releases the connection, then the command, then the reader; because the parameters are
    ''' ByRef, the caller's variables end up Nothing, so a second call does nothing.
    ''' </summary>
    Public Overloads Sub ReleaseSqliteObjects(ByRef someConnection As SqliteConnection, ByRef someCommand As SqliteCommand, Optional ByRef someReader As SqliteDataReader = Nothing)

        Try
            'END  "Conn" Objekt auflösen:

            If Not someConnection Is Nothing Then
                ReleaseSqliteObject(someConnection)
            End If

            If Not someCommand Is Nothing Then
                ReleaseSqliteObject(someCommand)
            End If
            If Not someReader Is Nothing Then
                ReleaseSqliteObject(someReader)
            End If
            'END  "Conn" Objekt auflösen.
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

    End Sub
    ''' <summary>
    ''' Closes, disposes and clears the caller's reference; errors are logged, not thrown.
    ''' </summary>
    Public Overloads Sub ReleaseSqliteObject(ByRef connection As SqliteConnection)
        Try
            If connection Is Nothing Then Return

            connection.Close()
            connection.Dispose()
            connection = Nothing
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

    End Sub
    ''' <summary>
    ''' Commands have no Close, so they are only disposed.
    ''' </summary>
    Public Overloads Sub ReleaseSqliteObject(ByRef connection As SqliteCommand)
        Try
            If connection Is Nothing Then Return

            connection.Dispose()
            connection = Nothing
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

    End Sub
    ''' <summary>
    ''' Same pattern as for connections: close, dispose, then clear the caller's reference.
    ''' </summary>
    Public Overloads Sub ReleaseSqliteObject(ByRef connection As SqliteDataReader)
        Try
            If connection Is Nothing Then Return

            connection.Close()
            connection.Dispose()
            connection = Nothing
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

    End Sub
    ''' <summary>
    ''' The summed initialisation result is discarded here; only the log shows whether setup
    ''' succeeded.
    ''' </summary>
    Public Overrides Sub CreateAllTablesInConfigDatabase()
        InitialiseConfigDb()
    End Sub
    Public Overrides Sub CreateAllTablesInHistoryDatabase()
        InitialiseHistoryDb()
    End Sub

#Region "Database Initialisation"
    ''' <summary>
    ''' Starts at -3, and each of the three steps adds 1 on success, -1 on a shortfall or -99 on an
    ''' exception, so 0 means all succeeded; e.g. one missing table gives -3 - 1 + 1 + 1 = -2.
    ''' </summary>
    Friend Function InitialiseConfigDb() As Integer
        Dim myInitResult = -3

        Try
            'Create config table(s).
            myInitResult += CreateConfigDbTables()

            'Fill XNSystem table with data.
            myInitResult += InitialiseConfigXNSystem()

            'Create config table indices.
            myInitResult += CreateConfigDbTableIndices()
        Catch ex As Exception
            LogError(ex, True, True)
        End Try

        Return myInitResult
    End Function
    ''' <summary>
    ''' Same scoring as the config setup: 0 only when tables, version row and indices all succeed.
    ''' </summary>
    Friend Function InitialiseHistoryDb() As Integer
        Dim myInitResult = -3

        Try
            'Create history table(s).
            myInitResult += CreateHistoryDbTables()

            'Fill XNSystem table with data.
            myInitResult += InitialiseHistoryXNSystem()

            'Create history table indices.
            myInitResult += CreateHistoryDbTableIndices()
        Catch ex As Exception
            LogError(ex, True, True)
        End Try

        Return myInitResult
    End Function
    ''' <summary>
    ''' Uses one config connection for every CREATE TABLE and expects the returned count to be
    ''' exactly 50; any other count returns -1.
    ''' </summary>
    Private Function CreateConfigDbTables() As Integer

        Dim cmd As New SqliteCommand

        Try
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config)

            Dim myConfigTableCount As Integer = 50
            Dim myUpdateCount As Integer = CreateConfigTables(cmd)

            LogInfo(String.Format("{0} config tables have been created", myUpdateCount), True, True)
            If myUpdateCount <> myConfigTableCount Then
                LogInfo(String.Format("[WARN] Not all expected config tables were created, expected tables: {0}", myConfigTableCount), True, True)
                Return -1
            End If

            Return 1
        Catch ex As Exception
            LogError(ex, True, True)
            Return -99
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Writes the current program version into the config database's XNSystem table, then calls
    ''' SetXNSystemVariables.
    ''' </summary>
    Private Function InitialiseConfigXNSystem() As Integer

        Try
            schreibeXNSystem(New clsXNSystem With {.BEZ = "version", .WERTTEXT = SIMON.SimonVersionInfo.CurrentVersion}, DBConnectionType.Config)
            SetXNSystemVariables()

            Return 1
        Catch ex As Exception
            LogError(ex, True, True)
            Return -99
        End Try

    End Function
    Private Function CreateConfigDbTableIndices() As Integer
        Try

            ' CREATE INDEX returns 0 rows and a failure -999, so the sum is 0 only when every
            ' index was created.
            Dim myConfigIndexCreateCount As Integer = 0
            myConfigIndexCreateCount += DoExecuteNonQuery("CREATE INDEX ""INDEXIDDATAKONFIG"" ON ""TDATAKONFIG"" (""ID"")", DBConnectionType.Config)
            myConfigIndexCreateCount += DoExecuteNonQuery("CREATE INDEX ""INDEXSNAMEDATAKONFIG"" ON ""TDATAKONFIG"" (""SNAME"")", DBConnectionType.Config)
            ' Being UNIQUE, this index fails on a TLASTGANG table that already holds duplicate
            ' IDs, which pushes the sum below 0.
            myConfigIndexCreateCount += DoExecuteNonQuery("CREATE UNIQUE INDEX ""RDB$1"" ON ""TLASTGANG"" (""ID"")", DBConnectionType.Config)

            ' Any failed CREATE INDEX adds -999, so any nonzero sum means at least one index is
            ' missing.
            If myConfigIndexCreateCount <> 0 Then
                LogInfo("[WARN] Not all config table indices have been created!", True, True)
                Return -1
            End If

            Return 1
        Catch ex As Exception
            LogError(ex, True, True)
            Return -99
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as the config tables, but exactly 5 history tables are expected.
    ''' </summary>
    Private Function CreateHistoryDbTables() As Integer
        Dim cmd As New SqliteCommand

        Try
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.History)

            Dim myHistoryTableCount As Integer = 5
            Dim myUpdateCount As Integer = CreateHistoryTables(cmd)

            LogInfo(String.Format("{0} history tables have been created", myUpdateCount), True, True)
            If myUpdateCount <> myHistoryTableCount Then
                LogInfo(String.Format("[WARN] Not all expected history tables were created, expected tables: {0}", myHistoryTableCount), True, True)
                Return -1
            End If

            Return 1
        Catch ex As Exception
            LogError(ex, True, True)
            Return -99
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function
    Private Function InitialiseHistoryXNSystem() As Integer

        Try
            ' Unlike the config setup, only the version row is written; no XNSystem variables are
            ' set afterwards.
            schreibeXNSystem(New clsXNSystem With {.BEZ = "version", .WERTTEXT = SIMON.SimonVersionInfo.CurrentVersion}, DBConnectionType.History)

            Return 1
        Catch ex As Exception
            LogError(ex, True, True)
            Return -99
        End Try
    End Function
    Private Function CreateHistoryDbTableIndices() As Integer
        Try

            ' As for the config indices: 0 rows per CREATE INDEX, -999 per failure.
            Dim myHistoryIndexCreateCount As Integer = 0
            ' Each index covers REFID then DATUM, which matches the refid filter plus Datum range
            ' used by the count and string queries.
            myHistoryIndexCreateCount += DoExecuteNonQuery("CREATE INDEX ""INDEXIDDATUMBOOL"" ON ""TDATAWERTEBOOL"" (""REFID"", ""DATUM"")", DBConnectionType.History)
            myHistoryIndexCreateCount += DoExecuteNonQuery("CREATE INDEX ""INDEXIDDATUMINT"" ON ""TDATAWERTEINT"" (""REFID"", ""DATUM"")", DBConnectionType.History)
            myHistoryIndexCreateCount += DoExecuteNonQuery("CREATE INDEX ""INDEXIDDATUMNUMERIC"" ON ""TDATAWERTENUMERIC"" (""REFID"", ""DATUM"")", DBConnectionType.History)
            myHistoryIndexCreateCount += DoExecuteNonQuery("CREATE INDEX ""INDEXIDDATUMTEXT"" ON ""TDATAWERTETEXT"" (""REFID"", ""DATUM"")", DBConnectionType.History)

            If myHistoryIndexCreateCount <> 0 Then
                LogInfo("[WARN] Not all history table indices have been created!", True)
                Return -1
            End If

            Return 1
        Catch ex As Exception
            LogError(ex, True, True)
            Return -99
        End Try
    End Function
#End Region


End Class
