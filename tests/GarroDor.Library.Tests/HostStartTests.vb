Imports System.Net.Sockets
Imports SiMon_Classes
Imports Xunit

<Collection("Host")>
Public Class HostStartTests
    Private ReadOnly _Fixture As HostFixture

    Public Sub New(fixture As HostFixture)
        _Fixture = fixture
    End Sub

    <Fact>
    Public Sub HostRunsOnItsSQLiteFilesAndListensOnItsWebPort()
        ' The host must report Running, have created config.db in the fixture folder and accept a
        ' plain TCP connection on its web port.
        Assert.Equal(HostInstanceStatus.Running, _Fixture.Host.Status)
        Assert.True(IO.File.Exists(IO.Path.Combine(_Fixture.Folder, "config.db")))
        Using client As New TcpClient()
            client.Connect("127.0.0.1", _Fixture.WebPort)
            Assert.True(client.Connected)
        End Using
    End Sub
End Class
