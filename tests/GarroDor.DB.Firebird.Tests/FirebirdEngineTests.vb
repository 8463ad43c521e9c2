Imports System.Reflection
Imports System.Threading.Tasks.Dataflow
Imports FirebirdSql.Data.FirebirdClient
Imports Microsoft.Extensions.DependencyInjection
Imports GarroDor.DB.Firebird
Imports SIMON
Imports SiMon_Classes
Imports SiMon_Common.DependencyInjection
Imports Simon_MobileAppWebsocketVBHandler
Imports Xunit

''' <summary>Websocket sender that sends nothing (the test has no clients).</summary>
Public Class SilentSender
    Inherits DispatchProxy
    ''' <summary>
    ''' Each call made through the proxied IHostWebsocketSender ends here. It does no work and
    ''' returns Nothing, whichever method was called, so the engine's websocket sends go nowhere.
    ''' </summary>
    Protected Overrides Function Invoke(targetMethod As MethodInfo, args As Object()) As Object
        Return Nothing
    End Function
End Class

''' <summary>
''' Runs against the Firebird 3 server that .ci/firebird.sh installs and starts; it reads
''' SIMON_FB_DATABASE and SIMON_FB_PASSWORD (SIMON_FB_HOST, SIMON_FB_USER: 127.0.0.1, SYSDBA)
''' and does nothing when they are unset. Config and history go to two databases, as simon.jini's
''' DBNameC and DBNameH set them: SIMON_FB_DATABASE and a .history.fdb beside it.
''' </summary>
Public Class FirebirdEngineTests
    ''' <summary>
    ''' The write pipeline and the engine share this cache, and both queue value writes on its
    ''' DBStack. No host module drains that stack here, so the tests take the items off themselves.
    ''' xUnit makes a new instance for each Fact, so each test starts with an empty stack.
    ''' </summary>
    Private ReadOnly _StackCache As New DBStackCache()
    ''' <summary>
    ''' OpenEmptyDatabases sets this field. The IDBHandler factory registered there reads the field
    ''' when it is invoked, not when it is registered, so a resolution made after the assignment
    ''' gets the engine built there.
    ''' </summary>
    Private _Db As SQLDBHandlingBase

    <Fact>
    Public Sub EmptyDatabases_GetSchema_ValueUserAndNeuralNetAreWrittenAndReadBack()
        ' Two empty databases on every run; as the host does: a clsIniOutput of DB type Firebird, then New SQLDBHandlingFirebird as DBGenerationService.GetDB makes it.
        Dim db = OpenEmptyDatabases("")
        ' Nothing means SIMON_FB_DATABASE or SIMON_FB_PASSWORD is unset. The test then passes
        ' without contacting any server.
        If db Is Nothing Then Return
        ' This is a second connection string, to the config database alone: the empty suffix left
        ' SIMON_FB_DATABASE unchanged. The host and user fall back exactly as in
        ' OpenEmptyDatabases. Pooling is off, so closing the connection really ends its
        ' attachment.
        Dim cs = New FbConnectionStringBuilder With {.DataSource = If(Environment.GetEnvironmentVariable("SIMON_FB_HOST"), "127.0.0.1"), .Database = Environment.GetEnvironmentVariable("SIMON_FB_DATABASE"),
                                                     .UserID = If(Environment.GetEnvironmentVariable("SIMON_FB_USER"), "SYSDBA"), .Password = Environment.GetEnvironmentVariable("SIMON_FB_PASSWORD"), .Pooling = False}.ToString()

        ' schema
        Assert.True(db.ConnectionTestSuccessful)
        ' The test expects DoesTableExist to answer 0 for a table that schema creation made. The
        ' config table is checked in the config database and the numeric history table in the
        ' history database.
        Assert.Equal(0, db.DoesTableExist("TDATAKONFIG", DBConnectionType.Config))
        Assert.Equal(0, db.DoesTableExist("TDATAWERTENUMERIC", DBConnectionType.History))
        ' New databases run every upgrade step. Adding a step changes the version they end at, so
        ' this expected text has to follow the newest step.
        Assert.Equal("10.27", db.ReadTableXNSystemVarTXT("version", "0", DBConnectionType.Config)) ' created at 10.5, then every upgrade step
        ' TLASTGANG's own unique index (besides the one of its column constraint, named RDB$n)
        Using conn As New FbConnection(cs)
            conn.Open()
            ' Counts the unique indexes on TLASTGANG in the system table RDB$INDICES. Names
            ' starting with RDB$ belong to indexes the server generates for constraints, so they
            ' are excluded. Exactly one named unique index must remain.
            Assert.Equal(1, CInt(New FbCommand("SELECT COUNT(*) FROM RDB$INDICES WHERE RDB$RELATION_NAME = 'TLASTGANG' AND RDB$UNIQUE_FLAG = 1 AND RDB$INDEX_NAME NOT STARTING WITH 'RDB$'", conn).ExecuteScalar()))
        End Using

        ' a data point and its value
        db.WriteDataKonfigs(enumDKWriteType.upsertFullBySName.GetDKWriteInput(),
                            New List(Of clsDataKonfig) From {New clsDataKonfig With {.sName = "T1", .bez = "Temp", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric,
                                                                                    .history = clsDataKonfig.enumHistory.HistoryAndLastValue}})
        ' Rebuilds the engine's data point cache from the stored rows. This makes "T1" carry the
        ' ID the database assigned, and SchreibeDataWert2DB_ByDataKonfig below works on this
        ' cached object.
        db._newDataConfigCache = New clsObservableConcurrentDictionary(Of String, clsDataKonfig)(db.LoadDataKonfig()) ' as the host's cache does
        Dim dk = db._newDataConfigCache("T1")
        Dim at = New Date(2026, 1, 2, 3, 4, 5)
        ' Only queues the value. It reaches the config and history tables when the loop below
        ' executes the stacked items.
        db.SchreibeDataWert2DB_ByDataKonfig(dk, dk.valuetyp, at, _WertNumeric:=21.5)
        Dim item As DbDkWriteArgs = Nothing
        ' TryReceive returns False once the stack is empty, which ends the loop. Each item gets
        ' new config and history connections.
        While _StackCache.DBStack.TryReceive(item)
            db.ExecuteDBStackItem(item, db.GetNewConnection(DBConnectionType.Config), db.GetNewConnection(DBConnectionType.History), False)
        End While
        ' The value is read from a fresh load of the config rows, not from the cached dk, so it
        ' proves the last-value write reached the database.
        Assert.Equal(21.5, db.LoadDataKonfig()("T1").lastvaluenumeric)
        ' the history readers, as the host's history requests call them
        Assert.Equal(21.5, Assert.Single(db.LoadAllWerteByDataKonfig(dk.ID)).WertNumeric)
        ' The range runs from one hour before to one hour after the write time, so the single
        ' stored row falls inside it.
        Assert.Equal(21.5, Assert.Single(db.LoadAllWerteByDataKonfigAndREALTime(dk.ID, at.AddHours(-1), at.AddHours(1))).WertNumeric)
        ' Reads at most 10 of the newest rows. Wert goes through CDbl before it is compared with
        ' 21.5.
        Assert.Equal(21.5, CDbl(Assert.Single(db.LoadWerteByDataKonfigAndTop(dk.ID, 10)).Wert))
        ' the export's history string, inside and outside the range
        Assert.Equal("2026-01-02 03:04:05.0000$21.500000", db.GetHistoryValuesSingleString(dk.ID, at.AddHours(-1), at.AddHours(1)))
        ' The range starts one hour after the only stored value, so it holds nothing. The expected
        ' result is then an empty text, not Nothing.
        Assert.Equal("", db.GetHistoryValuesSingleString(dk.ID, at.AddHours(1), at.AddHours(2)))

        ' a user, found by login
        Dim anna As New clsUser With {.Benutzername = "anna"}
        ' The password is set on the object before schreibeUser stores it. The two logins below
        ' then check the stored credentials: the right password returns the user and a wrong one
        ' returns Nothing.
        anna.SetPassword("secret")
        db.schreibeUser(anna)
        ' The ?. operator turns a failed login into Nothing instead of an exception, so a failure
        ' shows up as an assertion mismatch.
        Assert.Equal("anna", db.UserLoginWithUserReturningWithDB("anna", "secret")?.Benutzername)
        Assert.Null(db.UserLoginWithUserReturningWithDB("anna", "wrong"))

        ' a neural net not trained yet (no weights): inserted, then updated in its row
        Dim net As New clsConfigNeuralNet With {.sname = "NN1", .bez = "first", .TrainLastDate = at}
        ' The first save of a net with no ID inserts a row and is expected to return 1. It also
        ' gives net.ID the new row's key, which the next assertion checks.
        Assert.Equal(1, db.schreibeNeuralNetwork(net))
        Assert.True(net.ID > 0)
        net.bez = "second"
        ' With an ID set, the second save must update the same row. Assert.Single on the loaded
        ' nets catches a second insert, and the bez check confirms the update.
        Assert.Equal(1, db.schreibeNeuralNetwork(net))
        Assert.Equal("second", Assert.Single(db.LoadNeuralNetConfig()).bez)
    End Sub

    ''' <summary>
    ''' Two empty databases and a SQLDBHandlingFirebird on them: SIMON_FB_DATABASE itself, or, with a
    ''' suffix, a name beside it, so that no test's open connections hold another's database;
    ''' Nothing when SIMON_FB_DATABASE or SIMON_FB_PASSWORD is unset.
    ''' </summary>
    Private Function OpenEmptyDatabases(suffix As String) As SQLDBHandlingBase
        ' When this variable is set, it names the config database; a suffix can derive a sibling
        ' name from it.
        Dim dbName = Environment.GetEnvironmentVariable("SIMON_FB_DATABASE")
        Dim pass = Environment.GetEnvironmentVariable("SIMON_FB_PASSWORD")
        ' Either variable unset or empty makes every test in this class return early.
        If String.IsNullOrEmpty(dbName) OrElse String.IsNullOrEmpty(pass) Then Return Nothing
        ' Example: a database named x.fdb and suffix "rows" give x.rows.fdb. An empty suffix keeps
        ' x.fdb, so only the first test uses that name.
        If suffix <> "" Then dbName = IO.Path.ChangeExtension(dbName, $".{suffix}.fdb")
        Dim host = If(Environment.GetEnvironmentVariable("SIMON_FB_HOST"), "127.0.0.1")
        Dim user = If(Environment.GetEnvironmentVariable("SIMON_FB_USER"), "SYSDBA")
        ' The history file sits beside the config file: x.fdb gives x.history.fdb, and x.rows.fdb
        ' gives x.rows.history.fdb.
        Dim histName = IO.Path.ChangeExtension(dbName, ".history.fdb")
        For Each name In {dbName, histName}
            ' One connection string per database file. Pooling is off so that no idle pooled
            ' connection keeps an attachment after use.
            Dim one = New FbConnectionStringBuilder With {.DataSource = host, .Database = name, .UserID = user, .Password = pass, .Pooling = False}.ToString()
            Try
                ' Dropping first lets each run start with empty databases. Any failure of the drop
                ' is ignored, so a real problem surfaces from CreateDatabase instead.
                FbConnection.DropDatabase(one)
            Catch ex As Exception ' a database not there yet
            End Try
            ' Both files are created with a page size of 16384 bytes.
            FbConnection.CreateDatabase(one, pageSize:=16384)
        Next
        Dim ini As New clsIniOutput()
        ' The engine reads its targets from these GLOBAL settings. C, H and D each get server,
        ' name, user and password. D points at the same file as C, and H points at the history
        ' file.
        ini.GLOBAL.DBType = enumDBType.firebird
        ini.GLOBAL.DBServerC = host : ini.GLOBAL.DBNameC = dbName : ini.GLOBAL.DBUserC = user : ini.GLOBAL.DBPassC = pass
        ini.GLOBAL.DBServerH = host : ini.GLOBAL.DBNameH = histName : ini.GLOBAL.DBUserH = user : ini.GLOBAL.DBPassH = pass
        ini.GLOBAL.DBServerD = host : ini.GLOBAL.DBNameD = dbName : ini.GLOBAL.DBUserD = user : ini.GLOBAL.DBPassD = pass
        ' DispatchProxy creates an IHostWebsocketSender whose calls all go to SilentSender.Invoke.
        Dim sender = DispatchProxy.Create(Of IHostWebsocketSender, SilentSender)()
        Dim dbCache As New DBCache()
        Dim services As New ServiceCollection()
        ' The factory lambda captures this instance and reads _Db when the handler is resolved.
        ' _Db holds the engine only after the assignment at the end of this function.
        services.AddSingleton(Of IDBHandler)(Function(p) New SQLDBHandler(_Db))
        ' The pipeline factory gets the same _StackCache and DBCache as the engine. This is how
        ' queued writes land on the stack that the tests drain.
        Dim pipelines As New DKWritePipelineFactory(New DKWritePipelineServiceManager(_StackCache, sender, dbCache, New SimpleLazy(Of IDBHandler)(services.BuildServiceProvider())))
        ' The same sender, stack cache, DB cache and pipelines go to the engine's service manager.
        ' The two Nothing arguments are left empty for these tests.
        _Db = New SQLDBHandlingFirebird(ini, New DBHandlerServiceManager(sender, Nothing, _StackCache, dbCache, Nothing, pipelines))
        Return _Db
    End Function

    ''' <summary>Runs one statement on a new connection of the given type; its first value (0 for none).</summary>
    Private Shared Function Scalar(db As SQLDBHandlingBase, connType As DBConnectionType, text As String) As Integer
        ' The Using block disposes both the command and the connection on exit. Counts taken
        ' through this helper therefore leave no attachment of their own behind.
        Using conn = db.GetNewConnection(connType), cmd = conn.CreateCommand()
            cmd.CommandText = text
            ' CInt of Nothing is 0, so a statement with no result, such as an INSERT, returns 0.
            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function

    <Fact>
    Public Sub ConfigRows_OneRowOfANetOrDeviceIsSavedAndDeletedAlone()
        ' The "rows" suffix gives this test its own pair of database files.
        Dim db = OpenEmptyDatabases("rows")
        If db Is Nothing Then Return

        ' two read and two write addresses of one KNX net: deleting one keeps the other
        For Each refDK In {"A", "B"}
            ' Two data points on one net, each with one read address and one write address. This
            ' gives two rows per table to tell apart.
            db.writeConfigKNXReadtoDB(New clsConfigKNXData With {.refNet = "Net1", .refDK = refDK, .address = "1/1/1"})
            db.writeConfigKNXWritetoDB(New clsConfigKNXData With {.refNet = "Net1", .refDK = refDK, .address = "1/1/2"})
        Next
        ' The delete is matched on both net and data point. A count of 1 shows that only A's row
        ' went, and B's row for the same net stayed.
        Assert.Equal(1, db.DeleteSingleConfigKNXReadFromDB(New clsConfigKNXData With {.refNet = "Net1", .refDK = "A"}))
        Assert.Equal(1, db.DeleteSingleConfigKNXWriteFromDB(New clsConfigKNXData With {.refNet = "Net1", .refDK = "A"}))
        Assert.Equal("B", Assert.Single(db.readConfigKNXrfromDB()).refDK)
        Assert.Equal("B", Assert.Single(db.readConfigKNXwfromDB()).refDK)

        ' two BACnet properties of one device, for two data points: both rows are kept
        For Each refDK In {"A", "B"}
            ' Both properties share device and ip and differ in instance and data point. Both rows
            ' must be kept, not merged into one.
            db.writeConfigBACnetProptoDB(New clsBACnetProperty With {.device = "Dev1", .instance = $"AI {refDK}", .refDK = refDK, .ip = "*"})
        Next
        ' The rows are sorted before comparing because the order in which they are read is not
        ' fixed.
        Assert.Equal({"A", "B"}, db.readConfigBACnetPropfromDB().Select(Function(p) p.refDK).OrderBy(Function(r) r))
        ' Deletes by device, instance and data point, and expects exactly one row removed.
        Assert.Equal(1, db.DeleteSingleBACnetPropFromDB(New clsBACnetProperty With {.device = "Dev1", .instance = "AI A", .refDK = "A"}))
        Assert.Equal("B", Assert.Single(db.readConfigBACnetPropfromDB()).refDK)
    End Sub

    <Fact>
    Public Sub HistoryBlock_EveryRevisionSafeValueIsWritten()
        ' The "block" suffix gives this test its own pair of database files.
        Dim db = OpenEmptyDatabases("block")
        If db Is Nothing Then Return

        db.WriteDataKonfigs(enumDKWriteType.upsertFullBySName.GetDKWriteInput(),
                            New List(Of clsDataKonfig) From {New clsDataKonfig With {.sName = "T1", .bez = "Temp", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric,
                                                                                    .history = clsDataKonfig.enumHistory.HistoryAndLastValue}})
        ' As in the first test, the cache is reloaded so that dk carries the stored ID needed by
        ' the history rows.
        db._newDataConfigCache = New clsObservableConcurrentDictionary(Of String, clsDataKonfig)(db.LoadDataKonfig()) ' as the host's cache does
        Dim dk = db._newDataConfigCache("T1")
        Dim at = New Date(2026, 1, 2, 3, 4, 5)
        ' two revision-safe values in one execute block: both rows are inserted
        db.ExecuteDBStackHistoryBlock({New DbDkWriteArgs(dk) With {.myType = DbDkWriteType.revisionsaveWOL, .Wert = 1.5, .Datum = at},
                                       New DbDkWriteArgs(dk) With {.myType = DbDkWriteType.revisionsaveWOL, .Wert = 2.5, .Datum = at.AddMinutes(1)}},
                                      db.GetNewConnection(DBConnectionType.History), False)
        ' The two values written in one block sit one minute apart. Both must come back, sorted
        ' here because the read order is not relied on.
        Assert.Equal({1.5, 2.5}, db.LoadAllWerteByDataKonfig(dk.ID).Select(Function(w) w.WertNumeric).OrderBy(Function(v) v))
        ' a block with nothing to write sends nothing and succeeds
        Assert.Equal(1, db.ExecuteDBStackHistoryBlock(New List(Of DbDkWriteArgs), db.GetNewConnection(DBConnectionType.History), False))
    End Sub

    <Fact>
    Public Sub HistoryRead_LeavesNoConnectionToTheHistoryDatabaseOpen()
        ' The "leak" suffix gives this test its own pair of database files.
        Dim db = OpenEmptyDatabases("leak")
        If db Is Nothing Then Return

        db.WriteDataKonfigs(enumDKWriteType.upsertFullBySName.GetDKWriteInput(),
                            New List(Of clsDataKonfig) From {New clsDataKonfig With {.sName = "T1", .bez = "Temp", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric,
                                                                                    .history = clsDataKonfig.enumHistory.HistoryAndLastValue}})
        db._newDataConfigCache = New clsObservableConcurrentDictionary(Of String, clsDataKonfig)(db.LoadDataKonfig()) ' as the host's cache does
        ' MON$ATTACHMENTS counts the attachments to the database being queried, including the one
        ' Scalar itself opens. That connection appears in both counts and cancels out, so a higher
        ' count after the read means the reader left a history attachment open.
        Dim before = Scalar(db, DBConnectionType.History, "SELECT COUNT(*) FROM MON$ATTACHMENTS")
        db.LoadAllWerteByDataKonfig(db._newDataConfigCache("T1").ID)
        Assert.Equal(before, Scalar(db, DBConnectionType.History, "SELECT COUNT(*) FROM MON$ATTACHMENTS"))
    End Sub

    <Fact>
    Public Sub DataKonfigByDatum_AppliesAnIntValueStoredAtThatTime()
        ' The "bydate" suffix gives this test its own pair of database files.
        Dim db = OpenEmptyDatabases("bydate")
        If db Is Nothing Then Return

        db.WriteDataKonfigs(enumDKWriteType.upsertFullBySName.GetDKWriteInput(),
                            New List(Of clsDataKonfig) From {New clsDataKonfig With {.sName = "C1", .bez = "Count", .valuetyp = clsDataKonfig.DataKonfigTyp._Integer,
                                                                                    .history = clsDataKonfig.enumHistory.HistoryOnly}})
        db._newDataConfigCache = New clsObservableConcurrentDictionary(Of String, clsDataKonfig)(db.LoadDataKonfig()) ' as the host's cache does
        Dim dk = db._newDataConfigCache("C1")
        Dim at = New Date(2026, 1, 2, 3, 4, 5)
        ' A HistoryOnly integer data point with the value 7, stamped with at.
        db.SchreibeDataWert2DB_ByDataKonfig(dk, dk.valuetyp, at, _WertInt:=7)
        Dim item As DbDkWriteArgs = Nothing
        While _StackCache.DBStack.TryReceive(item)
            db.ExecuteDBStackItem(item, db.GetNewConnection(DBConnectionType.Config), db.GetNewConnection(DBConnectionType.History), False)
        End While
        ' LoadDataKonfigByDatum must put the value stored at that moment into lastvalueint, even
        ' though the data point keeps no last value of its own.
        Assert.Equal(7L, Assert.Single(db.LoadDataKonfigByDatum(at)).lastvalueint)
    End Sub

    <Fact>
    Public Sub SeriesExport_AnIntSeriesAndThreeJoinedSeriesGiveTheirLines()
        ' The "export" suffix gives this test its own pair of database files.
        Dim db = OpenEmptyDatabases("export")
        If db Is Nothing Then Return

        Dim names = {"A", "B", "C"}
        db.WriteDataKonfigs(enumDKWriteType.upsertFullBySName.GetDKWriteInput(),
                            names.Select(Function(n) New clsDataKonfig With {.sName = n, .bez = n, .valuetyp = clsDataKonfig.DataKonfigTyp._Integer,
                                                                             .history = clsDataKonfig.enumHistory.HistoryOnly}).ToList())
        db._newDataConfigCache = New clsObservableConcurrentDictionary(Of String, clsDataKonfig)(db.LoadDataKonfig()) ' as the host's cache does
        Dim at = New Date(2026, 1, 2, 3, 4, 5)
        ' The index i gives A, B and C the values 1, 2 and 3. All three share the time stamp at,
        ' so the joined export can place them on one line.
        db.ExecuteDBStackHistoryBlock(names.Select(Function(n, i) New DbDkWriteArgs(db._newDataConfigCache(n)) With {.myType = DbDkWriteType.revisionsaveWOL, .Wert = i + 1, .Datum = at}).ToList(),
                                      db.GetNewConnection(DBConnectionType.History), False)
        ' The IDs are collected in the order A, B, C. This is the order the joined export's
        ' columns are expected to follow.
        Dim ids = names.Select(Function(n) CLng(db._newDataConfigCache(n).ID)).ToArray()
        ' For the single series over a two-day range, splitting the export text on NewLine must
        ' give exactly two parts.
        Assert.Equal(2, db.LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(ids(0), at.AddDays(-1), at.AddDays(1)).Split(Environment.NewLine).Length)
        ' The joined export of the three series must end with their values in ID order, separated
        ' by semicolons.
        Assert.EndsWith(";1;2;3", db.LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(ids, at.AddDays(-1), at.AddDays(1)))
    End Sub

    <Fact>
    Public Sub ExecuteReader_HandsTheCommandItCreatesBackToTheCaller()
        ' The "reader" suffix gives this test its own pair of database files.
        Dim db = OpenEmptyDatabases("reader")
        If db Is Nothing Then Return

        Dim cmd As System.Data.Common.DbCommand = Nothing
        ' DoExecuteReader fills cmd through its ByRef parameter. The caller then owns the reader,
        ' the command and the command's connection.
        Dim reader = db.DoExecuteReader("SELECT 1 FROM RDB$DATABASE", cmd)
        Assert.True(reader.Read())
        ' the caller gets the command, and with it the connection to release
        Assert.NotNull(cmd?.Connection)
        ' The reader is closed before its connection, because the connection cannot close cleanly
        ' while the reader is still open.
        reader.Close()
        cmd.Connection.Close()
    End Sub

    <Fact>
    Public Sub MqttBrokers_LoadLeavesNoConnectionToTheConfigDatabaseOpen()
        ' The "mqtt" suffix gives this test its own pair of database files.
        Dim db = OpenEmptyDatabases("mqtt")
        If db Is Nothing Then Return

        ' Both brokers are inserted through Scalar, which returns 0 for an INSERT; the result is
        ' ignored. Only sname is given, and the other columns take their defaults.
        Scalar(db, DBConnectionType.Config, "INSERT INTO TConfigMQTTBroker (sname) VALUES ('B1')")
        Scalar(db, DBConnectionType.Config, "INSERT INTO TConfigMQTTBroker (sname) VALUES ('B2')")
        ' The baseline is taken after the inserts' connections are disposed, so only connections
        ' that readConfigMQTTBroker leaves open can raise the later count.
        Dim before = Scalar(db, DBConnectionType.Config, "SELECT COUNT(*) FROM MON$ATTACHMENTS")
        Assert.Equal(2, db.readConfigMQTTBroker().Count)
        Assert.Equal(before, Scalar(db, DBConnectionType.Config, "SELECT COUNT(*) FROM MON$ATTACHMENTS"))
    End Sub
End Class
