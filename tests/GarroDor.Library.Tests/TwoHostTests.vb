Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Threading
Imports GarroDor.Library
Imports Microsoft.Extensions.DependencyInjection
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports Simon_MobileAppWebsocketVBHandler
Imports Xunit

''' <summary>Host A (the fixture) and host B (a second process on 127.0.0.1): A's websocket connector reads a data point of B.</summary>
<Collection("Host")>
Public Class TwoHostTests
    Private ReadOnly _Fixture As HostFixture

    Public Sub New(fixture As HostFixture)
        _Fixture = fixture
    End Sub

    ''' <summary>Starts a host from host/bin in its own folder with its own simon.jini (inside network namespace netns when given).</summary>
    Private Shared Function StartHost(folder As String, port As Integer, Optional netns As String = Nothing) As Process
        ' Walks up from the test binaries to the folder holding SiMon.sln.
        Dim root = AppContext.BaseDirectory
        While Not File.Exists(Path.Combine(root, "SiMon.sln")) : root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar)) : End While
        Dim bin = Path.Combine(root, "host", "bin", "Debug", "net10.0")
        ' Copies the whole host build tree into the folder, so the process runs with its own
        ' working directory and its own database files there.
        For Each f In Directory.GetFiles(bin, "*", SearchOption.AllDirectories)
            Dim target = Path.Combine(folder, Path.GetRelativePath(bin, f))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target, True)
        Next
        Dim args = $"GarroDor.Host.dll LOCALINI WEBIP:127.0.0.1 WEBPORT:{port}"
        ' With a namespace, the host is started as "ip netns exec <ns> dotnet …" and sees only
        ' that namespace's network.
        Dim psi As New ProcessStartInfo(If(netns Is Nothing, "dotnet", "ip"), If(netns Is Nothing, args, $"netns exec {netns} dotnet {args}")) With {.WorkingDirectory = folder, .RedirectStandardOutput = True}
        Dim p = Process.Start(psi)
        ' Reading stdout asynchronously keeps the redirected pipe drained, so the child process
        ' does not stall on a full buffer.
        p.BeginOutputReadLine()
        Return p
    End Function

    Private Shared Function Connect(port As Integer) As clsWSClient
        ' Allows 30 s, since a freshly started host process needs time before it accepts
        ' connections.
        Return HostFixture.Connect(port, "TwoHostTests", 30000)
    End Function

    Private Shared Sub Send(c As clsWSClient, method As String, parameters As Dictionary(Of String, String))
        ' Builds the websocket frame with the client's service id and base and sends it without
        ' waiting for an answer.
        c.SendWebSocket(SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(c.GetActiveClient().WebSocketServiceID, method, "", "", "value", parameters, c.GetWSBase()))
    End Sub

    Private Shared Sub CreateDK(c As clsWSClient, name As String, Optional typ As clsDataKonfig.DataKonfigTyp = clsDataKonfig.DataKonfigTyp._Numeric)
        ' The new point carries only ID -1, its name and its type, and is sent as a one-element
        ' list.
        Dim dk As New clsDataKonfig With {.ID = -1, .sName = name, .valuetyp = typ}
        Send(c, "createdk", New Dictionary(Of String, String) From {{"v", modWebsocket.CompressString(modSerialization.Serialize(New List(Of clsDataKonfig) From {dk}))}})
    End Sub

    ''' <summary>B's values at connect come with B's answer to requestdkscomp, later changes as realtimedk.</summary>
    <Fact>
    Public Sub DataPointChangedOnHostBAppearsOnHostA()
        ' The random suffix keeps names unique on the shared fixture host across runs.
        Dim name = "TwoHost_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim intName = name & "_int", boolName = name & "_bool"
        Dim folder = Path.Combine(Path.GetTempPath(), "simon-hostb-" & Path.GetRandomFileName())
        Dim port = HostFixture.FreePort()
        Dim hostB = StartHost(folder, port)
        Dim clientA As clsWSClient = Nothing, clientB As clsWSClient = Nothing
        Try
            clientB = Connect(port)
            clientA = Connect(_Fixture.WebPort)
            ' The same three points are created on B, the source, and on A, the target of the
            ' connector.
            For Each c In {clientB, clientA}
                CreateDK(c, name)
                CreateDK(c, intName, clsDataKonfig.DataKonfigTyp._Integer)
                CreateDK(c, boolName, clsDataKonfig.DataKonfigTyp._Bool)
            Next
            Dim cache = HostService.Services.GetRequiredService(Of clsCache)()
            HostFixture.WaitFor(Function() {name, intName, boolName}.All(Function(n) cache.NewDKCacheDictionary.ContainsKey(n)), 10000)
            Dim configB = Path.Combine(folder, "simon_config.db")
            ' Reads B's database file directly. LIKE name% matches name, name_int and name_bool,
            ' hence "3".
            HostFixture.WaitFor(Function() ReadConfig(configB, "SELECT COUNT(*) FROM TDATAKONFIG WHERE SNAME LIKE @p", name & "%") = "3", 10000)
            ' postdk takes "name|value", one pair per message.
            For Each d In {name & "|3", intName & "|5", boolName & "|1"}
                Send(clientB, "postdk", New Dictionary(Of String, String) From {{"d", d}})
            Next
            ' B must have stored the values before A starts reading them.
            HostFixture.WaitFor(Function() ReadConfig(configB, "SELECT LASTVALUENUMERIC FROM TDATAKONFIG WHERE SNAME = @p", name) = "3" AndAlso
                                           ReadConfig(configB, "SELECT LASTVALUEINT FROM TDATAKONFIG WHERE SNAME = @p", intName) = "5" AndAlso
                                           ReadConfig(configB, "SELECT LASTVALUEBOOL FROM TDATAKONFIG WHERE SNAME = @p", boolName) = "1", 20000)

            ' A's connector to B reads the data points; written through A's DB handler, then A reloads.
            Dim connector As New clsHostWebsocketConnector With {.sName = "HostB", .Active = True, .Target = "127.0.0.1", .Port = port, .Network = "", .Channel = ""}
            For Each n In {name, intName, boolName}
                connector.Reads.Add(New clsHostWebsocketRead With {.Active = True, .refDKSName = n, .DKNewName = "", .refHost = "HostB"})
            Next
            ' The connector is saved through A's DB handler, and A's reload then starts it.
            HostService.Services.GetRequiredService(Of SIMON.IDBHandler)().WebsocketConnectors.schreibeWebsocketConnector(connector)
            HostService.Services.GetRequiredService(Of IHostReloadService)().ReloadHost().Wait()
            Dim wsCache = HostService.Services.GetRequiredService(Of IHostWebsocketCache)()
            ' Waits until A's connector client for "HostB" exists and its connection is usable.
            HostFixture.WaitFor(Function() wsCache.WebsocketConnectorInfo.Clients.GetAllValues.Any(Function(x) x.sName = "HostB" AndAlso x.WebsocketClient.ConnectionUsable), 30000)

            ' Looks the point up in A's cache on every call, so each poll sees the current value.
            Dim value = Function(n As String) HostService.Services.GetRequiredService(Of clsCache)().NewDKCacheDictionary(n).LastValue
            HostFixture.WaitFor(Function() value(name) = "3" AndAlso value(intName) = "5" AndAlso value(boolName) = "1", 20000)

            For Each d In {name & "|7", intName & "|9", boolName & "|0"}
                Send(clientB, "postdk", New Dictionary(Of String, String) From {{"d", d}})
            Next
            HostFixture.WaitFor(Function() value(name) = "7" AndAlso value(intName) = "9" AndAlso value(boolName) = "0", 20000)
            ' Switching the bool back to 1 checks a further change after 0, not only the first
            ' one.
            Send(clientB, "postdk", New Dictionary(Of String, String) From {{"d", boolName & "|1"}})
            HostFixture.WaitFor(Function() value(boolName) = "1", 20000)
        Finally
            clientA?.ManuallyClose()
            clientB?.ManuallyClose()
            ' Kill(True) ends the whole process tree. A folder that cannot be deleted is left
            ' behind, since IOException is ignored.
            hostB.Kill(True)
            hostB.WaitForExit()
            Try
                Directory.Delete(folder, True)
            Catch ex As IOException
            End Try
        End Try
    End Sub

    <Fact>
    Public Sub RouterClientDialsTheRouterSetOnThisMachine()
        ' Port 0 lets the system pick a free port; this listener stands in for the router.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim xn = HostService.Services.GetRequiredService(Of SIMON.IDBHandler)().XNSystem
        Dim reload = HostService.Services.GetRequiredService(Of IHostReloadService)()
        Dim wsModule = CType(HostService.Services.GetRequiredService(Of IHostModuleFactory)().Modules_TryGetSingle(SiMonModuleID.HostWebSocket), WebSocketModule)
        Try
            ' Without a target network the router stays off; with one, the host dials targetrouter (here 127.0.0.1).
            xn.updatexnsystem("tdb", "TwoHostNet")
            xn.updatexnsystem("targetrouter", "127.0.0.1")
            ' The router port is taken from the port the listener actually got.
            xn.updatexnsystem("routerport", CType(listener.LocalEndpoint, Net.IPEndPoint).Port.ToString())
            ' A plain connection makes the first bytes readable as an HTTP request line.
            xn.updatexnsystem("router_connection_is_secure", "0")
            reload.ReloadHost().Wait()
            ' The router client is started explicitly after the reload.
            wsModule.InitRouterClient()
            Dim accept = listener.AcceptTcpClientAsync()
            Assert.True(accept.Wait(10000))
            Dim line = New StreamReader(accept.Result.GetStream()).ReadLine()
            ' The first line of the client's websocket upgrade request must target /router.
            Assert.StartsWith("GET /router", line)
        Finally
            ' Restores the state: the router client is unloaded, tdb is emptied and the host
            ' reloads.
            wsModule.unloadRouterClient()
            xn.updatexnsystem("tdb", "")
            reload.ReloadHost().Wait()
            listener.Stop()
        End Try
    End Sub

    Private Shared Sub Run(command As String)
        ' Runs the "ip" tool with the given arguments and waits for it; its exit code is not
        ' checked.
        Using p = Process.Start("ip", command)
            p.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' A redundant pair: both hosts list "A|B". A (this machine's namespace) serves 127.0.0.1:80; B runs in its own
    ''' network namespace joined to A by a veth pair (198.18.77.1 = A, 198.18.77.2 = B), as two machines would.
    ''' A starts first and becomes master; B, started later, stays slave and takes A's values over.
    ''' </summary>
    <Fact>
    Public Sub RedundantPairSlaveTakesOverMasterValues()
        Dim name = "Redundanz_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim tag = Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim ns = "simon-" & tag
        Dim folderA = Path.Combine(Path.GetTempPath(), "simon-hosta-" & Path.GetRandomFileName())
        Dim folderB = Path.Combine(Path.GetTempPath(), "simon-hostb-" & Path.GetRandomFileName())
        Dim hostA As Process = Nothing, hostB As Process = Nothing, client As clsWSClient = Nothing
        Try
            ' A first runs alone to make the database: the data point and the redundancy addresses, set as a client sets them.
            Dim port = HostFixture.FreePort()
            hostA = StartHost(folderA, port)
            client = Connect(port)
            CreateDK(client, name)
            ' The two addresses match the veth addresses assigned further down.
            Dim xn As New ObservableCollection(Of clsXNSystem) From {New clsXNSystem With {.BEZ = "redundanz_ip", .WERTTEXT = "198.18.77.1|198.18.77.2"}}
            ' This payload is serialized but not compressed, unlike createdk.
            Send(client, "save_xnsystem", New Dictionary(Of String, String) From {{"value", modSerialization.Serialize(xn)}})
            Dim configA = Path.Combine(folderA, "simon_config.db")
            HostFixture.WaitFor(Function() ReadConfig(configA, "SELECT COUNT(*) FROM xnsystemconfig WHERE BEZ = 'redundanz_ip' AND WERTTEXT <> ''", Nothing) = "1" AndAlso
                                           ReadConfig(configA, "SELECT COUNT(*) FROM TDATAKONFIG WHERE SNAME = @p", name) = "1", 20000)
            ' A is stopped so that its database files can be copied while no process holds them.
            client.ManuallyClose()
            hostA.Kill(True)
            hostA.WaitForExit()
            Directory.CreateDirectory(folderB)
            ' B starts from A's databases, so both hosts know the data point and the redundancy
            ' addresses.
            For Each dbFile In {"simon_config.db", "simon_history.db"}
                File.Copy(Path.Combine(folderA, dbFile), Path.Combine(folderB, dbFile))
            Next

            Run($"netns add {ns}")
            ' One end of the veth pair stays in this namespace and the other goes into ns. A /30
            ' leaves exactly the two addresses .1 and .2.
            Run($"link add sim{tag}a type veth peer name sim{tag}b netns {ns}")
            Run($"addr add 198.18.77.1/30 dev sim{tag}a")
            Run($"link set sim{tag}a up")
            Run($"-n {ns} addr add 198.18.77.2/30 dev sim{tag}b")
            Run($"-n {ns} link set sim{tag}b up")
            ' The namespace's loopback is down by default, and B needs it, like any host listening
            ' on 127.0.0.1.
            Run($"-n {ns} link set lo up")

            ' A is restarted before B, which makes A the master.
            hostA = StartHost(folderA, port)
            ' In redundancy mode the web server listens on port 80, where the partner dials it.
            client = Connect(80)
            hostB = StartHost(folderB, HostFixture.FreePort(), ns)
            Dim configB = Path.Combine(folderB, "simon_config.db")
            ' The value is posted again on every poll with a 1 s pause, for up to 60 s, until B's
            ' own database shows 7.
            HostFixture.WaitFor(Function()
                                    Send(client, "postdk", New Dictionary(Of String, String) From {{"d", name & "|7"}})
                                    Thread.Sleep(1000)
                                    Return ReadConfig(configB, "SELECT LASTVALUENUMERIC FROM TDATAKONFIG WHERE SNAME = @p", name) = "7"
                                End Function, 60000)
        Finally
            client?.ManuallyClose()
            For Each p In {hostA, hostB}
                If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill(True) : p.WaitForExit()
            Next
            ' Deleting the namespace also removes the veth end inside it.
            Run($"netns del {ns}")
            For Each f In {folderA, folderB}
                Try
                    Directory.Delete(f, True)
                Catch ex As IOException
                End Try
            Next
        End Try
    End Sub

    Private Shared Function ReadConfig(file As String, sql As String, parameter As String) As String
        ' Read-only mode with pooling off leaves no handle open on the other process's database,
        ' so its folder can be deleted later.
        Using con As New Microsoft.Data.Sqlite.SqliteConnection($"Data Source={file};Mode=ReadOnly;Pooling=False")
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@p", If(parameter, ""))
                ' A missing row yields an empty string. The invariant culture keeps numbers such
                ' as 3 as "3" for the comparisons.
                Return Convert.ToString(cmd.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture)
            End Using
        End Using
    End Function
End Class
