Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports GarroDor.Instance
Imports GarroDor.Library
Imports SiMon_Classes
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

    ''' <summary>Polls until the condition holds; fails the test after the time-out.</summary>
    Public Shared Sub WaitFor(condition As Func(Of Boolean), timeoutMs As Integer)
        Dim sw = Diagnostics.Stopwatch.StartNew()
        While Not condition()
            If sw.ElapsedMilliseconds > timeoutMs Then Throw New TimeoutException("condition not met in time")
            Threading.Thread.Sleep(50)
        End While
    End Sub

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
