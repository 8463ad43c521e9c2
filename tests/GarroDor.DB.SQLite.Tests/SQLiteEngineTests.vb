Imports System.IO
Imports System.Reflection
Imports System.Threading.Tasks.Dataflow
Imports Microsoft.Data.Sqlite
Imports Microsoft.Extensions.DependencyInjection
Imports GarroDor.DB.SQLite
Imports SIMON
Imports SiMon_Classes
Imports SiMon_Common.DependencyInjection
Imports Simon_MobileAppWebsocketVBHandler
Imports Xunit

''' <summary>Websocket sender that sends nothing (the tests have no clients).</summary>
Public Class SilentSender
    Inherits DispatchProxy
    ''' <summary>
    ''' Each call made through the proxied IHostWebsocketSender ends here and returns Nothing, so
    ''' the engine's sends go nowhere.
    ''' </summary>
    Protected Overrides Function Invoke(targetMethod As MethodInfo, args As Object()) As Object
        Return Nothing
    End Function
End Class

Public Class SQLiteEngineTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets a new temporary folder, so the three database files do not exist
    ''' when a test starts. Dispose deletes the folder afterwards.
    ''' </summary>
    Private ReadOnly _Dir As String = Directory.CreateTempSubdirectory("simon-sqlite").FullName
    ''' <summary>
    ''' The write pipeline and the engine share this cache, and both queue on its DBStack.
    ''' DrainStack and the block test take the items off that stack.
    ''' </summary>
    Private ReadOnly _StackCache As New DBStackCache()
    ''' <summary>
    ''' OpenDb sets this field. DrainStack and the IDBHandler factory read it later, so both work
    ''' against the most recently opened engine.
    ''' </summary>
    Private _Db As SQLDBHandlingBase

    ''' <summary>As the host builds it: a clsIniOutput of DB type SQLite, for which 007 DBGenerationService.GetDB makes a SQLDBHandlingSQLite.</summary>
    Private Function OpenDb() As SQLDBHandlingBase
        ' SQLite needs no server, user or password, so only the file names are set.
        Dim ini As New clsIniOutput()
        ini.GLOBAL.DBType = enumDBType.sqlite
        ini.GLOBAL.DBNameC = Path.Combine(_Dir, "config.db")
        ini.GLOBAL.DBNameH = Path.Combine(_Dir, "history.db")
        ' Config, history and data each get their own file inside the test folder.
        ini.GLOBAL.DBNameD = Path.Combine(_Dir, "data.db")
        Dim sender = DispatchProxy.Create(Of IHostWebsocketSender, SilentSender)()
        Dim dbCache As New DBCache()
        Dim services As New ServiceCollection()
        ' The factory lambda reads _Db when the handler is resolved, not when it is registered.
        services.AddSingleton(Of IDBHandler)(Function(p) New SQLDBHandler(_Db))
        ' The pipelines share _StackCache with the engine, which is how writes end up on the stack
        ' that DrainStack empties.
        Dim pipelines As New DKWritePipelineFactory(New DKWritePipelineServiceManager(_StackCache, sender, dbCache, New SimpleLazy(Of IDBHandler)(services.BuildServiceProvider())))
        _Db = New SQLDBHandlingSQLite(ini, New DBHandlerServiceManager(sender, Nothing, _StackCache, dbCache, Nothing, pipelines))
        Return _Db
    End Function

    ''' <summary>Does what the host's DB stack module does with the queued writes.</summary>
    Private Sub DrainStack()
        Dim item As DbDkWriteArgs = Nothing
        ' All stacked items share one config connection and one history connection. Both are
        ' released once the stack is empty.
        Dim config = _Db.GetNewConnection(DBConnectionType.Config), history = _Db.GetNewConnection(DBConnectionType.History)
        ' TryReceive returns False once the stack is empty, which ends the loop.
        While _StackCache.DBStack.TryReceive(item)
            _Db.ExecuteDBStackItem(item, config, history, False)
        End While
        ' Only the connection is released here; the command and reader arguments are Nothing.
        _Db.ReleaseDBObjects(config, Nothing, Nothing)
        _Db.ReleaseDBObjects(history, Nothing, Nothing)
    End Sub

    ''' <summary>Empty texts where a new object has Nothing, as the clients send them (the engine binds every field).</summary>
    Private Shared Function Filled(Of T)(item As T) As T
        ' Only writable, non-indexed String properties are touched. Example: a clsUser with only
        ' Benutzername set keeps "anna", and each other String property that was Nothing becomes
        ' "".
        For Each p In GetType(T).GetProperties().Where(Function(x) x.PropertyType Is GetType(String) AndAlso x.CanWrite AndAlso x.GetIndexParameters().Length = 0)
            If p.GetValue(item) Is Nothing Then p.SetValue(item, "")
        Next
        Return item
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pooled connections keep the database files open. Clearing the pools first closes them
        ' before the folder and its files are deleted.
        SqliteConnection.ClearAllPools()
        Directory.Delete(_Dir, True)
    End Sub

    <Fact>
    Public Sub NewFileGetsSchemaAndNewestVersion_ReopenUpgradesNothing()
        Dim db = OpenDb()
        ' The expected version is taken from the last upgrade step, so this test keeps passing
        ' when steps are added.
        Dim newest = db.DatabaseUpdates.Last().targetVersion
        Assert.True(db.ConnectionTestSuccessful)
        ' A new file runs every step, and both the config and the history database must end at
        ' that version.
        Assert.Equal(newest, db.ReadTableXNSystemVarTXT("version", "0", DBConnectionType.Config))
        Assert.Equal(newest, db.ReadTableXNSystemVarTXT("version", "0", DBConnectionType.History))
        ' The test expects 0 from DoesTableExist for the config table that schema creation made.
        Assert.Equal(0, db.DoesTableExist(DatakonfigTables.Config, DBConnectionType.Config))
        ' Stored so the reopen below can show that the update stamp did not change.
        Dim updated = db.ReadTableXNSystemVarTXT("LastDataBaseUpdate", "", DBConnectionType.Config)

        ' A second engine on the same files. CheckDatabaseVersion returning 0 and the unchanged
        ' update stamp show that no upgrade step ran again.
        Dim again = OpenDb()
        Assert.Equal(0, again.CheckDatabaseVersion())
        Assert.Equal(newest, again.ReadTableXNSystemVarTXT("version", "0", DBConnectionType.Config))
        Assert.Equal(updated, again.ReadTableXNSystemVarTXT("LastDataBaseUpdate", "", DBConnectionType.Config))
    End Sub

    <Fact>
    Public Sub ValueThroughWritePipeline_LandsInCacheLastValueAndHistory()
        Dim db = OpenDb()
        Dim create = enumDKWriteType.upsertFullBySName.GetDKWriteInput()
        ' ReloadCache fills db._newDataConfigCache after the write. The next line reads it there
        ' instead of building the cache by hand, as the Firebird tests do.
        create.ReloadCache = True
        db.WriteDataKonfigs(create, New List(Of clsDataKonfig) From {New clsDataKonfig With {.sName = "T1", .bez = "Temp", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric,
                                                                                            .history = clsDataKonfig.enumHistory.HistoryAndLastValue, .onlyOnChange = 1}})
        Dim dk = db._newDataConfigCache("T1")
        Dim at = New Date(2026, 1, 2, 3, 4, 5)

        ' The call is expected to return 0. At that point the value is only queued; DrainStack
        ' writes it to the tables.
        Assert.Equal(0, db.SchreibeDataWert2DB_ByDataKonfig(dk, dk.valuetyp, at, _WertNumeric:=21.5))
        DrainStack()
        ' The cached object itself carries the new last value once the stack is drained.
        Assert.Equal(21.5, dk.lastvaluenumeric)
        Assert.Equal(21.5, db.LoadDataKonfig()("T1").lastvaluenumeric)
        Assert.Equal(21.5, Assert.Single(db.LoadAllWerteByDataKonfig(dk.ID)).WertNumeric)

        ' only-on-change: the same value again is refused and writes nothing
        db.SchreibeDataWert2DB_ByDataKonfig(dk, dk.valuetyp, at.AddMinutes(1), _WertNumeric:=21.5)
        DrainStack()
        ' The refused repeat adds no history row, so exactly one row remains.
        Assert.Single(db.LoadAllWerteByDataKonfig(dk.ID))
        ' lastvalueupdate keeps the first write's time rather than the one a minute later, so the
        ' config row was not touched either.
        Assert.Equal(at, db.LoadDataKonfig()("T1").lastvalueupdate)
    End Sub

    <Fact>
    Public Sub HistoryOnlyValue_LandsInHistory()
        Dim db = OpenDb()
        Dim create = enumDKWriteType.upsertFullBySName.GetDKWriteInput()
        create.ReloadCache = True
        db.WriteDataKonfigs(create, New List(Of clsDataKonfig) From {New clsDataKonfig With {.sName = "T2", .bez = "Temp", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric,
                                                                                            .history = clsDataKonfig.enumHistory.HistoryOnly}})
        Dim dk = db._newDataConfigCache("T2")
        ' A HistoryOnly data point keeps no last value, so the history table is the only place to
        ' check.
        db.SchreibeDataWert2DB_ByDataKonfig(dk, dk.valuetyp, New Date(2026, 1, 2, 3, 4, 5), _WertNumeric:=21.5)
        DrainStack()
        Assert.Equal(21.5, Assert.Single(db.LoadAllWerteByDataKonfig(dk.ID)).WertNumeric)
    End Sub

    <Fact>
    Public Sub DateTimeLastValue_IsReadBackOnLoad()
        Dim db = OpenDb()
        Dim create = enumDKWriteType.upsertFullBySName.GetDKWriteInput()
        create.ReloadCache = True
        db.WriteDataKonfigs(create, New List(Of clsDataKonfig) From {New clsDataKonfig With {.sName = "D2", .bez = "Due", .valuetyp = clsDataKonfig.DataKonfigTyp._DateTime,
                                                                                            .history = clsDataKonfig.enumHistory.HistoryAndLastValue}})
        Dim dk = db._newDataConfigCache("D2")
        Dim due = New Date(2026, 5, 1, 6, 30, 0)
        ' The stored value, due, differs from the write time stamp. This lets the assertion tell
        ' the two apart.
        db.SchreibeDataWert2DB_ByDataKonfig(dk, dk.valuetyp, New Date(2026, 1, 2, 3, 4, 5), _WertDate:=due)
        DrainStack()
        ' After a reload, lastvaluedatetime must equal due, not the time the value was written.
        Assert.Equal(due, db.LoadDataKonfig()("D2").lastvaluedatetime)
    End Sub

    <Fact>
    Public Sub DateTimeInitValue_IsTakenAsTicksOnLoad()
        Dim db = OpenDb()
        Dim create = enumDKWriteType.upsertFullBySName.GetDKWriteInput()
        create.ReloadCache = True
        Dim start = New Date(2026, 1, 2, 3, 4, 5)
        ' No value is written at all. InitWert holds start as ticks, and loading must turn those
        ' ticks back into start.
        db.WriteDataKonfigs(create, New List(Of clsDataKonfig) From {New clsDataKonfig With {.sName = "D1", .bez = "Start", .valuetyp = clsDataKonfig.DataKonfigTyp._DateTime,
                                                                                            .InitWertVerwenden = True, .InitWert = start.Ticks}})
        Assert.Equal(start, db.LoadDataKonfig()("D1").lastvaluedatetime)
    End Sub

    <Fact>
    Public Sub RevisionSafeDateChangedWithOldDate_KeepsNewerLastValue()
        Dim db = OpenDb()
        Dim create = enumDKWriteType.upsertFullBySName.GetDKWriteInput()
        create.ReloadCache = True
        db.WriteDataKonfigs(create, New List(Of clsDataKonfig) From {New clsDataKonfig With {.sName = "R1", .bez = "Due", .valuetyp = clsDataKonfig.DataKonfigTyp._DateTime,
                                                                                            .history = clsDataKonfig.enumHistory.HistoryAndLastValue, .onlyOnChange = 1, .Revisionssicher = 1}})
        Dim dk = db._newDataConfigCache("R1")
        ' older lies one month before newer. It is also written with a time stamp five minutes
        ' before at.
        Dim at = New Date(2026, 1, 2, 3, 4, 5), newer = New Date(2026, 5, 1), older = New Date(2026, 4, 1)
        db.SchreibeDataWert2DB_ByDataKonfig(dk, dk.valuetyp, at, _WertDate:=newer)
        ' a changed reading dated before the stored one
        db.SchreibeDataWert2DB_ByDataKonfig(dk, dk.valuetyp, at.AddMinutes(-5), _WertDate:=older)
        ' as the host's DB stack writes them in blocks: the config table gets the items that target it
        Dim items As IList(Of DbDkWriteArgs) = Nothing
        ' TryReceiveAll takes both queued items at once, as a block.
        _StackCache.DBStack.TryReceiveAll(items)
        Dim config = _Db.GetNewConnection(DBConnectionType.Config)
        ' Only the items whose type attribute has TargetsConfigDB set go to the config block; the
        ' history items are left out here.
        db.ExecuteDBStackConfigBlock(items.Where(Function(x) x.myType.GetEnumAttribute(Of DbDkWriteTypeInfoAttribute).TargetsConfigDB), config, True)
        db.ReleaseDBObjects(config, Nothing, Nothing)
        Dim stored = db.LoadDataKonfig()("R1")
        ' The earlier-dated reading must not replace the stored value. newer stays, and
        ' lastvalueupdate remains at, not five minutes before it.
        Assert.Equal(newer, stored.lastvaluedatetime)
        Assert.Equal(at, stored.lastvalueupdate)
    End Sub

    <Fact>
    Public Sub SchemaWithInclude_KeepsItsOwnTitle()
        Dim db = OpenDb()
        ' The inner schema is saved first, so it exists when the outer one is loaded.
        db.schreibeSchemaXAML(New clsSchemaXAML With {.sName = "Inner", .bez = "Inner title", .bXAML = "<TextBlock Text=""in""/>"})
        db.schreibeSchemaXAML(New clsSchemaXAML With {.sName = "Outer", .bez = "Outer title", .bXAML = "<Grid><SimonVis:simonInclude IncludeSchema=""Inner""/></Grid>"})
        Dim title As String = ""
        ' The include element is replaced by the inner schema's XAML. The title returned through
        ' the ByRef argument is the outer schema's, not the included one's.
        Assert.Equal("<Grid><TextBlock Text=""in""/></Grid>", db.LoadSchemaXAMLBySName("Outer", title))
        Assert.Equal("Outer title", title)
    End Sub

    <Fact>
    Public Sub IntegerHistoryString_GivesScaledValues()
        Dim db = OpenDb()
        Dim create = enumDKWriteType.upsertFullBySName.GetDKWriteInput()
        create.ReloadCache = True
        ' One decimal place: the stored integer is divided by 10 to the power Dezimalen. Example:
        ' 215 gives 21.5.
        db.WriteDataKonfigs(create, New List(Of clsDataKonfig) From {New clsDataKonfig With {.sName = "I1", .bez = "Level", .valuetyp = clsDataKonfig.DataKonfigTyp._Integer, .Dezimalen = 1,
                                                                                            .history = clsDataKonfig.enumHistory.HistoryOnly}})
        Dim dk = db._newDataConfigCache("I1")
        Dim at = New Date(2026, 1, 2, 3, 4, 5)
        db.SchreibeDataWert2DB_ByDataKonfig(dk, dk.valuetyp, at, _WertInt:=215)
        DrainStack()
        ' The expected SQLite format has no fraction of a second, and 21.5 has no trailing zeros.
        ' The Firebird test expects a different form.
        Assert.Equal("2026-01-02 03:04:05$21.5", db.GetHistoryValuesSingleString(dk.ID, at.AddDays(-1), at.AddDays(1)))
    End Sub

    <Fact>
    Public Sub UsersMacrosAndSystemValues_AreSavedAndReadBack()
        Dim db = OpenDb()
        ' Filled first, because the engine binds every String field and the new object has Nothing
        ' in most of them.
        Dim user = Filled(New clsUser With {.Benutzername = "anna"})
        user.SetPassword("secret")
        db.schreibeUser(user)
        ' LoadUser must return only this user, so saving created exactly one row.
        Assert.Equal("anna", Assert.Single(db.LoadUser()).Benutzername)
        Assert.Equal("anna", db.UserLoginWithUserReturningWithDB("anna", "secret")?.Benutzername)
        Assert.Null(db.UserLoginWithUserReturningWithDB("anna", "wrong"))

        ' Filled, for the same reason as the user above. istAktiv set to 1 marks the macro as
        ' active.
        db.schreibeMacro(Filled(New clsMacro With {.sName = "M1", .MacroText = "Dim x = 1", .istAktiv = 1}))
        Assert.Equal("Dim x = 1", Assert.Single(db.LoadMacros(False)).MacroText)

        ' The system value is written by name and read back through the one-argument overload.
        db.updatexnsystem("email_host", "127.0.0.1")
        Assert.Equal("127.0.0.1", db.ReadTableXNSystemVarTXT("email_host"))
    End Sub

    <Fact>
    Public Sub NeuralNetNotTrainedYet_IsInsertedThenUpdatedInItsRow()
        Dim db = OpenDb()
        Dim net As New clsConfigNeuralNet With {.sname = "NN1", .bez = "first"} ' no weights yet: Nothing, stored as NULL
        ' The first save inserts, returns 1 and gives net.ID its row's key. The second save with
        ' that ID must change the same row, which Assert.Single checks.
        Assert.Equal(1, db.schreibeNeuralNetwork(net))
        Assert.True(net.ID > 0)
        net.bez = "second"
        Assert.Equal(1, db.schreibeNeuralNetwork(net))
        Assert.Equal("second", Assert.Single(db.LoadNeuralNetConfig()).bez)
    End Sub

    <Fact>
    Public Sub S7WithTwoReadBlocks_KeepsBoth()
        Dim db = OpenDb()
        ' The PLC and both read blocks are Filled, and each block points back to the PLC through
        ' refsName.
        Dim plc = Filled(New clsConfigS7Base With {.sName = "PLC1", .IP = "127.0.0.1"})
        plc.ReadConfigs.Add(Filled(New clsConfigS7ReadMainConfig With {.refsName = "PLC1", .DBNumber = 1, .BufferSize = 10}))
        plc.ReadConfigs.Add(Filled(New clsConfigS7ReadMainConfig With {.refsName = "PLC1", .DBNumber = 2, .BufferSize = 20}))
        db.schreibeS7BySName(plc)
        ' The PLC must be loaded once and carry both read blocks, with DBNumber 1 and 2, sorted
        ' for the comparison.
        Assert.Equal({1, 2}, Assert.Single(db.LoadS7()).ReadConfigs.Select(Function(r) r.DBNumber).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub MemoryStore_AnswersAsNullStore()
        ' The memory store is built without a sender or pipelines, and CallBaseInit is False. No
        ' database file is involved.
        Dim mem As New SQLDBHandlingMemory(New clsIniOutput(), New DBHandlerServiceManager(Nothing, Nothing, _StackCache, New DBCache(), Nothing, Nothing), CallBaseInit:=False)
        ' The expected null-store answers: no users, 0 for a save, and Nothing instead of a
        ' connection.
        Assert.Empty(mem.LoadUser())
        Assert.Equal(0, mem.schreibeUser(New clsUser With {.Benutzername = "x"}))
        Assert.Null(mem.GetNewConnection(DBConnectionType.Config))
    End Sub

    <Fact>
    Public Sub LoadProfileThreeDays_SaturdayValueInSaturdayGroup()
        Dim db = OpenDb()
        Dim create = enumDKWriteType.upsertFullBySName.GetDKWriteInput()
        create.ReloadCache = True
        db.WriteDataKonfigs(create, New List(Of clsDataKonfig) From {New clsDataKonfig With {.sName = "L0", .bez = "Meter", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric,
                                                                                            .history = clsDataKonfig.enumHistory.HistoryOnly}})
        Dim dk = db._newDataConfigCache("L0")
        db.SchreibeDataWert2DB_ByDataKonfig(dk, dk.valuetyp, New Date(2026, 1, 10, 8, 0, 0), _WertNumeric:=7) ' Saturday
        DrainStack()
        ' The range covers one week and contains the Saturday value.
        Dim rows = db.LoadFormattedHistoryByDKIDWithinTimeframe(dk.ID, clsLastgang.CalculationMode.ThreeDays24HoursPerWeek, New Date(2026, 1, 4), New Date(2026, 1, 11))
        ' In this mode the test expects Saturday's values in the group numbered 2. The value 7
        ' must land there at hour 8.
        Assert.Equal(7.0, Assert.Single(rows, Function(r) r.Weekday = 2 AndAlso r.Hour = 8).Value)
    End Sub

    <Fact>
    Public Sub LoadProfileThreeDays_WorkdaysKeepToTimeframe()
        Dim db = OpenDb()
        Dim create = enumDKWriteType.upsertFullBySName.GetDKWriteInput()
        create.ReloadCache = True
        db.WriteDataKonfigs(create, New List(Of clsDataKonfig) From {New clsDataKonfig With {.sName = "L1", .bez = "Meter", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric,
                                                                                            .history = clsDataKonfig.enumHistory.HistoryOnly}})
        Dim dk = db._newDataConfigCache("L1")
        ' The second value lies one week later, on a Monday after the range ends.
        db.SchreibeDataWert2DB_ByDataKonfig(dk, dk.valuetyp, New Date(2026, 1, 5, 8, 0, 0), _WertNumeric:=10) ' Monday, inside
        db.SchreibeDataWert2DB_ByDataKonfig(dk, dk.valuetyp, New Date(2026, 1, 12, 8, 0, 0), _WertNumeric:=5) ' Monday, after Bis
        DrainStack()
        ' The range ends before the later Monday, so only the first value may count.
        Dim rows = db.LoadFormattedHistoryByDKIDWithinTimeframe(dk.ID, clsLastgang.CalculationMode.ThreeDays24HoursPerWeek, New Date(2026, 1, 4), New Date(2026, 1, 10))
        ' The workday group, numbered 1 here, at hour 8 must hold exactly 10. A 5 or a combined
        ' figure would mean the later value leaked in.
        Assert.Equal(10.0, Assert.Single(rows, Function(r) r.Weekday = 1 AndAlso r.Hour = 8).Value)
    End Sub

    <Fact>
    Public Sub KnxAddresses_DeletingOneOfANetKeepsTheOther()
        Dim db = OpenDb()
        For Each refDK In {"A", "B"}
            ' Filled, because the engine binds every String field. Two data points on one net,
            ' each with a read address and a write address.
            db.writeConfigKNXReadtoDB(Filled(New clsConfigKNXData With {.refNet = "Net1", .refDK = refDK, .address = "1/1/1"}))
            db.writeConfigKNXWritetoDB(Filled(New clsConfigKNXData With {.refNet = "Net1", .refDK = refDK, .address = "1/1/2"}))
        Next
        ' The delete is matched on net and data point, and exactly one row per table must go.
        Assert.Equal(1, db.DeleteSingleConfigKNXReadFromDB(New clsConfigKNXData With {.refNet = "Net1", .refDK = "A"}))
        Assert.Equal(1, db.DeleteSingleConfigKNXWriteFromDB(New clsConfigKNXData With {.refNet = "Net1", .refDK = "A"}))
        Assert.Equal("B", Assert.Single(db.readConfigKNXrfromDB()).refDK)
        Assert.Equal("B", Assert.Single(db.readConfigKNXwfromDB()).refDK)
    End Sub

    <Fact>
    Public Sub DataKonfigByDatum_AppliesAnIntValueStoredAtThatTime()
        Dim db = OpenDb()
        Dim create = enumDKWriteType.upsertFullBySName.GetDKWriteInput()
        create.ReloadCache = True
        db.WriteDataKonfigs(create, New List(Of clsDataKonfig) From {New clsDataKonfig With {.sName = "C1", .bez = "Count", .valuetyp = clsDataKonfig.DataKonfigTyp._Integer,
                                                                                            .history = clsDataKonfig.enumHistory.HistoryOnly}})
        Dim dk = db._newDataConfigCache("C1")
        Dim at = New Date(2026, 1, 2, 3, 4, 5)
        ' A HistoryOnly integer data point with the value 7, stamped with at.
        db.SchreibeDataWert2DB_ByDataKonfig(dk, dk.valuetyp, at, _WertInt:=7)
        DrainStack()
        ' LoadDataKonfigByDatum must give lastvalueint the value stored at that moment.
        Assert.Equal(7L, Assert.Single(db.LoadDataKonfigByDatum(at)).lastvalueint)
    End Sub

    <Fact>
    Public Sub CmiCgiData_DeletingOneOfADataPointKeepsTheOther()
        Dim db = OpenDb()
        ' Two rows for one data point that differ only in divTag.
        db.schreibeConfigCMICGIDATA(New clsConfigCMICGIDATA With {.divTag = "[1,2]", .refSName = "dp"})
        db.schreibeConfigCMICGIDATA(New clsConfigCMICGIDATA With {.divTag = "[1,3]", .refSName = "dp"})
        ' The delete is matched on divTag and data point. Exactly one row goes, and the row with
        ' the other divTag stays.
        Assert.Equal(1, db.DeleteSingleConfigCMICGIDataFromDB(New clsConfigCMICGIDATA With {.divTag = "[1,2]", .refSName = "dp"}))
        Assert.Equal("[1,3]", Assert.Single(db.readConfigCMICGIDATAfromDB()).divTag)
    End Sub

    <Fact>
    Public Sub MqttBrokers_LoadLeavesNoConnectionToTheConfigFileOpen()
        Dim db = OpenDb()
        Dim config = Path.Combine(_Dir, "config.db")
        ' Writes straight through a connection of the test's own, not through the engine. A single
        ' INSERT adds both brokers.
        Using conn As New SqliteConnection($"Data Source={config}"), cmd = conn.CreateCommand()
            conn.Open()
            cmd.CommandText = "INSERT INTO TConfigMQTTBroker (sname) VALUES ('B1'), ('B2')"
            cmd.ExecuteNonQuery()
        End Using
        ' handles on the file once pooled connections are closed: only a connection still open keeps one
        Dim openHandles = Function() As Integer
                              ' Clearing the pools first closes idle pooled connections, so only a
                              ' connection still held open keeps a handle on the file.
                              SqliteConnection.ClearAllPools()
                              ' On Linux, /proc/self/fd lists this process's open file descriptors
                              ' as links. Counting those whose target is config.db gives the
                              ' number of open handles on that file.
                              Return Directory.GetFiles("/proc/self/fd").Count(Function(fd) New FileInfo(fd).LinkTarget = config)
                          End Function
        GC.Collect() : GC.WaitForPendingFinalizers() ' closes what opening the database dropped unreleased
        ' The baseline is taken after the collection above, so handles the engine dropped while
        ' opening do not count.
        Dim before = openHandles()
        Assert.Equal(2, db.readConfigMQTTBroker().Count)
        ' A higher count after the load means readConfigMQTTBroker left a connection to the config
        ' file open.
        Assert.Equal(before, openHandles())
    End Sub

    <Fact>
    Public Sub StatementReaderWithoutCommand_ReleasesTheConnectionItOpens()
        ' Only the config file name is set. The query service gets its connections through the
        ' recording service below, with no engine involved.
        Dim ini As New clsIniOutput()
        ini.GLOBAL.DBNameC = Path.Combine(_Dir, "config.db")
        Dim connections As New RecordingConnectionService(ini)
        Dim queries As New SqliteQueryService(connections)
        ' With Nothing in place of a command, closing the reader must also close the connection
        ' the service opened for it.
        queries.DoExecuteReader("SELECT 1", Nothing).Close()
        Assert.Equal(Data.ConnectionState.Closed, connections.Made(0).State)
        ' A statement on a missing table returns Nothing instead of a reader, and the second
        ' connection must still be closed.
        Assert.Null(queries.DoExecuteReader("SELECT * FROM nosuchtable", Nothing))
        Assert.Equal(Data.ConnectionState.Closed, connections.Made(1).State)
    End Sub

    ''' <summary>Keeps each connection it hands out, so a test can see whether it was closed.</summary>
    Private Class RecordingConnectionService
        Inherits SqliteConnectionService
        ''' <summary>
        ''' Holds the connections in the order they were handed out, so index 0 is the first one
        ''' requested.
        ''' </summary>
        Public ReadOnly Made As New List(Of Data.IDbConnection)
        Public Sub New(ini As clsIniOutput)
            MyBase.New(ini)
        End Sub
        Public Overrides Function GetNewConnection(ConnType As DBConnectionType, Optional GenerateLogOnException As Boolean = True, Optional ByRef ExMessage As String = "") As Data.IDbConnection
            ' Delegates to the base service and records the result before returning it.
            Made.Add(MyBase.GetNewConnection(ConnType, GenerateLogOnException, ExMessage))
            Return Made.Last()
        End Function
    End Class
End Class
