Imports System.Collections.Concurrent
Imports GarroDor.Library
Imports Microsoft.Extensions.DependencyInjection
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports SiMon_Logging
Imports WebSockets.Client
Imports Xunit

''' <summary>
''' A macro, a rule and a formula saved over the host's websocket, compiled on reloadhost (008), react to
''' a data-point change; the host's time triggers (minute, on-startup) fire.
''' </summary>
<Collection("Host")>
Public Class MacroRuleFormulaTests
    Private ReadOnly _Fixture As HostFixture
    ''' <summary>
    ''' Shared so that the save and reload happen once per test run; xUnit makes a new instance for
    ''' each test.
    ''' </summary>
    Private Shared _Saved As Boolean

    Public Sub New(fixture As HostFixture)
        _Fixture = fixture
        ' Values are set through the host's cache API, which reads its time stamps in the host culture.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
    End Sub

    Private Shared ReadOnly Property Cache As clsCache
        Get
            Return HostService.Services.GetRequiredService(Of clsCache)()
        End Get
    End Property

    Private Shared Function Serialize(Of T)(ParamArray items As T()) As String
        ' The items are serialised as an ObservableCollection, the list type the save requests are
        ' sent with.
        Return modSerialization.Serialize(New ObjectModel.ObservableCollection(Of T)(items))
    End Function

    ''' <summary>Saves the automation once through the websocket, as the configurator does, then reloads the host.</summary>
    Private Sub SaveAndReload()
        If _Saved Then Return
        Dim logger As New WebSockets.Common.WebSocketLogger(New clsMainLogger(False, False, "MacroRuleFormulaTests"))
        ' A plain WebSocketClient is used; OpenBlocking does not return while the connection is
        ' open, so it runs on a background thread, and ConnectionOpened releases the wait.
        Dim client As New WebSocketClient(True, logger)
        Dim received As New BlockingCollection(Of String)
        Dim opened As New Threading.ManualResetEventSlim
        ' Every text frame is queued so the send loop below can read the answers in order.
        AddHandler client.TextFrame, Sub(s, e) received.Add(e.Text)
        AddHandler client.ConnectionOpened, Sub(s, e) opened.Set()
        Dim t As New Threading.Thread(Sub() client.OpenBlocking(New Uri($"ws://127.0.0.1:{_Fixture.WebPort}/simon"), "net", False, False, "", "", "*")) With {.IsBackground = True}
        t.Start()
        Assert.True(opened.Wait(5000))

        ' The first line ('TriggerDK: MIn) sets the trigger, and <<…>> names data points: MIn set
        ' to 21 gives MOut 42.
        Dim macro As New clsMacro With {.sName = "Doubler", .istAktiv = 1, .MacroText = "'TriggerDK: MIn" & vbLf & "<<MOut>> = <<MIn>> * 2"}
        ' StartOut is written by the @OnStartUp+10 trigger after the reload, not by any data
        ' change.
        Dim onStartup As New clsMacro With {.sName = "AtStart", .istAktiv = 1, .MacroText = "'TriggerDK: @OnStartUp+10" & vbLf & "<<StartOut>> = 10"}
        ' The @Minute trigger writes the current minute into MinuteOut.
        Dim perMinute As New clsMacro With {.sName = "EachMinute", .istAktiv = 1, .MacroText = "'TriggerDK: @Minute" & vbLf & "<<MinuteOut>> = <<@Minute>>"}
        ' RHot tests RIn > 5: when true it writes 1 to ROut, when false 0.
        Dim rule As New clsRegel With {.sName = "RHot", .IstAktiv = 1, .BOperator = "And"}
        rule.RegelDetails.Add(New clsRegelDetail With {.refsName = "RHot", .refDataKonfig = "RIn", .COperator = ">", .CTyp = clsRegel.RegelCTyp.Value, .CValue = "5"})
        rule.RegelErg.Add(New clsRegelErg With {.refsName = "RHot", .RegTyp = clsRegel.RegelCTyp.Value, .ErgTyp = True, .ErgValue = "1", .TargetDataKonfig = "ROut"})
        rule.RegelErg.Add(New clsRegelErg With {.refsName = "RHot", .RegTyp = clsRegel.RegelCTyp.Value, .ErgTyp = False, .ErgValue = "0", .TargetDataKonfig = "ROut"})
        ' A rule whose actions are a snapshot notification to a file, a mail (SILENT: not sent) and a macro run;
        ' the macro reads the course of WIn ([[WIn]]).
        Dim warn As New clsRegel With {.sName = "RWarn", .IstAktiv = 1, .BOperator = "And"}
        warn.RegelDetails.Add(New clsRegelDetail With {.refsName = "RWarn", .refDataKonfig = "WIn", .COperator = ">", .CTyp = clsRegel.RegelCTyp.Value, .CValue = "5"})
        warn.RegelErg.Add(New clsRegelErg With {.refsName = "RWarn", .RegTyp = clsRegel.RegelCTyp.Meldung, .ErgTyp = True, .TargetDataKonfig = "SnapFile"})
        warn.RegelErg.Add(New clsRegelErg With {.refsName = "RWarn", .RegTyp = clsRegel.RegelCTyp.Meldung, .ErgTyp = True, .TargetDataKonfig = "MailOps"})
        warn.RegelErg.Add(New clsRegelErg With {.refsName = "RWarn", .RegTyp = clsRegel.RegelCTyp.Macro, .ErgTyp = True, .ErgValue = "Marker"})
        ' The test expects [[WIn]] to read "+" once WIn has been raised to 9, so that MarkOut
        ' becomes 5.
        Dim marker As New clsMacro With {.sName = "Marker", .istAktiv = 1, .MacroText = "If [[WIn]] = ""+"" Then <<MarkOut>> = 5"}
        ' The snapshot is written to snap.txt in the fixture folder, with {WIn} replaced by the
        ' point's value.
        Dim snapshot As New clsMeldung With {.sName = "SnapFile", .Typ = clsMeldung.MeldungTyp.Snapshot, .Ziel = IO.Path.Combine(_Fixture.Folder, "snap.txt"), .Text1 = "hot {WIn}"}
        Dim mail As New clsMeldung With {.sName = "MailOps", .Typ = clsMeldung.MeldungTyp.Email, .Ziel = "ops@127.0.0.1", .Text1 = "warm"}
        Dim formula As New clsFormel With {.sName = "FSum", .IstAktiv = 1, .formel = "<<FA>> + <<FB>>"}

        ' Macros, messages, rules and formulas are saved in this order, one request at a time.
        For Each request In {New JObject From {{"m", "save_macros"}, {"value", Serialize(macro, onStartup, perMinute, marker)}},
                             New JObject From {{"m", "save_meldung"}, {"value", Serialize(snapshot, mail)}},
                             New JObject From {{"m", "save_regeln"}, {"value", Serialize(rule, warn)}},
                             New JObject From {{"m", "save_formeln"}, {"value", Serialize(formula)}}}
            client.SendJObjectAfterEncryption(request)
            Dim answer As String = Nothing
            ' Frames are taken until "increaseimportcount", which closes each save's answers; any
            ' other frame is dropped, and 10 s without a frame fails the test.
            Do
                Assert.True(received.TryTake(answer, 10000), $"{request("m")} unanswered")
            Loop Until CStr(JObject.Parse(answer)("m")) = "increaseimportcount"
        Next
        client.SendJObjectAfterEncryption(New JObject From {{"m", "reloadhost"}})
        ' The reload counts as done once RHot is among the cached rules and FSum exists as a data
        ' point.
        HostFixture.WaitFor(Function() Cache.CachedRegeln.Any(Function(r) r.sName = "RHot") AndAlso Cache.NewDKCacheDictionary.ContainsKey("FSum"), 30000)
        Threading.Thread.Sleep(3000)
        client.Dispose()
        ' _Saved is set only at the end, so a failure here leaves it False and the next test tries
        ' again.
        _Saved = True
    End Sub

    Private Shared Function Value(name As String) As String
        Dim dk As clsDataKonfig = Nothing
        ' Returns the cached LastValue as text, or Nothing while the point does not exist.
        Return If(Cache.NewDKCacheDictionary.TryGetValue(name, dk), dk.LastValue, Nothing)
    End Function

    <Fact>
    Public Sub SavedMacroRuleAndFormulaWriteTheirOutputsOnChange()
        SaveAndReload()
        ' asTemp:=False sets the value as a real change of the data point, which is what the
        ' trigger below reacts to.
        Cache.MacroWert("MIn", asTemp:=False) = 21
        HostFixture.WaitFor(Function() Value("MOut") = "42", 10000)

        Cache.MacroWert("RIn", asTemp:=False) = 7
        ' Raising RIn to 7 and then lowering it to 2 checks both the true and the false action of
        ' RHot.
        HostFixture.WaitFor(Function() Value("ROut") = "1", 10000)
        Cache.MacroWert("RIn", asTemp:=False) = 2
        HostFixture.WaitFor(Function() Value("ROut") = "0", 10000)

        Cache.MacroWert("FA", asTemp:=False) = 3
        Cache.MacroWert("FB", asTemp:=False) = 4
        ' FSum appears as a data point holding 3 + 4.
        HostFixture.WaitFor(Function() Value("FSum") = "7", 10000)
    End Sub

    <Fact>
    Public Sub PlaceholderWithTwoCommasBecomesTheMarker()
        ' Running on a task with a 5 s wait makes a hang fail the test instead of blocking it.
        Dim replaced = Task.Run(Function() Cache.MeldungTextReplace("a {Unknown,1,2} b"))
        Assert.True(replaced.Wait(5000))
        ' A placeholder with two commas and an unknown name is replaced by the $DataKonfig:…$
        ' marker.
        Assert.Equal("a $DataKonfig:Unknown$ b", replaced.Result)
    End Sub

    <Fact>
    Public Sub RuleWritesSnapshotFileAndRunsMacro()
        SaveAndReload()
        Cache.MacroWert("WIn", asTemp:=False) = 9
        HostFixture.WaitFor(Function() Value("MarkOut") = "5", 10000)
        HostFixture.WaitFor(Function() IO.File.Exists(IO.Path.Combine(_Fixture.Folder, "snap.txt")), 10000)
        ' The snapshot text holds the value 9 followed by a comma.
        Assert.Equal("hot 9,", IO.File.ReadAllText(IO.Path.Combine(_Fixture.Folder, "snap.txt")))
    End Sub

    <Fact>
    Public Sub MacrosOnTheOnStartupTriggerAndTheMinuteTickRun()
        SaveAndReload()
        HostFixture.WaitFor(Function() Value("StartOut") = "10", 20000)
        ' The expected minute is read anew at each poll, and 65 s covers at least one full minute
        ' tick.
        HostFixture.WaitFor(Function() Value("MinuteOut") = CStr(Date.Now.Minute), 65000)
    End Sub
End Class
