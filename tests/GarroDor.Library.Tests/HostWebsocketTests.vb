Imports System.Collections.ObjectModel
Imports System.Threading
Imports GarroDor.Library
Imports Microsoft.Extensions.DependencyInjection
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports SiMon_Logging
Imports Simon_MobileAppWebsocketVBHandler
Imports WebSockets.Common
Imports Xunit

''' <summary>A client on the host's websocket (127.0.0.1): login, init config, data points created, posted, read back and pushed, saved and reloaded, host version.</summary>
<Collection("Host")>
Public Class HostWebsocketTests
    Implements IDisposable

    Private ReadOnly _Fixture As HostFixture
    Private ReadOnly _Client As clsWSClient
    ' The admin user the host creates at start (SIMON_ADMIN_USER/SIMON_ADMIN_PASS, else its defaults).
    Private ReadOnly _AdminUser As String = If(Environment.GetEnvironmentVariable("SIMON_ADMIN_USER"), "<ADMIN_USER>")
    Private ReadOnly _AdminPass As String = If(Environment.GetEnvironmentVariable("SIMON_ADMIN_PASS"), "<ADMIN_PASSWORD>")

    Public Sub New(fixture As HostFixture)
        _Fixture = fixture
        ' HostFixture.Connect opens this test's client on the host's web port.
        _Client = HostFixture.Connect(fixture.WebPort, "HostWebsocketTests")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Client.ManuallyClose()
    End Sub

    Private Function Request(method As String, parameters As Dictionary(Of String, String), Optional timeoutMs As Integer = 10000) As JObject
        ' Passes the parameters and timeout straight on to HostFixture.Request with this test's
        ' client.
        Return HostFixture.Request(_Client, method, parameters, timeoutMs)
    End Function

    <Fact>
    Public Sub AdminLogsInAndWrongPasswordIsRefused()
        Dim login As New clsLogin(_Client)
        ' The admin login must succeed and name "Main" as its startup schema.
        Dim ok = login.SendAndWaitForLoginRequest(_AdminUser, _AdminPass)
        Assert.True(ok.WasSuccessful)
        Assert.Equal("Main", ok.StartupSchema)

        ' Appending one character makes the password wrong; the refusal must give InvalidPassword
        ' as its reason.
        Dim refused = New clsLogin(_Client).SendAndWaitForLoginRequest(_AdminUser, _AdminPass & "x")
        Assert.False(refused.WasSuccessful)
        Assert.Equal(UnsuccessfulHostRequestReason.InvalidPassword, refused.UnsuccessfulDetailReason)
    End Sub

    <Fact>
    Public Sub InitConfigAnswersWithTheHostsDataPoints()
        Dim init = New clsInitRequest(_Client, clsCacheBase.WebsocketMessageType.configrequestinitconfigcomp, 1, CancellationToken.None).SendAndWaitForInitRequest()
        Assert.True(init.WasSuccessful)
        ' The answer repeats the version 1 that was sent with the request.
        Assert.Equal(1, CInt(init.AnswerItem("version")))
        Dim dks = modWebsocket.DecompressAndDeserialize(Of ObservableCollection(Of clsDataKonfig))(CStr(init.AnswerItem("datenpunkte")))
        Assert.Contains(dks, Function(d) d.sName = "xNetStartUpLog")
    End Sub

    <Fact>
    Public Sub CreatedDataPointTakesPostedValueInCacheAndDB()
        ' Eight hex characters of a new GUID make the name unique, so reruns against the same
        ' database files do not collide.
        Dim name = "WsTest_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' ID -1 marks a new data point; HistoryAndLastValue makes the host also write values to
        ' the history table, which requestvaluelist reads below.
        Dim dk As New clsDataKonfig With {.ID = -1, .sName = name, .Bez = "created over ws", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric,
                                 .history = clsDataKonfig.enumHistory.HistoryAndLastValue}
        Request("createdk", New Dictionary(Of String, String) From {{"v", modWebsocket.CompressString(modSerialization.Serialize(New List(Of clsDataKonfig) From {dk}))}}, 2000)

        Dim cache = HostService.Services.GetRequiredService(Of clsCache)()
        Dim hostDK As clsDataKonfig = Nothing
        ' TryGetValue fills hostDK with the host's own cached instance, so the later checks see
        ' the host's changes to it directly.
        HostFixture.WaitFor(Function() cache.NewDKCacheDictionary.TryGetValue(name, hostDK), 10000)
        ' A positive ID shows that the host saved the point and gave it a database ID.
        Assert.True(hostDK.ID > 0)

        ' Values travel in the websocket culture (de-DE), as clients format them.
        Request("postdk", New Dictionary(Of String, String) From {{"d", name & "|" & 42.5.ToString(_WebsocketCulture)}}, 1000)
        ' LastValue is a string, so it is compared with 42.5 formatted in the websocket culture.
        HostFixture.WaitFor(Function() hostDK.LastValue = 42.5.ToString(_WebsocketCulture), 10000)

        ' Read back from the host's history table (the DB stack writes it in batches).
        Dim list As ObservableCollection(Of clsWertMig) = Nothing
        HostFixture.WaitFor(Function()
                                ' The data "name|1" asks for the point's values; polling for up to
                                ' 20 s until exactly one entry is there covers the batched history
                                ' writes.
                                Dim values = Request("requestvaluelist", New Dictionary(Of String, String) From {{"value", name & "|1"}})
                                list = modSerialization.Deserialize(Of ObservableCollection(Of clsWertMig))(CStr(values("value")))
                                Return list IsNot Nothing AndAlso list.Count = 1
                            End Function, 20000)
        Assert.Equal(42.5, CDbl(list(0).Wert))

        ' changedk: the listed properties are taken from the sent data point, in the cache and in TDATAKONFIG.
        Request("changedk", New Dictionary(Of String, String) From {{"dksname", name}, {"properties", "[""Einheit""]"},
                {"dk", Newtonsoft.Json.JsonConvert.SerializeObject(New clsDataKonfig With {.sName = name, .Einheit = "kWh"})}}, 1000)
        HostFixture.WaitFor(Function() hostDK.Einheit = "kWh", 10000)
        Dim db = HostService.Services.GetRequiredService(Of SIMON.IDBHandler)()
        Assert.Equal("kWh", db.DataKonfigs.LoadDataKonfig()(name).Einheit)
    End Sub

    <Fact>
    Public Sub PostToUnknownDataPointStoresNothing()
        Dim name = "WsTest_Unknown_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' A value posted to an unknown name must not create a cache entry for it.
        Request("postdk", New Dictionary(Of String, String) From {{"d", name & "|1"}}, 500)
        Dim cache = HostService.Services.GetRequiredService(Of clsCache)()
        Assert.False(cache.NewDKCacheDictionary.ContainsKey(name))
    End Sub

    <Fact>
    Public Sub RequestDKsCompAnswersWithTheSystemDataPoints()
        ' The "*" filter asks for every data point; the answer comes back compressed under
        ' "datenpunkte".
        Dim answer = Request("requestdkscomp", New Dictionary(Of String, String) From {{"v", "*"}})
        Dim dks = modWebsocket.DecompressAndDeserialize(Of ObservableCollection(Of clsDataKonfig))(CStr(answer("datenpunkte")))
        Assert.Contains(dks, Function(d) d.sName = "xNetStartUpLog")
    End Sub

    <Fact>
    Public Sub PostedValueIsPushedAsRealtimeDKToASecondClient()
        Dim name = "WsPush_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim dk As New clsDataKonfig With {.ID = -1, .sName = name, .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric}
        Request("createdk", New Dictionary(Of String, String) From {{"v", modWebsocket.CompressString(modSerialization.Serialize(New List(Of clsDataKonfig) From {dk}))}}, 2000)
        HostFixture.WaitFor(Function() HostService.Services.GetRequiredService(Of clsCache)().NewDKCacheDictionary.ContainsKey(name), 10000)

        ' A second client is needed because the push goes to the clients that did not post the
        ' value; it gets its own logger name.
        Dim second As New clsWSClient(New clsWSInitInfo With {.targetIP = "127.0.0.1", .targetPort = _Fixture.WebPort,
                                      .logginObj = New WebSocketLogger(New clsMainLogger(False, False, "HostWebsocketTests2"))})
        second.ChangeSyncContext(Nothing)
        Dim pushed As String = Nothing
        AddHandler second.JObjectReceived, Sub(s As Object, e As JObject)
                                               ' Only realtimedk messages (case ignored) whose "d"
                                               ' starts with this point's name are kept.
                                               If String.Equals(CStr(e("m")), "realtimedk", StringComparison.OrdinalIgnoreCase) AndAlso CStr(e("d")).StartsWith(name & "|") Then pushed = CStr(e("d"))
                                           End Sub
        second.InitConnection()
        Try
            Assert.True(SpinWait.SpinUntil(Function() second.ConnectionUsable, 10000))
            ' The value is posted through the first client while the second one waits for the
            ' push.
            Request("postdk", New Dictionary(Of String, String) From {{"d", name & "|" & 7.5.ToString(_WebsocketCulture)}}, 500)
            HostFixture.WaitFor(Function() pushed IsNot Nothing, 10000)
            ' The pushed payload has the same "name|value" form as the post, with the value in the
            ' websocket culture.
            Assert.Equal(name & "|" & 7.5.ToString(_WebsocketCulture), pushed)
        Finally
            second.ManuallyClose()
        End Try
    End Sub

    <Fact>
    Public Sub Base64ValueWithoutTimeIsStoredAtTheCurrentTime()
        Dim name = "WsB64_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim dk As New clsDataKonfig With {.ID = -1, .sName = name, .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric}
        Request("createdk", New Dictionary(Of String, String) From {{"v", modWebsocket.CompressString(modSerialization.Serialize(New List(Of clsDataKonfig) From {dk}))}}, 2000)
        Dim hostDK As clsDataKonfig = Nothing
        HostFixture.WaitFor(Function() HostService.Services.GetRequiredService(Of clsCache)().NewDKCacheDictionary.TryGetValue(name, hostDK), 10000)

        ' The value "3" is sent as Base64 of its UTF-8 bytes, with no time given.
        Request("realtimedkbase64", New Dictionary(Of String, String) From {{"dk", name}, {"d", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("3"))}}, 500)
        HostFixture.WaitFor(Function() hostDK.LastValue = "3", 10000)
        ' Without a time the host stamps the value itself, so lastvalueupdate must be recent.
        Assert.True(hostDK.lastvalueupdate > Date.Now.AddHours(-1))
    End Sub

    <Fact>
    Public Sub SavedDataPointIsThereAfterReloadHost()
        Dim name = "WsSaved_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' save_datakonfigs takes the full list: points left out are deleted from TDATAKONFIG.
        Dim answer = Request("requestdkscomp", New Dictionary(Of String, String) From {{"v", "*"}})
        Dim dks = modWebsocket.DecompressAndDeserialize(Of ObservableCollection(Of clsDataKonfig))(CStr(answer("datenpunkte")))
        ' The full list is read back first because save_datakonfigs deletes every point left out
        ' of it; the new point is added with ID 0.
        dks.Add(New clsDataKonfig With {.ID = 0, .sName = name, .Bez = "saved", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric})
        Request("save_datakonfigs", New Dictionary(Of String, String) From {{"value", modSerialization.Serialize(dks)}}, 2000)
        ' reloadhost makes the host read the data points again from the database, so the new point
        ' can only reach the cache through the saved row.
        Request("reloadhost", New Dictionary(Of String, String), 500)

        ' The reload can take a while, so the wait here is up to 30 s.
        HostFixture.WaitFor(Function() HostService.Services.GetRequiredService(Of clsCache)().NewDKCacheDictionary.ContainsKey(name), 30000)
        Dim db = HostService.Services.GetRequiredService(Of SIMON.IDBHandler)()
        Assert.Equal("saved", db.DataKonfigs.LoadDataKonfig()(name).Bez)
    End Sub

    <Fact>
    Public Sub PushTokenIsStoredWhenItsDataPointIsNotInTheCache()
        Dim cache = HostService.Services.GetRequiredService(Of clsCache)()
        Dim removed As clsDataKonfig = Nothing
        ' Removing @PushTokens from the cache forces the path where the token's data point is
        ' missing.
        cache.NewDKCacheDictionary.TryRemove("@PushTokens", removed)

        Request("registerpushtoken", New Dictionary(Of String, String) From {{"value", "token1"}}, 1000)

        Dim dk As clsDataKonfig = Nothing
        HostFixture.WaitFor(Function() cache.NewDKCacheDictionary.TryGetValue("@PushTokens", dk), 10000)
        ' The token is stored in lastvaluetext followed by ";".
        Assert.Contains("token1;", dk.lastvaluetext)
        ' The cache's xNetDKPushIds must point at the same instance that is now in the dictionary.
        Assert.Same(dk, cache.xNetDKPushIds)
    End Sub

    <Fact>
    Public Sub RequestHostVersionAnswersTheVersion()
        Dim answer = Request("requesthostversion", New Dictionary(Of String, String))
        Assert.Equal("hostversion", CStr(answer("m")))
        ' The host answers with "hostversion" in "m" and its version in "d".
        Assert.Equal("1.0.0", CStr(answer("d")))
    End Sub
End Class
