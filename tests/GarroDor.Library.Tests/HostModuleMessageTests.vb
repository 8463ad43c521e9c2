Imports System.Collections.ObjectModel
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports SiMon_Logging
Imports Simon_MobileAppWebsocketVBHandler
Imports WebSockets.Common
Imports Xunit

''' <summary>
''' A module program (the README's ExampleModule) on the host's websocket: API key saved and login, the module
''' list, module commands and module data requests asked for by a client as the configuration tool (014) asks.
''' </summary>
<Collection("Host")>
Public Class HostModuleMessageTests
    Implements IDisposable

    Private ReadOnly _Fixture As HostFixture
    Private ReadOnly _Client As clsWSClient
    ''' <summary>
    ''' Every module made by NewModule is kept here so that Dispose can close its socket; otherwise
    ''' module connections would stay open on the host after the test.
    ''' </summary>
    Private ReadOnly _Modules As New List(Of ExampleModule)

    ''' <summary>
    ''' Each test instance opens its own client on the host's web port and waits up to 10 s until
    ''' the client is usable, so a host that cannot be reached fails the test here, before its body
    ''' runs.
    ''' </summary>
    Public Sub New(fixture As HostFixture)
        _Fixture = fixture
        _Client = New clsWSClient(New clsWSInitInfo With {.targetIP = "127.0.0.1", .targetPort = fixture.WebPort,
                                  .logginObj = New WebSocketLogger(New clsMainLogger(False, False, "HostModuleMessageTests"))})
        _Client.InitConnection()
        Assert.True(SpinWait.SpinUntil(Function() _Client.ConnectionUsable, 10000))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The module sockets are closed first, then the client that talked to the host about them.
        _Modules.ForEach(Sub(m) m.Socket.ManuallyClose())
        _Client.ManuallyClose()
    End Sub

    ''' <summary>Saves one valid API key as the configuration tool does (save_apikeyscomp, all keys at once) and returns it.</summary>
    Private Function SaveApiKey() As String
        ' A fresh GUID as key keeps keys saved by other tests apart, and the validity window (one
        ' day back to one day ahead of now) makes the key valid at the moment of login.
        Dim key As New clsApiKey With {.SName = "Test key", .Description = "", .IsActive = True, .Key = Guid.NewGuid().ToString(),
                                       .ValidFrom = Date.UtcNow.AddDays(-1), .ValidTo = Date.UtcNow.AddDays(1)}
        ' The callback id goes out with the request and comes back in the answer's "c_id", which
        ' is how the handler tells this answer apart from other traffic on the shared client.
        Dim callback = Guid.NewGuid().ToString()
        Dim answered As New ManualResetEventSlim()
        Dim handler = Sub(s As Object, e As JObject)
                          ' Only the message carrying this call's callback id releases the wait;
                          ' pushes and answers to other requests are ignored.
                          If CStr(e("c_id")) = callback Then answered.Set()
                      End Sub
        AddHandler _Client.JObjectReceived, handler
        Try
            ' The request carries the active client's service id, the method save_apikeyscomp, the
            ' one-key collection serialised and compressed, the callback id and "value" as the
            ' field name.
            _Client.SendWebSocket(SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(_Client.GetActiveClient().WebSocketServiceID, "save_apikeyscomp",
                                  modWebsocket.SerialiseAndCompress(New ObservableCollection(Of clsApiKey) From {key}), callback, "value"))
            ' If no answer with the callback id arrives within 10 s the test fails here, rather
            ' than later with a misleading login failure.
            Assert.True(answered.Wait(10000))
        Finally
            ' The handler is removed in Finally, even when the wait fails, so it does not stay
            ' attached to the client for the rest of the test.
            RemoveHandler _Client.JObjectReceived, handler
        End Try
        Return key.Key
    End Function

    Private Function NewModule() As ExampleModule
        ' The module is registered in _Modules before it is returned, so Dispose closes it even if
        ' the test fails right after.
        Dim exampleModule As New ExampleModule("127.0.0.1", _Fixture.WebPort)
        _Modules.Add(exampleModule)
        Return exampleModule
    End Function

    ''' <summary>A client's request as 014 sends it (clsDataRequest, data in "d"); the answer's JObject.</summary>
    Private Function Ask(type As clsCacheBase.WebsocketMessageType, Optional data As String = "") As JObject
        ' clsDataRequest sends the type and data and blocks until the answer or a failure; Ask
        ' asserts success, so callers only ever work with a real answer item.
        Dim answer = New clsDataRequest(_Client, type, CancellationToken.None).SendAndWaitForAnswer(data)
        Assert.True(answer.WasSuccessful)
        Return answer.AnswerItem
    End Function

    Private Function ListModules() As List(Of ModuleConnectionData)
        ' The module summary comes back compressed in the answer's "d" field and is decompressed
        ' and deserialised into the module list.
        Return modWebsocket.TryReadDataDecompressAndDeserialize(Of List(Of ModuleConnectionData))(Ask(clsCacheBase.WebsocketMessageType.moduleinfosummaryrequest), "d")
    End Function

    <Fact>
    Public Sub ModuleLogsInWithSavedApiKeyAndWrongKeyIsRefused()
        Dim key = SaveApiKey()
        ' The configuration tool reads the keys back from the init answer.
        Dim init = New clsInitRequest(_Client, clsCacheBase.WebsocketMessageType.configrequestinitconfigcomp, 1, CancellationToken.None).SendAndWaitForInitRequest()
        ' The init answer holds every saved key, compressed, under "apikeys"; the one just saved
        ' must be among them.
        Assert.Contains(modWebsocket.DecompressAndDeserialize(Of ObservableCollection(Of clsApiKey))(CStr(init.AnswerItem("apikeys"))), Function(k) k.Key = key)

        Dim login = NewModule().Login(key)
        Assert.True(login.WasSuccessful)
        ' The service id from the login must parse as a GUID; the other tests use it as the
        ' module's guid in the host's lists and requests.
        Assert.True(Guid.TryParse(login.ServiceID, Nothing))

        ' Two refusals are checked: a well-formed GUID that was never saved, and a string that is
        ' not a GUID at all.
        Assert.False(NewModule().Login(Guid.NewGuid().ToString()).WasSuccessful)
        Assert.False(NewModule().Login("no key").WasSuccessful)
    End Sub

    <Fact>
    Public Sub SummaryListsTheModuleWithItsCommandsUntilItDisconnects()
        Dim exampleModule = NewModule()
        Dim moduleID = Guid.Parse(exampleModule.Login(SaveApiKey()).ServiceID)

        ' The host asks the module for its commands after the login (moduleinforequest / moduleinfo).
        HostFixture.WaitFor(Function() ListModules().Any(Function(m) m.ModuleGuid = moduleID AndAlso m.Commands.Any(Function(c) c.Command = "hello")), 10000)
        ' Single also fails if the host lists the same module guid twice.
        Dim listed = ListModules().Single(Function(m) m.ModuleGuid = moduleID)
        Assert.Equal("Example module", listed.ModuleName)
        Assert.Equal("status", listed.Requests.Single().Request)

        ' Closing the module's socket must take it out of the summary; the poll below waits up to
        ' 10 s for that.
        exampleModule.Socket.ManuallyClose()
        HostFixture.WaitFor(Function() Not ListModules().Any(Function(m) m.ModuleGuid = moduleID), 10000)
    End Sub

    <Fact>
    Public Sub ModuleCommandRequestReachesTheModule()
        Dim exampleModule = NewModule()
        Dim moduleID = Guid.Parse(exampleModule.Login(SaveApiKey()).ServiceID)
        Dim received As New List(Of String)
        AddHandler exampleModule.CommandReceived, Sub(command)
                                                      ' The handler runs on the module's receiving thread,
                                                      ' so additions are locked against the test thread
                                                      ' that counts them.
                                                      SyncLock received
                                                          received.Add(command.Command)
                                                      End SyncLock
                                                  End Sub

        ' To the module by its guid, then to every module (the broadcast receiver 014 sends).
        For Each receiver In {moduleID, ModuleCommandRequestForHost.BroadcastReceiver}
            ' Receiver is a list of guids; in the second pass it holds only the broadcast
            ' receiver.
            Dim request As New ModuleCommandRequestForHost With {.Command = "hello", .Receiver = New List(Of Guid) From {receiver}}
            Dim answer = Ask(clsCacheBase.WebsocketMessageType.modulecommandrequest, modWebsocket.SerialiseAndCompress(request))
            Dim result = modWebsocket.TryReadDataDecompressAndDeserialize(Of WebsocketSendingResult)(answer, "r")
            Assert.True(result.Success)
            ' In both passes the sending result's details must name this module's id as a string,
            ' so the broadcast is shown to reach the module as well.
            Assert.Contains(result.MultiRequestDetails, Function(d) d.Id = moduleID.ToString())
        Next
        ' Two commands are expected at the module, one from the direct send and one from the
        ' broadcast.
        HostFixture.WaitFor(Function() received.Count = 2, 10000)
    End Sub

    <Fact>
    Public Sub ModuleDataRequestComesBackWithTheModulesAnswer()
        Dim moduleID = Guid.Parse(NewModule().Login(SaveApiKey()).ServiceID)

        ' Unlike a command request, a data request names exactly one receiving module.
        Dim request As New ModuleDataRequestForHost With {.Request = "status", .Receiver = moduleID}
        Dim answer = Ask(clsCacheBase.WebsocketMessageType.moduledatarequest, modWebsocket.SerialiseAndCompress(request))
        Dim result = modWebsocket.TryReadDataDecompressAndDeserialize(Of WebsocketSendingResult)(answer, "r")
        Assert.True(result.ReceivedAnswer)
        ' The module's answer to "status" travels back inside the sending result as Answer and is
        ' expected to be "running".
        Assert.Equal("running", CStr(result.Answer))

        ' A module that is not logged in: the failure comes back at once.
        request.Receiver = Guid.NewGuid()
        answer = Ask(clsCacheBase.WebsocketMessageType.moduledatarequest, modWebsocket.SerialiseAndCompress(request))
        ' A random guid matches no logged-in module, so the result comes back with Success set to
        ' False.
        Assert.False(modWebsocket.TryReadDataDecompressAndDeserialize(Of WebsocketSendingResult)(answer, "r").Success)
    End Sub

    <Fact>
    Public Sub ModuleLogReachesClientsWhileItsPushLogFlagIsSet()
        Dim exampleModule = NewModule()
        Dim moduleID = exampleModule.Login(SaveApiKey()).ServiceID
        Dim logs As New List(Of String)
        ' Only "modulelogging" messages are collected, with their "d" payload as the log text; the
        ' list is locked because the handler runs on the client's receiving thread.
        AddHandler _Client.JObjectReceived, Sub(s As Object, e As JObject)
                                                If CStr(e("m")) <> "modulelogging" Then Return
                                                SyncLock logs
                                                    logs.Add(CStr(e("d")))
                                                End SyncLock
                                            End Sub

        exampleModule.Log("first")
        ' The first log line reaching the client shows that pushing is on before the flag is
        ' changed.
        HostFixture.WaitFor(Function() logs.Contains("first"), 10000)

        ' The data "moduleID|0" clears the push-log flag for this module only.
        Ask(clsCacheBase.WebsocketMessageType.setmodulepushlogflag, moduleID & "|0")
        exampleModule.Log("held back")
        ' An absence cannot be polled for, so the test waits a fixed 500 ms and then checks that
        ' the line never arrived.
        Thread.Sleep(500)
        Assert.DoesNotContain("held back", logs)
    End Sub
End Class
