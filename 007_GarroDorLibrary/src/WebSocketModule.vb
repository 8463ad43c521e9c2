' Hosts a websocket webserver and, when configured, a websocket client to a router, and wires both
' to the same host actions: reload, forced process termination, export and setting environment
' variables. Loading runs on the thread pool and applies the startup IP and port, then starts the
' webserver, then the router client. Each step catches and logs its own errors, so a failing
' webserver does not stop the router client from starting. Unloading detaches the event handlers
' and closes both connections. The two handler fields are the only state that loading sets and
' unloading clears.
Imports System.Threading
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Classes
Imports SiMon_Logging
Imports System.Net

Imports System.Runtime.CompilerServices
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports WebSockets.Common.WebsocketMessageHandlers
Imports WebSockets.Common
Imports System.Threading.Tasks
Imports SiMon_BACnet.Discovery
Imports WebSockets.Router
Imports WebSockets.Server
Imports System.Text.Encoding


Public Class WebSocketModule
    Inherits SiMonModuleBase

    Private ReadOnly _System As String = "HostWebSocket"
    Private ReadOnly _WebsocketCache As Simon_MobileAppWebsocketVBHandler.HostWebsocketCache
    Private ReadOnly _HostStartupSettings As SiMon_Classes.HostStartupSettings
    Private ReadOnly _WebsocketSender As Simon_MobileAppWebsocketVBHandler.IHostWebsocketSender
    Private ReadOnly _ExportService As IExportService
    Private ReadOnly _HostTimeService As IHostTimeService
    Private ReadOnly _XnSystemLoadingService As IXnSystemLoadingService
    Private ReadOnly _HostModules As IHostModuleFactory
    Private ReadOnly _HostReloadService As IHostReloadService
    ''' <summary>
    ''' Set by the init methods and reset to Nothing on unload; Nothing means that part is not
    ''' running.
    ''' </summary>
    Private _RouterMessageHandler As IRouterMessageHandler
    Private _WebserverMessageHandler As IWebserverMessageHandler
    ''' <summary>
    ''' Empty by default, which does not parse as an address, so the webserver gets no explicit
    ''' address unless ApplyHostSettings supplies one.
    ''' </summary>
    Public Property IP As String = ""
    Public Property Port As Integer = 80

    Public Sub New(dataCache As SiMon_Classes.clsCacheBase,
                   websocketCache As Simon_MobileAppWebsocketVBHandler.HostWebsocketCache,
                   hostStartupSettings As SiMon_Classes.HostStartupSettings,
                   websocketSender As Simon_MobileAppWebsocketVBHandler.IHostWebsocketSender,
                   exportService As IExportService,
                   hostTimeService As IHostTimeService,
                   xnSystemLoadingService As IXnSystemLoadingService,
                   hostModules As IHostModuleFactory,
                   hostReloadService As IHostReloadService)
        MyBase.New(dataCache)

        _WebsocketCache = websocketCache
        _HostStartupSettings = hostStartupSettings
        _WebsocketSender = websocketSender
        _ExportService = exportService
        _HostTimeService = hostTimeService
        _XnSystemLoadingService = xnSystemLoadingService
        _HostModules = hostModules
        _HostReloadService = hostReloadService
    End Sub


    ''' <summary>
    ''' The order matters: ApplyHostSettings must run before InitWebserver because InitWebserver
    ''' reads IP and Port.
    ''' </summary>
    Private Sub CopiedLoad()
        Try
            LogInfoForHostStartUpAndPush($"{SystemName} init")
            ApplyHostSettings()
            InitWebserver()
            InitRouterClient()
            LogInfoForHostStartUpAndPush($"{SystemName} init done")
        Catch ex As Exception
            LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each unload method catches its own exceptions, so a failure closing the webserver still lets
    ''' the router client close.
    ''' </summary>
    Private Sub CopiedUnLoad()
        Try
            unloadServer()
            unloadRouterClient()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    '''<summary>Initializes the client connection to the Router.</summary>
    Public Sub InitRouterClient()
        ' Returns silently, with no log entry, when there is no cache, the router is inactive, or
        ' no target network is set.
        Try

            Dim websocketCache = _WebsocketCache
            If websocketCache Is Nothing Then Exit Sub
            Dim routerInfo = websocketCache.RouterInfo
            If Not routerInfo.RouterIsActive Then Exit Sub
            If String.IsNullOrEmpty(routerInfo.TargetNetwork) Then Exit Sub

            Dim defaultRouter As String = "router.example"
            Dim defaultPort As String = "80"

            ' An empty TargetRouter or Port keeps the built-in default; for example, an empty Port
            ' with TargetRouter "r1" gives IP "r1" and port "80".
            If Not String.IsNullOrEmpty(routerInfo.TargetRouter) Then defaultRouter = routerInfo.TargetRouter
            If Not String.IsNullOrEmpty(routerInfo.Port) Then defaultPort = routerInfo.Port


            'just add/override the default values directly in the router info
            routerInfo.IP = defaultRouter
            ' The resolved values are written back into routerInfo before initInfo is built, so
            ' initInfo and the host network name helper read the final values.
            routerInfo.Port = defaultPort

            'override the channel
            routerInfo.Channel = "router"
            Dim hostNetworkname = HostNetworkNameHelper.GetHostNetworkName(routerInfo, _HostStartupSettings)
            LogInfoForHostStartUpAndPush($"Host name for router is: {hostNetworkname}")

            Dim initInfo = New clsWSInitInfo With {
                    .isHost = True,
                    .isRemoteConnection = True,
                    .networkname = hostNetworkname,
                    .targetChannel = routerInfo.Channel,
                    .targetIP = routerInfo.IP,
                    .targetPort = CInt(routerInfo.Port),
                    .AllowedCrossNetworks = routerInfo.AllowedCrossNetworks,
                    .UseSecureConnection = routerInfo.ConnectionIsSecure
            }

            ' Gives the router connection its own logger, which records only messages at Warning
            ' level and above.
            Dim newLogger = New WebSocketLogger(
                New clsMainLogger(
                    True,
                    True,
                    "GarroDorRouterWebsocket",
                    clsMainLogger.LoggerPlatform.DotNET,
                    True,
                    Nothing,
                    SimonLogLevel.Warning))
            initInfo.logginObj = newLogger

            Dim tmp As IRouterMessageHandler = HostService.InitialiseRouterMessageHandler(initInfo)
            ' Handlers are attached before the field is assigned, so a handler stored in the field
            ' always has its events wired.
            AddMessageHandlerEvents(tmp)
            _RouterMessageHandler = tmp

        Catch ex As Exception
            LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub

    Public Sub InitWebserver()
        Try

            Dim debuggerVersion As Boolean = HostSettings.DebuggerVersion
            Dim debugShowConsole As Boolean = HostSettings.DebugShowConsole
            Dim address As IPAddress = Nothing
            ' When IP does not parse, address stays Nothing and is passed on unchanged; only the
            ' log line mentions IPAddress.Any.
            If Not IPAddress.TryParse(IP, address) Then
                LogInfoForHostStartUpAndPush("Trying to bind webserver to IPAddress.Any")
            End If


            ' here we initialize the instance that takes care of everything that has to do with communicating with the Webservice
            Dim initInfo = New WebserverInitInfo With {
                    .IPAddress = address,
                    .ListenPort = Port,
                    .LogToFile = debuggerVersion,
                    .LogToConsole = debugShowConsole
                }


            Dim tmp As IWebserverMessageHandler = HostService.InitialiseWebserverMessageHandler(initInfo)
            AddMessageHandlerEvents(tmp)
            _WebserverMessageHandler = tmp

            Trace.TraceWarning("Webserver is now running")
        Catch ex As Exception
            LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub

    ''' <summary>Applies host startup settings (IP/Port).</summary>
    Private Sub ApplyHostSettings()
        ' Each value replaces the current one only if it parses; for example, WebPort "8080" sets
        ' Port to 8080, while "abc" or an empty value keeps 80.
        Dim webIp = _HostStartupSettings.WebIP
        Dim webPort = _HostStartupSettings.WebPort

        Dim parsedAddress As IPAddress = Nothing
        If IPAddress.TryParse(webIp, parsedAddress) Then
            Me.IP = webIp
        End If

        Dim value As Integer = 0
        If Integer.TryParse(webPort, value) Then
            Me.Port = value
        End If

    End Sub

    ''' <summary>
    ''' The router client and the webserver both route into these same module methods. This list
    ''' must match RemoveMessageHandlerEvents exactly so that unloading detaches everything that was
    ''' attached.
    ''' </summary>
    Private Sub AddMessageHandlerEvents(messageHandler As IWebsocketEventHandler)

        AddHandler messageHandler.ReloadHostRequested, AddressOf ReloadHostHandler
        AddHandler messageHandler.RestartHostRequested, AddressOf RestartHostHandler
        AddHandler messageHandler.ExportRequested, AddressOf ExportRequestHandler
        AddHandler messageHandler.ExportByNameRequested, AddressOf ExportRequestByNameHandler
        AddHandler messageHandler.SetEnvironmentVariableRequested, AddressOf SetEnvironmentVariableHandler

    End Sub

    Private Sub RemoveMessageHandlerEvents(messageHandler As IWebsocketEventHandler)
        RemoveHandler messageHandler.ReloadHostRequested, AddressOf ReloadHostHandler
        RemoveHandler messageHandler.RestartHostRequested, AddressOf RestartHostHandler
        RemoveHandler messageHandler.ExportRequested, AddressOf ExportRequestHandler
        RemoveHandler messageHandler.ExportByNameRequested, AddressOf ExportRequestByNameHandler
        RemoveHandler messageHandler.SetEnvironmentVariableRequested, AddressOf SetEnvironmentVariableHandler
    End Sub

    Private Sub SetEnvironmentVariableHandler(sender As Object, e As clsEnvironmentVariableArgs)
        ModEnvironment.SetEnvironmentVariable(e.Variable, e.Value)
    End Sub

    ''' <summary>
    ''' The exporter writes the result to answerSocket under the given callback id. Exceptions are
    ''' logged here so they do not propagate into the raising handler.
    ''' </summary>
    Private Sub ExportRequestByNameHandler(dummyExport As String, ByRef answerSocket As SimonWebSocketService, callbackid As String)
        Try
            _ExportService.ExportRequestByName(dummyExport, answerSocket, callbackid)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    Private Sub ExportRequestHandler(dummyExport As clsExport, ByRef answerSocket As SimonWebSocketService, callbackid As String)
        Try
            _ExportService.ExportRequest(dummyExport, answerSocket, callbackid)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub RestartHostHandler(sender As Object, e As EventArgs)
        ' Environment.FailFast ends the process at once, without running Finally blocks or the
        ' unload path.
        Environment.FailFast("I am a forced Fail so i can restart myself")
    End Sub

    Public Sub unloadRouterClient()

        Try
            ' Reading the field into a local, checking it and then clearing it makes a second call
            ' a no-op.
            Dim tmp = _RouterMessageHandler
            If tmp Is Nothing Then Exit Sub
            RemoveMessageHandlerEvents(tmp)
            tmp.CloseRouterClient()
            _RouterMessageHandler = Nothing
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    Public Sub unloadServer()
        Try
            ' Follows the same pattern as unloadRouterClient: detach the events, close, then clear
            ' the field so that repeated calls do nothing.
            Dim tmp = _WebserverMessageHandler
            If tmp Is Nothing Then Exit Sub
            RemoveMessageHandlerEvents(tmp)
            tmp.CloseWebServer()
            _WebserverMessageHandler = Nothing

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Delegates to the sender; failures are logged rather than thrown to the caller.
    ''' </summary>
    Public Sub PushSingleDKToClients(input As clsDataKonfig)
        Try
            _WebsocketSender.PushSingleDKToClients(input)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Overrides Async Function LoadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        ' Runs the synchronous load on the thread pool. Because CopiedLoad swallows every
        ' exception, this always reports success, even if an init step failed.
        Await Task.Run(AddressOf Me.CopiedLoad)
        Return SiMonModuleResult.success
    End Function

    Public Overrides Async Function UnloadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        ' Always reports success, since CopiedUnLoad catches every exception.
        Await Task.Run(AddressOf Me.CopiedUnLoad)
        Return SiMonModuleResult.success
    End Function

    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.HostWebSocket
    Public Overrides Property InitOrderNumber As Long = 24
    Public Overrides Property SystemName As String = "[HostWebSocket]"
    Public RedundanzUnloadAllModules As Boolean = True

    ''' <summary>
    ''' Delegates to the sender like PushSingleDKToClients; errors are logged, not rethrown.
    ''' </summary>
    Public Sub PushAllDKToClients()
        Try
            _WebsocketSender.PushAllDKToClients()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub LogInfo(info As String)
        LogInfoAndPush(info, False)
    End Sub
    Private Sub LogError(ex As Exception)
        LogErrorAndPush(ex, False)
    End Sub

    ''' <summary>
    ''' Declared Async Sub because it is an event handler. The raiser cannot await it, so exceptions
    ''' from ReloadHost must be caught here or they would go unobserved.
    ''' </summary>
    Private Async Sub ReloadHostHandler(sender As Object, e As EventArgs)
        Try
            Await _HostReloadService.ReloadHost()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

End Class
