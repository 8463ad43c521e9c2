Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports SiMon_Logging
Imports Simon_MobileAppWebsocketVBHandler
Imports WebSockets.Common
Imports WebSockets.Server
Imports Xunit

Public Class WSClientTests

    <Fact>
    Public Sub ClientConnectsSendsInitRequestAndGetsAnswerOrTimeout()
        Dim logger As New WebSocketLogger(New clsMainLogger(False, False, "WSClientTest"))
        ' Binding to port 0 lets the system choose a free port. The probe is stopped at once so
        ' the server can listen on that same port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()

        Using server As New WebServer(New ServiceFactory(AppContext.BaseDirectory, logger), logger)
            ' Answers requestinitconfigcomp as the host does (echoing c_id and clientID, version
            ' clamped to 1); anything else stays unanswered.
            AddHandler server.NewTextFrame,
                Sub(s, e)
                    ' e.Data holds the parsed request at index 1 and, at index 2, the connection's
                    ' SimonWebSocketService, through which the answer goes back encrypted.
                    Dim request = CType(e.Data(1), JObject)
                    If CStr(request("m")) <> "requestinitconfigcomp" Then Return
                    ' The client asks for version 3 below, and the clamp turns it into 1, which
                    ' the assertion on version then checks.
                    Dim answer As New JObject From {{"c_id", request("c_id")}, {"clientID", request("clientID")},
                                                    {"m", request("m")}, {"datenpunkte", "[]"}, {"version", Math.Min(CInt(request("version")), 1)}}
                    CType(e.Data(2), SimonWebSocketService).SendJObjectAfterEncryption(answer)
                End Sub
            server.Listen(port, IPAddress.Loopback, "", "")

            ' isHost as a redundancy partner opens it: the server must see a Host connection.
            Dim client As New clsWSClient(New clsWSInitInfo With {.targetIP = "127.0.0.1", .targetPort = port, .isHost = True, .logginObj = logger})
            client.ChangeSyncContext(Nothing)
            client.InitConnection()
            Try
                ' SpinUntil polls until the condition is true or the milliseconds run out,
                ' returning False on timeout. A client that never connects fails here instead of
                ' hanging.
                Assert.True(SpinWait.SpinUntil(Function() client.ConnectionUsable, 10000))
                Assert.Equal(enumConnectionInformation.wsConnInfo_connectedLocal, client.ConnectionInformationEnumValue)
                Assert.True(SpinWait.SpinUntil(Function() server.OpenConnections.Any(Function(c) c.SimonClientType = enumSimonTyp.Host), 5000))

                ' The server echoes clientID, which must equal the active client's
                ' WebSocketServiceID, so the request carries that ID.
                Dim init As New clsInitRequest(client, clsCacheBase.WebsocketMessageType.configrequestinitconfigcomp, 3, CancellationToken.None, Nothing, 5000)
                Dim result = init.SendAndWaitForInitRequest()
                Assert.True(result.WasSuccessful)
                Assert.Equal(1, CInt(result.AnswerItem("version")))
                Assert.Equal(client.GetActiveClient().WebSocketServiceID, CStr(result.AnswerItem("clientID")))

                ' The handler ignores this message type, so with a 500 ms wait the request must
                ' end unsuccessful with reason Timeout.
                Dim unanswered As New clsInitRequest(client, clsCacheBase.WebsocketMessageType.viewerrequestviewerinicomp, 1, CancellationToken.None, Nothing, 500)
                Dim timedOut = unanswered.SendAndWaitForInitRequest()
                Assert.False(timedOut.WasSuccessful)
                Assert.Equal(UnsuccessfulRequestReason.Timeout, timedOut.UnsuccessfulReason)
            Finally
                ' Closing in Finally shuts the client before the server is disposed, even when an
                ' assertion fails.
                client.ManuallyClose()
            End Try
        End Using
    End Sub

    ''' <summary>Runs body against a client connected to a local server whose answer to a request is made by answerFor (Nothing: no answer).</summary>
    Private Shared Sub WithServer(answerFor As Func(Of JObject, JObject), body As Action(Of clsWSClient))
        ' Same port probing and server setup as the test above, but without isHost, and with each
        ' answer taken from answerFor.
        Dim logger As New WebSocketLogger(New clsMainLogger(False, False, "WSClientTest"))
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Using server As New WebServer(New ServiceFactory(AppContext.BaseDirectory, logger), logger)
            AddHandler server.NewTextFrame,
                Sub(s, e)
                    Dim answer = answerFor(CType(e.Data(1), JObject))
                    If answer IsNot Nothing Then CType(e.Data(2), SimonWebSocketService).SendJObjectAfterEncryption(answer)
                End Sub
            server.Listen(port, IPAddress.Loopback, "", "")
            Dim client As New clsWSClient(New clsWSInitInfo With {.targetIP = "127.0.0.1", .targetPort = port, .logginObj = logger})
            client.ChangeSyncContext(Nothing)
            client.InitConnection()
            Try
                Assert.True(SpinWait.SpinUntil(Function() client.ConnectionUsable, 10000))
                body(client)
            Finally
                client.ManuallyClose()
            End Try
        End Using
    End Sub

    Private Shared Function ModuleLoginAnswer(request As JObject, data As String) As JObject
        ' Answers only modulelogin requests, echoing c_id and carrying the payload in d.
        If CStr(request("m")) <> "modulelogin" Then Return Nothing
        Return New JObject From {{"c_id", request("c_id")}, {"m", "modulelogin"}, {"d", data}}
    End Function

    <Fact>
    Public Sub ModuleLoginReturnsTheSocketThatLoggedIn()
        ' Success must hand back the very client object that sent the login as ResultingSocket.
        ' The payload is a HostModuleLoginResult passed through SerialiseAndCompress.
        WithServer(Function(r) ModuleLoginAnswer(r, SerialiseAndCompress(New HostModuleLoginResult With {.Success = True, .ServiceID = "svc1"})),
                   Sub(client)
                       ' Here the socket goes to SendAndWaitForLoginRequest and the constructor
                       ' gets Nothing; the next test passes it to the constructor instead.
                       Dim result = New clsModuleLogin(Nothing, 5000).SendAndWaitForLoginRequest(client, "mod", "key", HostAuthenticationType.ApiKey)
                       Assert.True(result.WasSuccessful)
                       Assert.Same(client, result.ResultingSocket)
                   End Sub)
    End Sub

    <Fact>
    Public Sub ModuleLoginWithUnreadableAnswerEndsByTimeout()
        WithServer(Function(r) ModuleLoginAnswer(r, "not a payload"),
                   Sub(client)
                       ' An undecodable d payload does not end the login at once: it waits out its
                       ' 1000 ms timeout. The 10 s Wait on Task.Run keeps the test from hanging.
                       Dim login = Task.Run(Function() New clsModuleLogin(client, 1000).SendAndWaitForLoginRequest("mod", "key", HostAuthenticationType.ApiKey))
                       Assert.True(login.Wait(10000))
                       Assert.Equal(UnsuccessfulHostRequestReason.Timeout, login.Result.UnsuccessfulDetailReason)
                   End Sub)
    End Sub

    <Fact>
    Public Sub DataRequestSentTwiceWaitsForTheSecondAnswer()
        Dim answered = 0
        ' Interlocked.Increment counts requestinitconfigcomp messages, so only the first one is
        ' answered. That answer carries no c_id.
        WithServer(Function(r) If(CStr(r("m")) = "requestinitconfigcomp" AndAlso Interlocked.Increment(answered) = 1,
                                  New JObject From {{"m", r("m")}, {"d", "first"}}, Nothing),
                   Sub(client)
                       ' The same request object is sent twice with a 500 ms timeout. The earlier
                       ' answer must not complete the second send, so that send ends with Timeout.
                       Dim request As New clsDataRequest(client, clsCacheBase.WebsocketMessageType.configrequestinitconfigcomp, CancellationToken.None, 1, Nothing, 500)
                       Assert.True(request.SendAndWaitForAnswer().WasSuccessful)
                       Assert.Equal(UnsuccessfulRequestReason.Timeout, request.SendAndWaitForAnswer().UnsuccessfulReason)
                   End Sub)
    End Sub

    <Fact>
    Public Sub InitRequestCancelledWhileWaitingReportsCancelled()
        WithServer(Function(r) Nothing,
                   Sub(client)
                       ' The source cancels after 300 ms, well before the 5000 ms timeout, and the
                       ' server never answers, so the reason must be Cancelled and not Timeout.
                       Using cts As New CancellationTokenSource(300)
                           Dim result = New clsInitRequest(client, clsCacheBase.WebsocketMessageType.configrequestinitconfigcomp, 1, cts.Token, Nothing, 5000).SendAndWaitForInitRequest()
                           Assert.Equal(UnsuccessfulRequestReason.Cancelled, result.UnsuccessfulReason)
                       End Using
                   End Sub)
    End Sub

End Class
