Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports GarroDor.Instance
Imports GarroDor.Library
Imports Microsoft.Extensions.DependencyInjection
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports SiMon_Logging
Imports Simon_MobileAppWebsocketVBHandler
Imports WebSockets.Common
Imports Xunit

''' <summary>
''' Host modules in the running host: a macro's compile error pushed to clients, a write to an absent PLC,
''' the SiMon UDP module's start and a peer's hello, the weather module on a local forecast file.
''' </summary>
<Collection("Host")>
Public Class HostModuleFaultTests
    Implements IDisposable

    Private ReadOnly _Fixture As HostFixture
    Private ReadOnly _Client As clsWSClient
    ''' <summary>Texts of the "configlog" messages the host pushed to the client.</summary>
    Private ReadOnly _Pushed As New ConcurrentQueue(Of String)

    Public Sub New(fixture As HostFixture)
        _Fixture = fixture
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
        _Client = New clsWSClient(New clsWSInitInfo With {.targetIP = "127.0.0.1", .targetPort = fixture.WebPort,
                                  .logginObj = New WebSocketLogger(New clsMainLogger(False, False, "HostModuleFaultTests"))})
        _Client.ChangeSyncContext(Nothing)
        AddHandler _Client.JObjectReceived, Sub(s As Object, e As JObject)
                                                If CStr(e("m")) = "configlog" Then _Pushed.Enqueue(CStr(e("d")))
                                            End Sub
        _Client.InitConnection()
        Assert.True(SpinWait.SpinUntil(Function() _Client.ConnectionUsable, 10000))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Client.ManuallyClose()
    End Sub

    Private ReadOnly Property Cache As clsCache
        Get
            Return CType(_Fixture.Host.DataCache, clsCache)
        End Get
    End Property

    ''' <summary>Sends one request; with a time-out, waits for the answer with the same c_id (Nothing if none came).</summary>
    Private Function Request(method As String, parameters As Dictionary(Of String, String), Optional timeoutMs As Integer = 0) As JObject
        Return HostFixture.Request(_Client, method, parameters, timeoutMs)
    End Function

    <Fact>
    Public Sub MacroCompileErrorIsPushedToClientsWithLineAndMessage()
        Request("postdk", New Dictionary(Of String, String) From {{"d", "xNetPushHostLogs|1"}})
        Dim macro As New clsMacro With {.sName = "Broken21", .istAktiv = 1, .MacroText = "Dim a As Integer = 1" & vbLf & "a = UnknownThing21"}
        Request("schreibemacro", New Dictionary(Of String, String) From {{"value", modSerialization.Serialize(macro)}})
        Try
            HostFixture.WaitFor(Function() HostService.Services.GetRequiredService(Of SIMON.IDBHandler)().Macros.LoadMacros(True).Any(Function(m) m.sName = "Broken21"), 10000)
            _Fixture.Reload()
            ' The macro module's own report of the compiler's messages (the compiler's log pushes its own line too).
            HostFixture.WaitFor(Function() _Pushed.Any(Function(p) p.Contains("[Macros] -> ") AndAlso p.Contains("> Source: Macro Broken21 (Line: 2)") AndAlso p.Contains("UnknownThing21")), 20000)
        Finally
            HostService.Services.GetRequiredService(Of SIMON.IDBHandler)().Macros.LoescheMacro("Broken21")
            Request("postdk", New Dictionary(Of String, String) From {{"d", "xNetPushHostLogs|0"}})
            _Fixture.Reload()
        End Try
    End Sub

    <Fact>
    Public Sub WriteToAbsentPlcLeavesTheClientsWebsocketAnswering()
        Cache.MacroWert("S7Absent21", True, False) = 0
        ' Sharp7's stand-in treats every address but 127.0.0.1 as an absent PLC (its connect times out).
        _Fixture.Exec("INSERT INTO TS7BASE (SNAME, IP, RACK, SLOT, READINTERVAL, ISTAKTIV) VALUES ('plc21', '127.0.0.2', 0, 1, 0, 1)")
        _Fixture.Exec("INSERT INTO TS7WRITECONFIGS (REFSNAME, REFDK, DBNUMBER, MPOSITION, TYP, ISTAKTIV) VALUES ('plc21', 'S7Absent21', 21, 0, @p0, 1)", CInt(S7Types._Int))
        Try
            _Fixture.Reload()
            Request("postdk", New Dictionary(Of String, String) From {{"d", "S7Absent21|5"}})
            Dim answer = Request("requesthostversion", New Dictionary(Of String, String), 5000)
            Assert.NotNull(answer)
            Assert.Equal("5", Cache.NewDKCacheDictionary("S7Absent21").LastValue)
        Finally
            _Fixture.Exec("DELETE FROM TS7WRITECONFIGS WHERE REFSNAME = 'plc21'")
            _Fixture.Exec("DELETE FROM TS7BASE WHERE SNAME = 'plc21'")
            ' Unloaded, the module ends its connect retries.
            HostService.Services.GetRequiredService(Of IHostModuleFactory)().Modules_CallUnLoad(SiMonModuleID.S7).Wait()
            Thread.Sleep(2500)
            _Fixture.Reload()
        End Try
    End Sub

    ''' <summary>
    ''' The module broadcasts its hello on this machine's network interfaces (ip / ifconfig, loopback left
    ''' out): both tools are switched off here, so it sends nothing out. It listens on 127.0.0.1 (udplisten),
    ''' where a peer's hello enters SiMonUDPList.
    ''' </summary>
    <Fact>
    Public Sub SiMonUdpModuleStartsAndTakesAPeersHello()
        Dim ipOff = modNetwork.IpCommandIsDisabled, ifconfigOff = modNetwork.IfConfigCommandIsDisabled
        modNetwork.IpCommandIsDisabled = True
        modNetwork.IfConfigCommandIsDisabled = True
        Request("postdk", New Dictionary(Of String, String) From {{"d", "xNetPushHostLogs|1"}})
        Try
            _Fixture.Reload("iname", "Host21", "udplisten", "127.0.0.1")
            HostFixture.WaitFor(Function() _Pushed.Any(Function(p) p.Contains("[SiMon-UDP] init done")), 20000)
            Dim hello = New CryptoLib.CryptWithSalt(clsCacheBase.AES_Pass, clsCacheBase.AES_Salt).Encrypt("Peer21|XNSystem|@hello|SiMon|8080")
            Using peer As New Net.Sockets.UdpClient()
                peer.Send(Text.Encoding.ASCII.GetBytes(hello), hello.Length, "127.0.0.1", SiMonUDPModule.UDP_Host_ListenPort)
            End Using
            HostFixture.WaitFor(Function() Cache.SiMonUDPList.Any(Function(x) x.Name = "Peer21" AndAlso x.IP = "127.0.0.1" AndAlso x.Port = 8080 AndAlso x.Typ = clsSiMonInstanz.InstanzTyp.XNSystem), 10000)
        Finally
            Request("postdk", New Dictionary(Of String, String) From {{"d", "xNetPushHostLogs|0"}})
            _Fixture.Reload("iname", "", "udplisten", "0.0.0.0")
            modNetwork.IpCommandIsDisabled = ipOff
            modNetwork.IfConfigCommandIsDisabled = ifconfigOff
        End Try
    End Sub

    <Fact>
    Public Sub WeatherModuleWritesTheForecastsOfTheLocalFile()
        ' The host's working folder is the test's.
        Dim file = Path.Combine(Environment.CurrentDirectory, "weather.csv")
        IO.File.WriteAllText(file, Date.Today.AddDays(1).ToString("yyyy-MM-dd") & " 15:00;3;11;24;60;1013;4" & vbLf)
        Cache.MacroWert("wetter_latitude", True, False) = 48
        Cache.MacroWert("wetter_longitude", True, False) = 11
        Try
            _Fixture.Reload("wetter_istaktiv", "1", "wetter_interval", "1")
            HostFixture.WaitFor(Function() Cache.NewDKCacheDictionary.ContainsKey(Cache.TempMaxName) AndAlso Cache.NewDKCacheDictionary(Cache.TempMaxName).LastValue = "24", 20000)
            Dim value = Function(name As String) Cache.NewDKCacheDictionary(name).LastValue
            Assert.Equal({"11", "60", "3", "4", "1013"},
                         {value(Cache.TempMinName), value(Cache.HumidityName), value(Cache.WetterName), value(Cache.WindSpName), value(Cache.PressName)})
        Finally
            IO.File.Delete(file)
            _Fixture.Reload("wetter_istaktiv", "0")
        End Try
    End Sub
End Class
