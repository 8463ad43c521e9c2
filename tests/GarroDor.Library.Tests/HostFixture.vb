Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports GarroDor.Instance
Imports GarroDor.Library
Imports Microsoft.Data.Sqlite
Imports Microsoft.Extensions.DependencyInjection
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Logging
Imports WebSockets.Common
Imports Xunit

''' <summary>
''' One host per test run (the host keeps module-level state): built as host/Program.vb builds it, on a new
''' SQLite file pair in a temp folder, its web server on 127.0.0.1 and a free port.
''' </summary>
Public Class HostFixture
    Implements IDisposable

    Public ReadOnly Property Folder As String = Path.Combine(Path.GetTempPath(), "simon-host-" & Path.GetRandomFileName())
    Public ReadOnly Property WebPort As Integer
    Public ReadOnly Property Host As IHostInstance

    Public Sub New()
        Directory.CreateDirectory(Folder)
        WebPort = FreePort()
        Dim ini As New clsIniOutput
        ini.GLOBAL.DBType = enumDBType.sqlite
        ini.GLOBAL.DBNameC = Path.Combine(Folder, "config.db")
        ini.GLOBAL.DBNameH = Path.Combine(Folder, "history.db")
        ini.GLOBAL.LoggingDirectory = Path.Combine(Folder, "logs")

        Dim builder As New HostInstanceBuilder()
        builder.InitHostStartupSettings(New CmdStartupSettingsBuilder({"WEBIP:127.0.0.1", $"WEBPORT:{WebPort}", "SILENT"}).Build())
        builder.InitDatabaseSettings(ini)
        builder.InitialiseServices()
        Host = builder.BuildHostInstance()
        Host.StartHostThread()
        WaitFor(Function() Host.Status = HostInstanceStatus.Running, 60000)
    End Sub

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>A client connected to the host on 127.0.0.1 at the port, logging under the name; fails the test if it is not usable in time.</summary>
    Public Shared Function Connect(port As Integer, name As String, Optional timeoutMs As Integer = 10000) As clsWSClient
        Dim c As New clsWSClient(New clsWSInitInfo With {.targetIP = "127.0.0.1", .targetPort = port,
                                 .logginObj = New WebSocketLogger(New clsMainLogger(False, False, name))})
        c.ChangeSyncContext(Nothing)
        c.InitConnection()
        Assert.True(Threading.SpinWait.SpinUntil(Function() c.ConnectionUsable, timeoutMs))
        Return c
    End Function

    ''' <summary>Polls until the condition holds; fails the test after the time-out.</summary>
    Public Shared Sub WaitFor(condition As Func(Of Boolean), timeoutMs As Integer)
        Dim sw = Diagnostics.Stopwatch.StartNew()
        While Not condition()
            If sw.ElapsedMilliseconds > timeoutMs Then Throw New TimeoutException("condition not met in time")
            Threading.Thread.Sleep(50)
        End While
    End Sub

    ''' <summary>Sends one request from the client; waits up to the time-out for the answer with the same c_id (and method m, if given); Nothing if none came.</summary>
    Public Shared Function Request(client As clsWSClient, method As String, parameters As Dictionary(Of String, String), timeoutMs As Integer, Optional m As String = Nothing) As JObject
        Dim callback = Guid.NewGuid().ToString()
        Dim answer As JObject = Nothing
        Dim received As New Threading.ManualResetEventSlim()
        Dim handler = Sub(s As Object, e As JObject)
                          If CStr(e("c_id")) = callback AndAlso (m Is Nothing OrElse CStr(e("m")) = m) Then answer = e : received.Set()
                      End Sub
        AddHandler client.JObjectReceived, handler
        Try
            client.SendWebSocket(SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(client.GetActiveClient().WebSocketServiceID, method, "", callback, "value", parameters, client.GetWSBase()))
            received.Wait(timeoutMs)
        Finally
            RemoveHandler client.JObjectReceived, handler
        End Try
        Return answer
    End Function

    ''' <summary>Writes the XNSystem settings (name, value, name, value ...) and reloads the host.</summary>
    Public Sub Reload(ParamArray xnSystem() As String)
        For i = 0 To xnSystem.Length - 1 Step 2
            HostService.Services.GetRequiredService(Of SIMON.IDBHandlerXNSystem)().updatexnsystem(xnSystem(i), xnSystem(i + 1))
        Next
        Host.SendHostCommand(HostCommandType.Reload).Wait()
    End Sub

    ''' <summary>Runs one statement on the host's config DB, values bound as @p0, @p1, ...</summary>
    Public Sub Exec(sql As String, ParamArray values As Object())
        Scalar(sql, values)
    End Sub

    ''' <summary>Runs one statement as Exec does and returns the first column of its first row.</summary>
    Public Function Scalar(sql As String, ParamArray values As Object()) As Object
        Using con As New SqliteConnection("Data Source=" & Path.Combine(Folder, "config.db"))
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = sql
                For i = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.StopHostAndWaitForFinish().Wait()
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

<CollectionDefinition("Host")>
Public Class HostCollection
    Implements ICollectionFixture(Of HostFixture)
End Class
