' Runs a host on its own background thread and reports its lifecycle to listeners. StartHostThread
' can route the startup service's log items into the HostLog event, then starts AppStartUP on a
' thread that carries the host culture. That thread moves the status through Started and Running,
' or on failure hands off to the same stop routine that outside callers use. Every status change
' goes through ChangeHostStatus, the only code that writes the status field, which raises
' StatusChanged with the old and new value. Shutdown unloads modules in two ordered batches, and
' reload commands go to the reload service under the host culture.
Imports GarroDor.Instance
Imports SiMon_Classes
Imports Simon_MobileAppWebsocketVBHandler


''' <summary>
''' Instance of the Host and his modules
''' </summary>
Public Class GarroDorInstance
    Implements GarroDor.Instance.IHostInstance

    Private ReadOnly _Cache As clsCache

    Private ReadOnly _DatabaseSettings As clsIniOutput
    Private ReadOnly _HostStartupSettings As HostStartupSettings
    Private ReadOnly _Webcache As IHostWebsocketCache
    Private ReadOnly _HostModules As IHostModuleFactory
    Private ReadOnly _HostStartupService As IHostStartupService
    Private ReadOnly _HostCultureService As IHostCultureService
    Private ReadOnly _ReloadService As IHostReloadService
    Private ReadOnly _TimeService As IHostTimeService
    Private ReadOnly _WebsocketSender As IHostWebsocketSender

    ''' <summary>
    ''' Starts as Offline until the host thread reports Started; after a stop it stays Shutdown,
    ''' since nothing here sets it back.
    ''' </summary>
    Private _CurrentHostStatus As HostInstanceStatus = HostInstanceStatus.Offline

    ''' <summary>
    ''' Only stores the dependencies; no thread starts and no status event is raised until
    ''' StartHostThread is called.
    ''' </summary>
    Public Sub New(cache As clsCache, databaseSettings As clsIniOutput, hostStartupSettings As HostStartupSettings, webcache As IHostWebsocketCache, hostModules As IHostModuleFactory, hostStartupService As IHostStartupService, hostCultureService As IHostCultureService, reloadService As IHostReloadService, timeService As IHostTimeService, websocketSender As IHostWebsocketSender)
        _Cache = cache
        _DatabaseSettings = databaseSettings
        _HostStartupSettings = hostStartupSettings
        _Webcache = webcache
        _HostModules = hostModules
        _HostStartupService = hostStartupService
        _HostCultureService = hostCultureService
        _ReloadService = reloadService
        _TimeService = timeService
        _WebsocketSender = websocketSender

    End Sub

    ''' <summary>
    ''' Current Status of the Host
    ''' </summary>
    Public ReadOnly Property Status As HostInstanceStatus Implements IHostInstance.Status
        Get
            ' The host thread writes this field through ChangeHostStatus, so the value read here
            ' can change between calls made from another thread.
            Return _CurrentHostStatus
        End Get
    End Property

    Public ReadOnly Property DataCache As clsCacheBase Implements IHostInstance.DataCache
        Get
            Return _Cache
        End Get
    End Property

    Public ReadOnly Property DatabaseSettings As clsIniOutput Implements IHostInstance.DatabaseSettings

        Get
            Return _DatabaseSettings
        End Get

    End Property

    Public ReadOnly Property HostStartupSettings As HostStartupSettings Implements IHostInstance.HostStartupSettings
        Get
            Return _HostStartupSettings
        End Get
    End Property

    Public ReadOnly Property HostWebcache As IHostWebsocketCache Implements IHostInstance.HostWebcache
        Get
            Return _Webcache
        End Get
    End Property

    Public ReadOnly Property HostWebsocketSender As IHostWebsocketSender Implements IHostInstance.HostWebsocketSender
        Get
            Return _WebsocketSender
        End Get
    End Property

    Public ReadOnly Property ServiceWebCache As IModuleWebsocketCache Implements IHostInstance.ServiceWebCache
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property HostToClientRequestManager As IHostToClientRequestManager Implements IHostInstance.HostToClientRequestManager
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    ''' <summary>
    ''' Raised when the Host status changes
    ''' </summary>
    Public Event StatusChanged As EventHandler(Of HostStatusChangedEventArgs) Implements IHostInstance.StatusChanged

    ''' <summary>
    ''' Raised when the Host logs something
    ''' </summary>
    Public Event HostLog As EventHandler(Of HostLoggingItem) Implements IHostInstance.HostLog

    ''' <summary>
    ''' Returns as soon as the thread is started; callers follow startup only through StatusChanged,
    ''' for example Offline to Started, then Started to Running once the startup service returns.
    ''' </summary>
    Sub StartHostThread() Implements IHostInstance.StartHostThread


        ' When the DebugCallVS setting is on, a debugger is launched before anything else, so
        ' startup can be followed from its first step.
        If HostSettings.DebugCallVS Then Debugger.Launch()

        'Subscribe for logging Callbacks
        If HostStartupSettings.EnableLoggingCallbacks Then
            ' The callback is registered before the thread starts, so log items produced during
            ' startup already reach HostLog subscribers; with the setting off, this class never
            ' raises HostLog.
            _HostStartupService.SetLoggingCallback(Sub(logItem As HostLoggingItem) PassHostLogItem(logItem))
        End If

        Dim culture = _HostCultureService.HostCulture

        ' A background thread does not keep the process alive; culture is set on the thread before
        ' Start, so code inside startup formats with the host culture rather than the caller's.
        Dim hostThread As New Threading.Thread(AddressOf AppStartUP)
        hostThread.IsBackground = True
        hostThread.CurrentCulture = culture
        hostThread.CurrentUICulture = culture
        hostThread.Priority = Threading.ThreadPriority.AboveNormal
        hostThread.Start()
    End Sub

    Private Sub AppStartUP()

        Try

            Dim myThread = Threading.Thread.CurrentThread

            Trace.TraceInformation($"Started host-thread with culture: {myThread.CurrentCulture.Name}")

            ' Started is raised before the blocking startup call and Running only after it returns
            ' normally, so listeners can tell a host that is still starting from one that has
            ' finished.
            ChangeHostStatus(HostInstanceStatus.Started)
            _HostStartupService.Start()

            ChangeHostStatus(HostInstanceStatus.Running)
        Catch ex As Exception
            LogErrorForHostStartUp(ex, False)
            ' A startup failure runs the full shutdown on this thread and blocks until it
            ' ends, so listeners see ShuttingDown and then Shutdown, never Running.
            StopHostAndWaitForFinish().Wait()
        End Try


    End Sub

    Private Sub PassHostLogItem(hostLoggingItem As HostLoggingItem)
        RaiseEvent HostLog(Me, hostLoggingItem)
    End Sub

    Private Sub ChangeHostStatus(newStatus As HostInstanceStatus)
        ' The previous value is captured first so the event carries the pair, for example Started
        ' to Running; the field is updated before the event is raised, so handlers that read
        ' Status see the new value.
        Dim oldStatus = _CurrentHostStatus
        _CurrentHostStatus = newStatus
        Dim argsState As New HostStatusChangedEventArgs(oldStatus, newStatus)
        RaiseEvent StatusChanged(Me, argsState)
    End Sub

    ''' <summary>
    ''' Stops triggers and modules in a fixed order and always ends with the status Shutdown.
    ''' </summary>
    Public Async Function StopHostAndWaitForFinish() As Task Implements IHostInstance.StopHostAndWaitForFinish
        ' This is raised before the try block, so ShuttingDown is reported even if the first
        ' shutdown step fails.
        ChangeHostStatus(HostInstanceStatus.ShuttingDown)

        Try

            Dim cache As clsCache = _Cache
            Dim webcache = _Webcache
            Dim thisService As String = $"[{NameOf(StopHostAndWaitForFinish)}]"


            LogInfo($"{thisService} Started, trying to kill myself...", False, False)


            LogInfo($"{thisService} Canceling time triggers", False, False)
            _TimeService.CancelOnStartupTriggers()
            LogInfo($"{thisService} Done canceling time triggers", False, False)

            LogInfo($"{thisService} Waiting for unload of modules", False, False)
            ' Flags are combined with Or into one mask, so a single unload call covers all of
            ' these modules; the second batch below is unloaded only after this one and after the
            ' router client is closed.
            Dim autoModules = SiMonModuleID.CMI_CGI_ReadNew Or
                        SiMonModuleID.CMI_UDP_Read Or
                        SiMonModuleID.CMI_UDP_Write Or
                        SiMonModuleID.Formel Or
                        SiMonModuleID.HostWebsocketConnector Or
                        SiMonModuleID.IO_BACnet Or
                        SiMonModuleID.IO_KNX Or
                        SiMonModuleID.Macros Or
                        SiMonModuleID.Mailing Or
                        SiMonModuleID.RegelnNew Or
                        SiMonModuleID.S7 Or
                        SiMonModuleID.SiMon_UDP Or
                        SiMonModuleID.WetterSammler Or
                        SiMonModuleID.BasicUDP Or
                        SiMonModuleID.SystemUsage



            Await _HostModules.Modules_CallUnLoad(autoModules, Nothing)

            'Nacheinander da das teilweise Abhängigkeiten hat die sonst nicht bearbeitet werden
            Dim routerClient = webcache.GetRouterClient()
            ' The router client may be absent; it is closed by hand only when one exists, and
            ' always before the DBStack, HostWebSocket and RESTApi modules are unloaded.
            If routerClient Is Nothing Then

            Else
                routerClient.ManuallyClose()
            End If
            Dim wsModules = SiMonModuleID.DBStack Or SiMonModuleID.HostWebSocket Or SiMonModuleID.RESTApi
            Await _HostModules.Modules_CallUnLoad(wsModules, Nothing)

            LogInfo($"{thisService} Done waiting for unload of modules", False, False)

        Catch ex As Exception
            LogError(ex, False, False)
        End Try

        ' This runs even when an unload step threw, because the catch above only logs, so
        ' every stop call ends with the status Shutdown.
        ChangeHostStatus(HostInstanceStatus.Shutdown)

    End Function

    ''' <summary>
    ''' A Reload command is awaited, so the returned task finishes only when the reload service has
    ''' finished; any other command value completes without further work.
    ''' </summary>
    Public Async Function SendHostCommand(command As HostCommandType, Optional payload As Object = Nothing) As Task Implements IHostInstance.SendHostCommand

        Await Task.CompletedTask
        Select Case command
            Case HostCommandType.Reload
                Await ReloadHost()
            Case HostCommandType.Close
            Case Else

        End Select
    End Function

    Private Async Function ReloadHost() As Task
        ' The host culture was set only on the host thread, so it is applied to the current thread
        ' here before the reload runs.
        Globalization.CultureInfo.CurrentCulture = _HostCultureService.HostCulture
        Await _ReloadService.ReloadHost()
    End Function
End Class
