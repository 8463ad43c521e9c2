Imports System.Collections.ObjectModel
Imports System.Threading
Imports GarroDor.Library
Imports Microsoft.Extensions.DependencyInjection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports Simon_MobileAppWebsocketVBHandler
Imports Xunit

''' <summary>Configuration saved over the host's websocket as the configurator sends it: macro templates with unset fields, neural nets.</summary>
<Collection("Host")>
Public Class DBBackendSaveTests
    Implements IDisposable

    Private ReadOnly _Client As clsWSClient

    Public Sub New(fixture As HostFixture)
        _Client = HostFixture.Connect(fixture.WebPort, "DBBackendSaveTests")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Client.ManuallyClose()
    End Sub

    ''' <summary>Sends one request; waits up to the time-out for the answer with its c_id or, after a save_*, for increaseimportcount.</summary>
    Private Sub Send(method As String, key As String, value As String, Optional timeoutMs As Integer = 10000)
        Dim callback = Guid.NewGuid().ToString()
        Dim received As New ManualResetEventSlim()
        Dim handler = Sub(s As Object, e As JObject)
                          If CStr(e("c_id")) = callback OrElse CStr(e("m")) = "increaseimportcount" Then received.Set()
                      End Sub
        AddHandler _Client.JObjectReceived, handler
        Try
            _Client.SendWebSocket(SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(_Client.GetActiveClient().WebSocketServiceID, method, value, callback, key, Nothing, _Client.GetWSBase()))
            received.Wait(timeoutMs)
        Finally
            RemoveHandler _Client.JObjectReceived, handler
        End Try
    End Sub

    ''' <summary>One section of the configurator's init answer, as the host reads it from its database.</summary>
    Private Function Loaded(Of T)(section As String) As ObservableCollection(Of T)
        Dim init = New clsInitRequest(_Client, clsCacheBase.WebsocketMessageType.configrequestinitconfigcomp, 1, CancellationToken.None).SendAndWaitForInitRequest()
        Return modWebsocket.DecompressAndDeserialize(Of ObservableCollection(Of T))(CStr(init.AnswerItem(section)))
    End Function

    <Fact>
    Public Sub TemplatesWithUnsetParametersAreStoredAndMacrosBuiltOnThemRun()
        ' paramName01..10 and MacroXAML unset: one template through the import save, one through the single upsert
        Dim imported As New clsMacroVorlage With {.sName = "TplTriple", .MacroText = "'TriggerDK: TplIn" & vbLf & "<<TplOut1>> = <<TplIn>> * 3"}
        Dim upserted As New clsMacroVorlage With {.sName = "TplPlusOne", .MacroText = "'TriggerDK: TplIn" & vbLf & "<<TplOut2>> = <<TplIn>> + 1"}
        Send("save_macrovorlagen", "value", modSerialization.Serialize(New ObservableCollection(Of clsMacroVorlage) From {imported}))
        Send("insertorupdatesinglevalue", "singleupdate", modWebsocket.CompressString(modSerialization.Serialize(New WebsocketDataContainer("macrovorlage", JsonConvert.SerializeObject(upserted)))), 1000)
        For Each template In {imported, upserted}
            Send("schreibemacro", "value", modSerialization.Serialize(New clsMacro With {.sName = "On" & template.sName, .refMacroVorlage = template.sName, .istAktiv = 1}), 1000)
        Next
        Assert.Equal({"TplPlusOne", "TplTriple"}, Loaded(Of clsMacroVorlage)("macrovorlagen").Select(Function(t) t.sName).Order())

        Dim cache = HostService.Services.GetRequiredService(Of clsCache)()
        HostService.Services.GetRequiredService(Of IHostReloadService)().ReloadHost().Wait()
        HostFixture.WaitFor(Function() cache.CachedMacros.Where(Function(m) m.refMacroVorlage IsNot Nothing AndAlso m.refMacroVorlage.StartsWith("Tpl")).Count() = 2, 30000)
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE") ' the cache API reads its time stamps in the host culture
        cache.MacroWert("TplIn", asTemp:=False) = 5
        Dim dk As clsDataKonfig = Nothing
        HostFixture.WaitFor(Function() cache.NewDKCacheDictionary.TryGetValue("TplOut1", dk) AndAlso dk.LastValue = "15", 10000)
        HostFixture.WaitFor(Function() cache.NewDKCacheDictionary.TryGetValue("TplOut2", dk) AndAlso dk.LastValue = "6", 10000)
    End Sub

    <Fact>
    Public Sub NeuralNetIsStoredAndSavedAgainKeepsItsRow()
        Dim net As New clsConfigNeuralNet With {.sname = "NNWs", .bez = "first"} ' not trained yet: no weights
        Send("save_neuralnet", "value", modWebsocket.CompressString(modSerialization.Serialize(New ObservableCollection(Of clsConfigNeuralNet) From {net})))
        Dim stored = Assert.Single(Loaded(Of clsConfigNeuralNet)("neuralnets"))
        Assert.True(stored.ID > 0)

        ' the configurator sends back the nets it loaded, their IDs included
        stored.bez = "second"
        Send("save_neuralnet", "value", modWebsocket.CompressString(modSerialization.Serialize(New ObservableCollection(Of clsConfigNeuralNet) From {stored})))
        Assert.Equal("second", Assert.Single(Loaded(Of clsConfigNeuralNet)("neuralnets")).bez)
    End Sub
End Class
