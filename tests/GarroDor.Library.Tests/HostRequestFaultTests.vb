Imports System.Collections.ObjectModel
Imports System.Threading
Imports GarroDor.Instance
Imports GarroDor.Library
Imports Microsoft.Extensions.DependencyInjection
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports Simon_MobileAppWebsocketVBHandler
Imports Xunit

''' <summary>
''' Websocket requests on the SQLite host: image and macro removal, saved exports, schemes with images,
''' app init, load-profile diagram, history count over a time frame.
''' </summary>
<Collection("Host")>
Public Class HostRequestFaultTests
    Implements IDisposable

    Private ReadOnly _Fixture As HostFixture
    Private ReadOnly _Client As clsWSClient

    Public Sub New(fixture As HostFixture)
        _Fixture = fixture
        ' HostFixture.Connect opens this test's client on the host's web port.
        _Client = HostFixture.Connect(fixture.WebPort, "HostRequestFaultTests")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Client.ManuallyClose()
    End Sub

    Private ReadOnly Property Cache As clsCache
        Get
            ' The host's data cache is cast to clsCache; CType throws if the host holds another
            ' cache type.
            Return CType(_Fixture.Host.DataCache, clsCache)
        End Get
    End Property

    Private ReadOnly Property DB As SIMON.IDBHandler
        Get
            ' The database handler is resolved from the host's service provider on every access,
            ' so each read goes to the same handler that the host uses.
            Return HostService.Services.GetRequiredService(Of SIMON.IDBHandler)()
        End Get
    End Property

    ''' <summary>Sends one request with one parameter (see HostFixture.Request).</summary>
    Private Function Request(method As String, key As String, value As String, Optional timeoutMs As Integer = 10000, Optional m As String = Nothing) As JObject
        ' The single key and value are wrapped into the parameter dictionary that
        ' HostFixture.Request expects.
        Return HostFixture.Request(_Client, method, New Dictionary(Of String, String) From {{key, value}}, timeoutMs, m)
    End Function

    ''' <summary>A numeric data point with history, with values written at the given times.</summary>
    Private Function Numeric(name As String, ParamArray values() As (At As Date, Value As Double)) As clsDataKonfig
        Cache.addRealDataKonfig(name, name, 0, 1, clsDataKonfig.DataKonfigTyp._Numeric, "", 0)
        ' The host is reloaded after the data point is added, and Wait blocks until the reload has
        ' finished, so the point exists in the cache before values are written to it.
        _Fixture.Host.SendHostCommand(HostCommandType.Reload).Wait()
        For Each v In values
            Cache.xNetDB.schreibeDataWert2DB(name, 0, v.At, _WertNumeric:=v.Value)
        Next
        Dim dk = Cache.NewDKCacheDictionary(name)
        ' Polling until the history count equals the number of given values means every caller can
        ' rely on all values being stored.
        HostFixture.WaitFor(Function() Cache.xNetDB.GetHistoryValueCount(dk) = values.Length, 10000)
        Return dk
    End Function

    Private Sub SaveImage(name As String, binary As Byte())
        ' The 200 ms timeout keeps the call short; the effect is then confirmed by polling the
        ' database for the image.
        Request("save_bilder", "value", modSerialization.Serialize(New List(Of clsBilder) From {New clsBilder With {.pfad = name, .Orgname = name, .Binary = binary}}), 200)
        HostFixture.WaitFor(Function() DB.Bilder.LoadBilder().Any(Function(b) b.Orgname = name), 10000)
    End Sub

    Private Sub ModifyMacros(remove As List(Of String), add As List(Of clsMacro))
        Dim args As New clsModifyCacheItemsArgs
        ' RemoveIdentifier lists macro names to delete; AddOrUpdate is the serialised, compressed
        ' macro list, or an empty string when nothing is added.
        args.Items.Add(New clsModifyCacheItem With {.ItemType = DevOpsSaveType.Macros, .RemoveIdentifier = remove,
                       .AddOrUpdate = If(add Is Nothing, "", modWebsocket.CompressString(modSerialization.Serialize(add)))})
        ' The whole argument object is serialised, compressed again and sent under
        ' "modificationdata".
        Request("modifycacheitems", "modificationdata", modWebsocket.CompressString(modSerialization.Serialize(args)), 200)
    End Sub

    <Fact>
    Public Sub DeleteImageAndMacroRemovalTakeTheRows()
        SaveImage("hrf_del.png", {1, 2, 3})
        Request("deleteimage", "value", "hrf_del.png", 200)
        HostFixture.WaitFor(Function() Not DB.Bilder.LoadBilder().Any(Function(b) b.Orgname = "hrf_del.png"), 10000)

        ' Two macros are added, then only hrf_m1 is removed; hrf_m2 must stay, so removal touches
        ' only the named rows.
        ModifyMacros(New List(Of String), New List(Of clsMacro) From {New clsMacro With {.sName = "hrf_m1", .MacroText = ""}, New clsMacro With {.sName = "hrf_m2", .MacroText = ""}})
        HostFixture.WaitFor(Function() DB.Macros.LoadMacros(False).Where(Function(m) m.sName.StartsWith("hrf_m")).Count() = 2, 10000)
        ModifyMacros(New List(Of String) From {"hrf_m1"}, Nothing)
        HostFixture.WaitFor(Function() Not DB.Macros.LoadMacros(False).Any(Function(m) m.sName = "hrf_m1"), 10000)
        Assert.Contains(DB.Macros.LoadMacros(False), Function(m) m.sName = "hrf_m2")
    End Sub

    <Fact>
    Public Sub SavedExportsKeepTheirTargetsAndExportTheirValues()
        Numeric("hrf_ex1", (Now.AddMinutes(-5), 11))
        Numeric("hrf_ex2", (Now.AddMinutes(-5), 22))
        Dim export = Function(name As String, target As String)
                         ' Each export writes a csv into an "exports" folder under the fixture's
                         ' folder and has exactly one target data point.
                         Dim e As New clsExport With {.sName = name, .filename = name, .pfad = IO.Path.Combine(_Fixture.Folder, "exports"), .DateiTyp = "csv", .Vorlage = "", .von = "", .bis = ""}
                         e.TargetDataKonfigs.Add(New clsExportDataKonfigs With {.sName = target, .refExport = name})
                         Return e
                     End Function
        ' targetOf reads an export's target names back from the database, not from the cache.
        Dim targetOf = Function(name As String) DB.Exports.LoadExportDataKonfigs(name).Select(Function(t) t.sName).ToList()

        ' save_exports, then save_exportscomp with a second export: each keeps its own target.
        Request("save_exports", "value", modSerialization.Serialize(New List(Of clsExport) From {export("hrf_expA", "hrf_ex1")}), 200)
        HostFixture.WaitFor(Function() targetOf("hrf_expA").SequenceEqual({"hrf_ex1"}), 10000)
        Request("save_exportscomp", "value", modWebsocket.CompressString(modSerialization.Serialize(New List(Of clsExport) From {export("hrf_expA", "hrf_ex1"), export("hrf_expB", "hrf_ex2")})), 200)
        HostFixture.WaitFor(Function() targetOf("hrf_expB").SequenceEqual({"hrf_ex2"}), 10000)
        ' After the second save hrf_expA still has only hrf_ex1, so hrf_expB's target did not get
        ' mixed into it.
        Assert.Equal({"hrf_ex1"}, targetOf("hrf_expA"))

        ' The host is reloaded so that it loads the saved exports before they are requested by
        ' name.
        _Fixture.Host.SendHostCommand(HostCommandType.Reload).Wait()
        For Each expected In {("hrf_expA", "$11"), ("hrf_expB", "$22")}
            ' The export answer's "value" must split on "|simonsplit|" into three parts; the
            ' middle part is the exported file as Base64 of UTF-8 text, which must hold the value
            ' (11 or 22) in its "$…" form.
            Dim parts = CStr(Request("requestexportbyname", "value", expected.Item1, m:="exportanswer")("value")).Split("|simonsplit|")
            Assert.Equal(3, parts.Length)
            Assert.Contains(expected.Item2, Text.Encoding.UTF8.GetString(Convert.FromBase64String(parts(1))))
        Next
    End Sub

    <Fact>
    Public Sub RequestSchemesInlinesTheImage()
        Dim bytes As Byte() = {137, 80, 78, 71}
        ' The scheme's HTML has a <SimonImg:hrf_pic.png/> placeholder inside a data URI;
        ' requestschemes must replace it with the Base64 of the saved image's bytes.
        DB.WWWSchemas.schreibeWWWSchema(New clsWWWSchema With {.sName = "hrf_scheme", .bez = "hrf", .bHTML = "<img src=""data:image/png;base64,<SimonImg:hrf_pic.png/>"">"})
        SaveImage("hrf_pic.png", bytes)
        Dim html = CStr(Request("requestschemes", "value", "")("d"))
        Assert.Contains("<img src=""data:image/png;base64," & Convert.ToBase64String(bytes) & """>", html)
    End Sub

    <Fact>
    Public Sub AppInitIsAnsweredWithTheDataPoints()
        ' This is the app variant of the init request; its data points come back compressed under
        ' "datenpunkte", as in the configuration init.
        Dim init = New clsInitRequest(_Client, clsCacheBase.WebsocketMessageType.apprequest_initconfigcomp, 1, CancellationToken.None, Nothing, 5000).SendAndWaitForInitRequest()
        Assert.True(init.WasSuccessful)
        Dim dks = modWebsocket.DecompressAndDeserialize(Of ObservableCollection(Of clsDataKonfig))(CStr(init.AnswerItem("datenpunkte")))
        Assert.Contains(dks, Function(d) d.sName = "xNetStartUpLog")
    End Sub

    <Fact>
    Public Sub LoadProfileDiagramAndValueAfterCalculation()
        Dim day = New Date(2026, 11, 2)
        ' The history holds 10 and 30 at 8:00 and 9:00 on the first day and 10 at 8:00 on the next
        ' day; the profile is then made and calculated over the seven days from that day.
        Numeric("hrf_lg_num", (day.AddHours(8), 10), (day.AddHours(9), 30), (day.AddDays(1).AddHours(8), 10))
        Cache.ErzeugeLastgang("hrf_lg", "hrf_lg_num", "", clsLastgang.CalculationMode.OneDay24HoursPerWeek, day, day.AddDays(7))
        Cache.BerechneLastgang("hrf_lg")

        ' The data "hrf_lg|0" asks for the profile's diagram, which comes back as a serialised
        ' list of value and time pairs.
        Dim points = modSerialization.Deserialize(Of List(Of clsValueDate))(CStr(Request("requestlastgangdiagramm", "value", "hrf_lg|0")("value")))
        ' One point per hour of the day is expected, with 40 at hour 8 and 60 at hour 9.
        Assert.Equal(24, points.Count)
        Assert.Equal(40.0, points(8).WertNumeric)
        Assert.Equal(60.0, points(9).WertNumeric)
        ' A time three days later at 9:00 must give the same 60 as hour 9 of the diagram.
        Assert.Equal(60.0, Cache.LastgangWert("hrf_lg", day.AddDays(3).AddHours(9)))
    End Sub

    <Fact>
    Public Sub HistoryCountOverATimeFrameCountsTheValuesInside()
        Dim t0 = New Date(2025, 3, 10, 12, 0, 0)
        ' History values 1, 2, 3 and 5 lie at one, two, three and five hours after t0.
        Numeric("hrf_tf", (t0.AddHours(1), 1), (t0.AddHours(2), 2), (t0.AddHours(3), 3), (t0.AddHours(5), 5))
        ' The request data is "name|from|to" with both times as yyyy-MM-dd HH:mm:ss; the count
        ' comes back under "datenpunkte".
        Dim count = Function(von As Date, bis As Date) CInt(Request("datavis_requesthistorycount_timeframe", "value",
                                                                    $"hrf_tf|{von:yyyy-MM-dd HH:mm:ss}|{bis:yyyy-MM-dd HH:mm:ss}")("datenpunkte"))
        ' From 1:30 to 4:00 after t0 only the values at +2 h and +3 h lie inside, so the count is
        ' 2.
        Assert.Equal(2, count(t0.AddMinutes(90), t0.AddHours(4)))
        ' From t0 to +6 h all four values lie inside.
        Assert.Equal(4, count(t0, t0.AddHours(6)))
    End Sub
End Class
