Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Threading
Imports CommunityToolkit.Mvvm.Messaging
Imports GarroDor.Library
Imports Microsoft.Extensions.DependencyInjection
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports SiMon_Common.Models
Imports SiMon_Common.Services
Imports SiMon_Logging
Imports Simon_MobileAppWebsocketVBHandler
Imports WebSockets.Common
Imports Xunit

''' <summary>
''' The clients' own senders against the host: 015's SaveHostDataService (data points created, an S7
''' configuration saved to a host that reports the product's version) and the viewer's (010) macro.
''' </summary>
<Collection("Host")>
Public Class ClientSaveMessageTests
    Implements IDisposable

    Private ReadOnly _Client As clsWSClient
    Private ReadOnly _ClientCache As New clsCache()
    Private ReadOnly _Messenger As New StrongReferenceMessenger()
    Private ReadOnly _Sender As Object

    Public Sub New(fixture As HostFixture)
        _Client = New clsWSClient(New clsWSInitInfo With {.targetIP = "127.0.0.1", .targetPort = fixture.WebPort,
                                  .logginObj = New WebSocketLogger(New clsMainLogger(False, False, "ClientSaveMessageTests"))})
        _Client.ChangeSyncContext(Nothing)
        ' The host confirms a save with increaseimportcount; the client's handler passes it on to the waiting sender.
        AddHandler _Client.JObjectReceived, Sub(s As Object, e As JObject)
                                                If CStr(e("m")) = "increaseimportcount" Then _Messenger.Send(New IncreaseImportCountMessage())
                                            End Sub
        _Client.InitConnection()
        Assert.True(SpinWait.SpinUntil(Function() _Client.ConnectionUsable, 10000))
        ' The viewer's sender (010, a WPF library copied beside these tests); the sender itself touches no WPF type.
        Dim viewer = Reflection.Assembly.LoadFrom(Path.Combine(AppContext.BaseDirectory, "SiMon_ViewerLibrary.dll"))
        _Sender = Activator.CreateInstance(viewer.GetType("SimonVis.clsWebsocketSender"), _ClientCache, _Client, Nothing, _Messenger)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Client.ManuallyClose()
    End Sub

    Private Shared ReadOnly Property Db As SIMON.IDBHandler
        Get
            Return HostService.Services.GetRequiredService(Of SIMON.IDBHandler)()
        End Get
    End Property

    ''' <summary>As a client after sign-in: the host's version data point from the init answer, and the save service on it.</summary>
    Private Function InitSaveService() As SaveHostDataService
        Dim init = New clsInitRequest(_Client, clsCacheBase.WebsocketMessageType.configrequestinitconfigcomp, 1, CancellationToken.None).SendAndWaitForInitRequest()
        Dim dks = modWebsocket.DecompressAndDeserialize(Of ObservableCollection(Of clsDataKonfig))(CStr(init.AnswerItem("datenpunkte")))
        _ClientCache.xNetDKHostAssemblyVersion = dks.Single(Function(d) d.sName = "@HostAssemblyVersion")
        Return New SaveHostDataService(_ClientCache, DirectCast(_Sender, IWebsocketSender), New DefaultLoggerService(New clsMainLogger(False, False, "ClientSaveMessageTests")))
    End Function

    <Fact>
    Public Async Function SaveServiceCreatesDataPointsAndKeepsTheOthers() As Task
        Dim service = InitSaveService()
        Dim first = "SaveCreate_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim second = "SaveCreate_" & Guid.NewGuid().ToString("N").Substring(0, 8)

        For Each name In {first, second}
            Dim dks As New List(Of clsDataKonfig) From {New clsDataKonfig With {.ID = -1, .sName = name, .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric}}
            Assert.True(Await service.SaveSpecificListOfDataKonfigs(dks, New SaveHostDataArguments()))
        Next

        Dim stored = Db.DataKonfigs.LoadDataKonfig()
        Assert.True(stored.ContainsKey(first) AndAlso stored.ContainsKey(second))
        HostFixture.WaitFor(Function() HostService.Services.GetRequiredService(Of clsCache)().NewDKCacheDictionary.ContainsKey(second), 10000)
    End Function

    <Fact>
    Public Async Function HostReportsTheProductVersionAndSaveServiceSavesS7() As Task
        Dim service = InitSaveService()
        Assert.Equal(New Version(5, 6, 0, 0), _ClientCache.GetHostAssemblyVersion())

        Dim name = "SaveS7_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        _ClientCache.CachedS7Config.Add(New clsConfigS7Base With {.sName = name, .IP = "127.0.0.1", .Rack = 0, .Slot = 1, .istAktiv = 0})
        Assert.True(Await service.SaveSelection({DevOpsSaveType.S7}.ToList(), New SaveHostDataArguments()))
        Assert.Contains(Db.S7.LoadS7(), Function(s) s.sName = name)
    End Function

    <Fact>
    Public Sub ViewerMacroIsStored()
        Dim name = "ViewerMacro_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        _Sender.SendViewerMacro(New clsMacro With {.sName = name, .istAktiv = 0, .MacroText = "' stored by the viewer"})
        HostFixture.WaitFor(Function() Db.Macros.LoadMacros(False).Any(Function(m) m.sName = name), 10000)
    End Sub
End Class
