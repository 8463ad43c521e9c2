' Finds, creates and runs the host's monitoring modules, each selected by the bits of a flags ID.
' CreateNewModules resolves a module type from the service container for each flag that is set.
' The TryGet methods first drop null entries from the shared cache, then select modules by ID. The
' Load, UnLoad and ReLoad calls take their modules from Modules_TryGetList. They start all
' independent modules together, wait for them, then run the dependent ones one after another.
Imports System.Threading
Imports Microsoft.Extensions.DependencyInjection

Public Class HostModuleFactory
	Implements IHostModuleFactory

	Private ReadOnly _Cache As clsCache

	Public Sub New(cache As clsCache)
		_Cache = cache
	End Sub

	''' <summary>
	''' Checks each known flag in a fixed order, so the returned list follows the order of the calls
	''' below, not the order of the bits in idInput. A combined input such as BasicUDP Or Mailing
	''' yields two modules. Flags that are not set are skipped.
	''' </summary>
	Public Function CreateNewModules(ByVal idInput As SiMonModuleID) As IEnumerable(Of SiMonModuleBase) Implements IHostModuleFactory.CreateNewModules
		Dim ModList As New List(Of SiMonModuleBase) From {}

		GenerateSiMonModule(ModList, idInput, SiMonModuleID.BasicUDP, GetType(BasicUDPModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.Communication, GetType(CommunicationModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.CMI_CGI_ReadNew, GetType(IO_CMI_CGI_ReadModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.CMI_UDP_Read, GetType(IO_CMI_UDP_ReadModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.CMI_UDP_Write, GetType(IO_CMI_UDP_WriteModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.DBCleaner, GetType(DBCleanerModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.DBStack, GetType(DBStackModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.Devcon, GetType(DevconModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.Formel, GetType(FormelModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.HostWebSocket, GetType(WebSocketModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.HostWebsocketConnector, GetType(WebsocketConnectorModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.IO_BACnet, GetType(IO_BACnetModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.IO_Beckhoff, GetType(IO_BeckhoffModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.IO_NModbusConverter, GetType(IO_NModbus_ConverterModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.IO_NModBus_Master, GetType(IO_NModBus_MasterModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.IO_NModbus_Slave, GetType(IO_NModbus_SlaveModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.IO_OPC_Client, GetType(IO_OPC_ClientModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.IO_SNMPManager, GetType(IO_SNMPManagerModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.IO_KNX, GetType(IO_KNXModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.Lastgang, GetType(LastgangModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.Macros, GetType(MacroModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.Mailing, GetType(MailingModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.NeuralNet, GetType(NeuralNetModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.OneSignal, GetType(OneSignalModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.Redundanz, GetType(RedundanzModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.RegelnNew, GetType(RegelModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.RESTApi, GetType(RESTApiModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.S7, GetType(IO_S7Module))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.SiMon_UDP, GetType(SiMonUDPModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.IO_MQTT, GetType(IO_MQTTModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.SolarInfo, GetType(SolarInfoModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.SystemUsage, GetType(SystemUsageModule))
		GenerateSiMonModule(ModList, idInput, SiMonModuleID.WetterSammler, GetType(WetterSammlerModule))

		Return ModList
	End Function

	''' <summary>
	''' Does nothing when the flag is not set in IDInput. Otherwise the resolved instance must pass
	''' both type checks before it is added to coll.
	''' </summary>
	Private Sub GenerateSiMonModule(coll As List(Of SiMonModuleBase), IDInput As SiMonModuleID, idToCheck As SiMonModuleID, ModuleType As Type)
		If Not IDInput.HasFlag(idToCheck) Then Return
		' Only direct subclasses of SiMonModuleBase pass; a type that derives from it through
		' another class throws here.
		If Not ModuleType.BaseType Is GetType(SiMonModuleBase) Then Throw New ArgumentException($"Input is not of Type {NameOf(SiMonModuleBase)}", NameOf(ModuleType))

		' GetRequiredService throws if the type is not registered with the container.
		Dim NewObj = HostService.Services.GetRequiredService(ModuleType)

		Dim NewSiMonObj As SiMonModuleBase = NewObj
		' Guards against a registered type whose ModuleID does not contain the flag it was
		' requested for.
		If Not NewSiMonObj.ModuleID.HasFlag(idToCheck) Then Throw New ArgumentException("There was a missmatch in 'generated Obj ModuleID' and 'provided ModuleID'")

		coll.Add(NewObj)
	End Sub

	''' <summary>
	''' Removes Nothing entries from the shared cache so later lambdas can read x.ModuleID safely.
	''' It only logs when entries were removed, for example Pre-Clean-Count:5 Post-Clean-Count:3.
	''' </summary>
	Public Sub Modules_PrepVars() Implements IHostModuleFactory.Modules_PrepVars
		' Housekeeping: Cleanup NULL entries
		Dim VorModCount As Integer = _Cache.CreatedModules.Count
		' Walks backwards so RemoveAt does not shift entries that have not been checked yet.
		For i As Integer = _Cache.CreatedModules.Count - 1 To 0 Step -1
			If _Cache.CreatedModules(i) Is Nothing Then
				_Cache.CreatedModules.RemoveAt(i)
			End If
		Next
		Dim NachModCount As Integer = _Cache.CreatedModules.Count
		If Not VorModCount = NachModCount Then LogError(New Exception($"ModuleClean Pre-Clean-Count:{VorModCount} Post-Clean-Count:{NachModCount}"), False, False)
	End Sub

	Public Function Modules_TryGetList(ByVal input As SiMonModuleID, Optional createMissingModules As Boolean = True) As IEnumerable(Of SiMonModuleBase) Implements IHostModuleFactory.Modules_TryGetList
		Modules_PrepVars()

		' Lazy query: it matches a module only if every bit of its ModuleID is inside input, and
		' it reads the cache again on each enumeration.
		Dim ModToReturn = _Cache.CreatedModules.Where(Function(x) input.HasFlag(x.ModuleID))

		If createMissingModules Then
			' Clears the bits of modules already cached. For example, input A Or B with A cached
			' leaves restInput = B, so only B is requested.
			Dim restInput As SiMonModuleID = input
			For Each [mod] In ModToReturn
				restInput = restInput And Not [mod].ModuleID
			Next
			' The returned list is discarded. The result below comes from reading the cache again.
			CreateNewModules(restInput)
		End If

		' Callers get a lazy query over the cache, so each enumeration reflects the cache at that
		' moment.
		Return _Cache.CreatedModules.Where(Function(x) input.HasFlag(x.ModuleID))
	End Function

	Public Function Modules_TryGetSingle(ByVal input As SiMonModuleID) As SiMonModuleBase Implements IHostModuleFactory.Modules_TryGetSingle
		' First, packen alle relevanten Module in eine Liste
		Modules_PrepVars()
		' The test is the reverse of Modules_TryGetList: the module's ID must contain every bit of
		' input. The method can still return Nothing if no cached module matches.
		Dim FoundModule = _Cache.CreatedModules.FirstOrDefault(Function(x) x.ModuleID.HasFlag(input))
		If Not FoundModule Is Nothing Then Return FoundModule

		' Second, erstellen etwaige missing Module
		CreateNewModules(input)

		' Finally, packen alle relevanten Module in eine Liste
		Return _Cache.CreatedModules.FirstOrDefault(Function(x) x.ModuleID.HasFlag(input))
	End Function

	''' <summary>
	''' Modules whose ShutDownDependency is neither independent nor dependent are not unloaded by
	''' this call.
	''' </summary>
	Public Async Function Modules_CallUnLoad(ByVal input As SiMonModuleID, Optional ct As CancellationToken = Nothing) As Task Implements IHostModuleFactory.Modules_CallUnLoad
		Dim ModList = Modules_TryGetList(input)
		' Returns at once when nothing matches, so no log entries are written.
		If Not ModList.Any Then Return
		' Die function nutzt Copy Work, da sonst die Order verletzt wird

		Dim IndependentUnload = ModList.Where(Function(x) x.ShutDownDependency = SiMonModuleDependencyMode.independent)
		Dim DependentUnload = ModList.Where(Function(x) x.ShutDownDependency = SiMonModuleDependencyMode.dependent)

		Dim ModTasks As New List(Of Task)
		' The ordering only fixes the start order. These unloads run concurrently once they have
		' started.
		For Each Mod1 In IndependentUnload.OrderBy(Function(x) x.ShutDownOrderNumber)
			Dim Info As String = $"Independent Unload Call for: {Mod1.ModuleID}: OrderNumber:{Mod1.ShutDownOrderNumber}"
			Trace.TraceInformation(Info)
			LogInfo(Info, False, False)
			ModTasks.Add(Mod1.UnloadModuleAsync(ct))
		Next
		' Every independent unload must finish before any dependent one starts. A fault in one of
		' them surfaces here and skips the dependent phase.
		Await Task.WhenAll(ModTasks)

		For Each Mod2 In DependentUnload.OrderBy(Function(x) x.ShutDownOrderNumber)
			Dim Info As String = $"Dependent Unload Call for: {Mod2.ModuleID}: OrderNumber:{Mod2.ShutDownOrderNumber}"
			Trace.TraceInformation(Info)
			LogInfo(Info, False, False)
			' Each dependent unload is awaited before the next one, so ShutDownOrderNumber fixes
			' the real sequence.
			Await Mod2.UnloadModuleAsync(ct)
		Next
	End Function

	''' <summary>
	''' Mirrors Modules_CallUnLoad but uses InitDependency and InitOrderNumber. Modules with any
	''' other InitDependency value are not loaded.
	''' </summary>
	Public Async Function Modules_CallLoad(ByVal input As SiMonModuleID, Optional ct As CancellationToken = Nothing) As Task Implements IHostModuleFactory.Modules_CallLoad
		Dim ModList = Modules_TryGetList(input)
		If Not ModList.Any Then Return
		' Die function nutzt Copy Work, da sonst die Order verletzt wird

		Dim IndependentLoad = ModList.Where(Function(x) x.InitDependency = SiMonModuleDependencyMode.independent)
		Dim DependentLoad = ModList.Where(Function(x) x.InitDependency = SiMonModuleDependencyMode.dependent)

		Dim ModTasks As New List(Of Task)
		For Each Mod1 In IndependentLoad.OrderBy(Function(x) x.InitOrderNumber)
			LogInfo($"Indepedent Load Call for: {Mod1.ModuleID}: OrderNumber:{Mod1.InitOrderNumber}", False, False)
			ModTasks.Add(Mod1.LoadModuleAsync(ct))
		Next
		' Independent loads must all complete before the first dependent load, so dependent
		' modules start after them.
		Await Task.WhenAll(ModTasks)

		For Each Mod2 In DependentLoad.OrderBy(Function(x) x.InitOrderNumber)
			LogInfo($"Dependent Load Call for: {Mod2.ModuleID}: OrderNumber:{Mod2.InitOrderNumber}", False, False)
			Await Mod2.LoadModuleAsync(ct)
		Next
	End Function

	''' <summary>
	''' Completes the full unload before starting the load. Both calls select modules again through
	''' Modules_TryGetList with the same input and token.
	''' </summary>
	Public Async Function Modules_CallReLoad(input As SiMonModuleID, Optional ct As CancellationToken = Nothing) As Task Implements IHostModuleFactory.Modules_CallReLoad
		Await Modules_CallUnLoad(input, ct)
		Await Modules_CallLoad(input, ct)
	End Function
End Class
