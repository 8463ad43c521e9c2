Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Threading
Imports GarroDor.Library
Imports Microsoft.Extensions.DependencyInjection
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports SiMon_Logging
Imports Simon_MobileAppWebsocketVBHandler
Imports WebSockets.Common
Imports Xunit

''' <summary>Host A (the fixture) and host B (a second process on 127.0.0.1): A's websocket connector reads a data point of B.</summary>
<Collection("Host")>
Public Class TwoHostTests
    Private ReadOnly _Fixture As HostFixture

    Public Sub New(fixture As HostFixture)
        _Fixture = fixture
    End Sub

    ''' <summary>Starts host B from host/bin in its own folder with its own simon.jini.</summary>
    Private Shared Function StartHostB(folder As String, port As Integer) As Process
        Dim root = AppContext.BaseDirectory
        While Not File.Exists(Path.Combine(root, "SiMon.sln")) : root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar)) : End While
        Dim bin = Path.Combine(root, "host", "bin", "Debug", "net10.0")
        For Each f In Directory.GetFiles(bin, "*", SearchOption.AllDirectories)
            Dim target = Path.Combine(folder, Path.GetRelativePath(bin, f))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target, True)
        Next
        Dim psi As New ProcessStartInfo("dotnet", $"GarroDor.Host.dll LOCALINI WEBIP:127.0.0.1 WEBPORT:{port}") With {.WorkingDirectory = folder, .RedirectStandardOutput = True}
        Dim p = Process.Start(psi)
        p.BeginOutputReadLine()
        Return p
    End Function

    Private Shared Function Connect(port As Integer) As clsWSClient
        Dim c As New clsWSClient(New clsWSInitInfo With {.targetIP = "127.0.0.1", .targetPort = port,
                                 .logginObj = New WebSocketLogger(New clsMainLogger(False, False, "TwoHostTests"))})
        c.ChangeSyncContext(Nothing)
        c.InitConnection()
        Assert.True(SpinWait.SpinUntil(Function() c.ConnectionUsable, 30000))
        Return c
    End Function

    Private Shared Sub Send(c As clsWSClient, method As String, parameters As Dictionary(Of String, String))
        c.SendWebSocket(SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(c.GetActiveClient().WebSocketServiceID, method, "", "", "value", parameters, c.GetWSBase()))
    End Sub

    Private Shared Sub CreateDK(c As clsWSClient, name As String)
        Dim dk As New clsDataKonfig With {.ID = -1, .sName = name, .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric}
        Send(c, "createdk", New Dictionary(Of String, String) From {{"v", modWebsocket.CompressString(modSerialization.Serialize(New List(Of clsDataKonfig) From {dk}))}})
    End Sub

    <Fact>
    Public Sub DataPointChangedOnHostBAppearsOnHostA()
        Dim name = "TwoHost_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim folder = Path.Combine(Path.GetTempPath(), "simon-hostb-" & Path.GetRandomFileName())
        Dim port = HostFixture.FreePort()
        Dim hostB = StartHostB(folder, port)
        Dim clientA As clsWSClient = Nothing, clientB As clsWSClient = Nothing
        Try
            clientB = Connect(port)
            CreateDK(clientB, name)
            clientA = Connect(_Fixture.WebPort)
            CreateDK(clientA, name)
            Dim cache = HostService.Services.GetRequiredService(Of clsCache)()
            HostFixture.WaitFor(Function() cache.NewDKCacheDictionary.ContainsKey(name), 10000)

            ' A's connector to B reads the data point; written through A's DB handler, then A reloads.
            Dim connector As New clsHostWebsocketConnector With {.sName = "HostB", .Active = True, .Target = "127.0.0.1", .Port = port, .Network = "", .Channel = ""}
            connector.Reads.Add(New clsHostWebsocketRead With {.Active = True, .refDKSName = name, .DKNewName = "", .refHost = "HostB"})
            HostService.Services.GetRequiredService(Of SIMON.IDBHandler)().WebsocketConnectors.schreibeWebsocketConnector(connector)
            HostService.Services.GetRequiredService(Of IHostReloadService)().ReloadHost().Wait()
            Dim wsCache = HostService.Services.GetRequiredService(Of IHostWebsocketCache)()
            HostFixture.WaitFor(Function() wsCache.WebsocketConnectorInfo.Clients.GetAllValues.Any(Function(x) x.sName = "HostB" AndAlso x.WebsocketClient.ConnectionUsable), 30000)

            Send(clientB, "postdk", New Dictionary(Of String, String) From {{"d", name & "|7"}})
            HostFixture.WaitFor(Function() HostService.Services.GetRequiredService(Of clsCache)().NewDKCacheDictionary(name).LastValue = "7", 20000)
        Finally
            clientA?.ManuallyClose()
            clientB?.ManuallyClose()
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
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim xn = HostService.Services.GetRequiredService(Of SIMON.IDBHandler)().XNSystem
        Dim reload = HostService.Services.GetRequiredService(Of IHostReloadService)()
        Dim wsModule = CType(HostService.Services.GetRequiredService(Of IHostModuleFactory)().Modules_TryGetSingle(SiMonModuleID.HostWebSocket), WebSocketModule)
        Try
            ' Without a target network the router stays off; with one, the host dials targetrouter (here 127.0.0.1).
            xn.updatexnsystem("tdb", "TwoHostNet")
            xn.updatexnsystem("targetrouter", "127.0.0.1")
            xn.updatexnsystem("routerport", CType(listener.LocalEndpoint, Net.IPEndPoint).Port.ToString())
            xn.updatexnsystem("router_connection_is_secure", "0")
            reload.ReloadHost().Wait()
            wsModule.InitRouterClient()
            Dim accept = listener.AcceptTcpClientAsync()
            Assert.True(accept.Wait(10000))
            Dim line = New StreamReader(accept.Result.GetStream()).ReadLine()
            Assert.StartsWith("GET /router", line)
        Finally
            wsModule.unloadRouterClient()
            xn.updatexnsystem("tdb", "")
            reload.ReloadHost().Wait()
            listener.Stop()
        End Try
    End Sub
End Class
