' Runs the host start-up in a fixed order: it sets up logging, logs version, network and ini
' details, connects the database, loads the system configuration, then loads the caches and
' modules, ensures an administrator user, stores the collected start-up log and starts the time
' triggers. The database step is the only one that can stop Start early with False. Depending on
' whether redundancy IPs are configured, either the full module set or only the
' database-maintenance and redundancy modules are loaded. Shared caches and settings are injected
' through the constructor and mutated by several steps, so later steps depend on what earlier ones
' wrote.
Imports System.Text
Imports FirebirdSql.Data.FirebirdClient
Imports SiMon_Classes
Imports SIMON
Imports SiMon_Compilation
Imports GarroDor.Instance
Imports SiMon_Logging

''' <summary>
'''   The <see cref="HostStartupService"/> class servers the purpose of doing all the start up code required to get the
'''   host service running. This includes
'''   * initializing core features like logging
'''   * creating the data structures used while running
'''   * IO-connection code
'''   * executing Macros/Formulas/Regellogiken/...
''' </summary>
Public Class HostStartupService
    Implements IHostStartupService

    Private ReadOnly _Cache As clsCache
    Private ReadOnly _Webcache As Simon_MobileAppWebsocketVBHandler.IHostWebsocketCache
    Private ReadOnly _DbCache As SIMON.IDBCache

    Private ReadOnly _HostStartUpSettings As HostStartupSettings
    Private ReadOnly _IniSettings As clsIniOutput

    Private ReadOnly _HostTimeService As IHostTimeService
    Private ReadOnly _XnSystemloadingService As IXnSystemLoadingService
    Private ReadOnly _AdminUserService As IAdministratorUserService
    Private ReadOnly _HostModules As IHostModuleFactory
    Private ReadOnly _DbGenerationService As SIMON.IDBGenerationService
    Private ReadOnly _CodeCompiler As SiMon_Compilation.ICodeCompiler
    Private ReadOnly _WebsocketSender As Simon_MobileAppWebsocketVBHandler.IHostWebsocketSender
    Private ReadOnly _DkWritePipelineFactory As SIMON.IDKWritePipelineFactory

    ''' <summary>
    ''' Starts as a no-op so that a caller which never sets a callback is still safe; it is only
    ''' handed to the log wrappers when EnableLoggingCallbacks is true.
    ''' </summary>
    Private _LoggingCallback As Action(Of HostLoggingItem) = Sub(message)
                                                                  ' do nothing by default
                                                              End Sub

    Public Sub New(
                   cache As clsCache,
                   hostStartUpSettings As HostStartupSettings,
                   initSettings As clsIniOutput,
                   webcache As Simon_MobileAppWebsocketVBHandler.IHostWebsocketCache,
                   dbCache As SIMON.IDBCache,
                   hostTimeService As IHostTimeService,
                   xnSystemLoadingService As IXnSystemLoadingService,
                   adminUserService As IAdministratorUserService,
                   hostModules As IHostModuleFactory,
                   dbGenerationService As SIMON.IDBGenerationService,
                   codeCompiler As SiMon_Compilation.ICodeCompiler,
                   websocketSender As Simon_MobileAppWebsocketVBHandler.IHostWebsocketSender,
                   dkWritePipelineFactory As SIMON.IDKWritePipelineFactory
               )
        _Cache = cache
        _Webcache = webcache
        _DbCache = dbCache

        _HostStartUpSettings = hostStartUpSettings
        _IniSettings = initSettings

        _HostTimeService = hostTimeService
        _XnSystemloadingService = xnSystemLoadingService
        _AdminUserService = adminUserService
        _HostModules = hostModules
        _DbGenerationService = dbGenerationService
        _CodeCompiler = codeCompiler
        _WebsocketSender = websocketSender
        _DkWritePipelineFactory = dkWritePipelineFactory
    End Sub

    ''' <summary>
    ''' Looks the module up by ID on each access; the redundancy path checks this kind of lookup for
    ''' Nothing before using the result.
    ''' </summary>
    Public ReadOnly Property HostWebSocketModule As WebSocketModule
        Get
            Return _HostModules.Modules_TryGetSingle(SiMonModuleID.HostWebSocket)
        End Get
    End Property

    Public ReadOnly Property RedundancyModule As RedundanzModule
        Get
            Return _HostModules.Modules_TryGetSingle(SiMonModuleID.Redundanz)
        End Get
    End Property

    ''' <summary>
    ''' Must be called before Start, because InitialiseLogger passes the callback stored at that
    ''' moment to the log wrappers; a later replacement is not seen by them.
    ''' </summary>
    Public Sub SetLoggingCallback(callback As Action(Of HostLoggingItem)) Implements IHostStartupService.SetLoggingCallback
        _LoggingCallback = callback
    End Sub

    ''' <summary>initialises the host</summary>
    ''' <returns>true if initialisation was successful, otherwise false</returns>
    Public Function Start() As Boolean Implements IHostStartupService.Start
        ' Logging comes first so every later step, including a failing database check, can write
        ' start-up log entries.
        InitialiseLogger()

        LogStartupInformation()
        LogNetworkInformation()
        LogIniFileInformation()

        Dim dbInitialised = InitialiseDatabase()

        ' Without a database nothing else is initialised; the caller gets False and no modules or
        ' triggers are started.
        If Not dbInitialised Then
            Return False
        End If

        ' Runs only after InitialiseDatabase has set cache.xNetDB and confirmed its connection.
        ReadIniDataFromDatabase()
        InitialiseCacheAndModules()
        CreateSystemAdministratorUser()
        WriteStartUpInformation()
        StartTriggers()

        Return True
    End Function

    Private Sub InitialiseLogger()
        ' Console output is enabled only when the SHOWCONSOLE bit is set; file logging is enabled
        ' when any file-related flag is set.
        Dim globalDebugMode = HostSettings.GlobalDebugMode

        Dim showConsole = HostSettings.AreFlagsSet(globalDebugMode, DebugModule.SHOWCONSOLE)
        Dim logToFile = HostSettings.IsAnyFileFlagSet(globalDebugMode)
        Dim loggingDir = _IniSettings.GLOBAL.LoggingDirectory

        ' A blank logging directory keeps the logger's existing default location.
        If Not String.IsNullOrWhiteSpace(loggingDir) Then
            clsMainLogger.DefaultLoggingLocation = loggingDir
        End If

        ' initialise Logger at Host Level
        modLogWrapperHost.init(showConsole, logToFile)
        modLogWrapperHost.InitWebsocketSender(_WebsocketSender)

        ' The host wrapper's Push and CanPush are shared with the class, DB and compile wrappers
        ' below, so their messages go through the host logger.
        Dim pushFunc As Action(Of String) = AddressOf modLogWrapperHost.Push
        Dim canPushFunc As Func(Of Boolean) = AddressOf modLogWrapperHost.CanPush

        ' initialise Logger for custom modules
        modLogWrapperHost.InitStartUpLogging()
        modLogWrapperDB.InitStartUpLogging()

        modLogWrapperClasses.InitialiseLogger(pushFunc, canPushFunc, True, True)
        modLogWrapperDB.InitialiseLogger(pushFunc, canPushFunc, True, True)
        modLogWrapperCompileDLL.InitialiseLogger(pushFunc, canPushFunc, True, True)

        If _HostStartUpSettings.EnableLoggingCallbacks Then
            modLogWrapperHost.InitInfoLoggingCallback(_LoggingCallback)
            modLogWrapperDB.InitInfoLoggingCallback(_LoggingCallback)
            modLogWrapperClasses.InitInfoLoggingCallback(_LoggingCallback)
            modLogWrapperCompileDLL.InitInfoLoggingCallback(_LoggingCallback)
        End If

    End Sub

    Private Sub LogStartupInformation()
        modLogWrapperHost.LogInfoForHostStartUp($"[Startup] SiMon Host Version {HostSettings.GlobalVersionNumber}", False)
        modLogWrapperHost.LogInfoForHostStartUp($"[Startup] Debugmode: {HostSettings.GlobalDebugMode}", False)

        If HostSettings.DisableHistory Then
            modLogWrapperHost.LogInfoForHostStartUp("[Startup] forced to use no history", False)
        End If

        If HostSettings.SearchLocalIni Then
            modLogWrapperHost.LogInfoForHostStartUp("[Startup] forced to use local ini", False)
        End If

        If HostSettings.SilentMode Then
            modLogWrapperHost.LogInfoForHostStartUp("[Startup] forced to be silent", False)
        End If
    End Sub

    Private Sub LogNetworkInformation()
        ' Failures while resolving the DNS name or local addresses are logged and pushed but do
        ' not stop the start-up.
        Try
            Dim dnsName = Net.Dns.GetHostName()
            modLogWrapperHost.LogInfoForHostStartUp($"[Startup] DNS Name: {dnsName}", False)

            Dim bindingIPs = _HostStartUpSettings.BindingIPs

            If Not String.IsNullOrWhiteSpace(bindingIPs) Then
                modLogWrapperHost.LogInfoForHostStartUp("[Startup] BindIP parameter is set, taking following IP(s): ", False)
            Else
                modLogWrapperHost.LogInfoForHostStartUp("[Startup] Found following IPs: ", False)
            End If

            ' The address list depends on the binding IPs, which is why the heading above says
            ' whether the set parameter or discovered addresses are listed.
            For Each ip In GetLocalIPv4Addresses(bindingIPs)
                modLogWrapperHost.LogInfoForHostStartUp("[Startup] FoundIP: " & ip.ToString, False)
            Next

        Catch ex As Exception
            modLogWrapperHost.LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub

    Private Sub LogIniFileInformation()
        Dim initOptions = _IniSettings

        ' A missing or invalid ini object only produces a log line here; the database step later
        ' decides whether start-up can continue.
        If initOptions Is Nothing OrElse Not initOptions.IsValidInit(Nothing) Then
            modLogWrapperHost.LogInfoForHostStartUp("[Startup] no or invalid ini file!", False)
            Exit Sub
        End If

        Dim origin = initOptions.OriginType
        Dim originFilePath = initOptions.OriginFilePath

        Dim originText As String

        ' Known origins get readable text; any other value is logged with its raw value so it
        ' still shows up.
        Select Case origin
            Case DbSettingOrigin.Memory
                originText = "memory"
            Case DbSettingOrigin.File
                originText = $"file: '{originFilePath}'"
            Case Else
                originText = $"unknown ({origin})"
        End Select

        Dim dbSubText = "not set"

        If Not String.IsNullOrWhiteSpace(initOptions.GLOBAL.DBSubType) Then
            dbSubText = initOptions.GLOBAL.DBSubType
        End If

        modLogWrapperHost.LogInfoForHostStartUp("[Startup] ini startup evaluated to:", False)
        modLogWrapperHost.LogInfoForHostStartUp($"[Startup] ini origin: {originText}", False)
        modLogWrapperHost.LogInfoForHostStartUp($"[Startup] db type: {initOptions.GLOBAL.DBType}", False)
        modLogWrapperHost.LogInfoForHostStartUp($"[Startup] db sub type: {dbSubText}", False)
    End Sub

    ''' <summary>Checking DB type and try to connect </summary>
    ''' <returns>returns true if everything went as expected, otherwise false if errors occured</returns>
    Private Function InitialiseDatabase() As Boolean
        Dim cache = _Cache
        Dim webCache = _Webcache
        Dim dbCache = _DbCache

        Dim noHistory = _HostStartUpSettings.NoHistory
        Dim initOptions = _IniSettings

        modLogWrapperHost.LogInfoForHostStartUp("[Startup] initialising database", False)
        ' The database object is created from the ini options; Nothing means the configured type
        ' could not be used.
        cache.xNetDB = _DbGenerationService.GetDB(initOptions, True)

        If cache.xNetDB Is Nothing Then
            modLogWrapperHost.LogInfoForHostStartUp("[Startup] No valid database type", False)
            modLogWrapperHost.LogEventLog("No valid database type")

            Return False
        End If

        If Not cache.xNetDB.ConnectionTestSuccessful Then
            modLogWrapperHost.LogInfoForHostStartUp("[Startup] Connection to Database was not Successful. Shutting Down SiMon-Host", False)
            modLogWrapperHost.LogEventLog("Connection to Database was not Successful. Shutting Down SiMon-Host")

            Return False
        End If

        ' One timestamp is shared by the database and the web cache so both report the same start
        ' time.
        Dim startupTime = DateTime.Now

        cache.xNetDB.StartUpTime = startupTime
        webCache.StartUpTime = startupTime
        modLogWrapperHost.LogInfoForHostStartUp($"[Startup] settings db startup time to: {startupTime}", False)

        ' The no-history setting is copied into both the database object and the DB cache.
        cache.xNetDB.NoHistory = noHistory
        dbCache.NoHistory = noHistory

        ' The encryption helper is only created if none exists yet, so one set up beforehand is
        ' kept.
        If dbCache.xNetAES Is Nothing Then
            dbCache.xNetAES = New CryptWithSalt(dbCache.AES_Pass, dbCache.AES_Salt)
        End If

        modLogWrapperHost.LogInfoForHostStartUp("[Startup] initialising database done", False)
        Return True
    End Function

    Private Sub ReadIniDataFromDatabase()
        modLogWrapperHost.LogInfoForHostStartUp("[Startup] read system configuration", False)
        _XnSystemloadingService.LoadDataAndSetCacheProperties()
        modLogWrapperHost.LogInfoForHostStartUp("[Startup] read system configuration done", False)

        Dim webCache = _Webcache
        ' The instance name is logged after the configuration load, since it is read from the web
        ' cache at that point.
        modLogWrapperHost.LogInfoForHostStartUp($"[Startup] I am {webCache.InstanceName}", False)
    End Sub

    Private Sub InitialiseCacheAndModules()
        Dim cache = _Cache
        Dim webCache = _Webcache

        ' Non-blank redundancy IPs select the reduced redundancy start-up; blank or whitespace
        ' selects regular operation.
        Dim redundancyIsSet = Not String.IsNullOrWhiteSpace(webCache.RedundancyInfo.IPs)

        If redundancyIsSet Then
            InitialiseHostForRedundancy()        ' hier nur Redundanzmodul laden
        Else
            InitialiseHostForRegularOperation()
        End If

        ' Runs after either branch, so HostSettings receives the cache in whatever state the
        ' chosen branch left it.
        HostSettings.SetCacheProperties(cache)
    End Sub

    Private Sub InitialiseHostForRegularOperation()
        Dim cache = _Cache
        Dim webCache = _Webcache
        Dim initOptions = _IniSettings

        ' The data-configuration write pipelines and the web cache are built from the freshly
        ' loaded cache, so this load must come first.
        cache.LoadCache(initOptions)
        LoadDatakonfigPipelines()

        webCache.LoadAfterCacheReload(cache)

        ' Compiler flags are generated before the modules are loaded.
        GenerateSiMonCompilerFlags()

        ' Module IDs are bit flags combined with Or into one value that selects every module to
        ' load in regular operation.
        Dim modulesToStart =
                SiMonModuleID.Communication Or
                SiMonModuleID.CMI_CGI_ReadNew Or
                SiMonModuleID.CMI_UDP_Read Or
                SiMonModuleID.CMI_UDP_Write Or
                SiMonModuleID.DBCleaner Or
                SiMonModuleID.DBStack Or
                SiMonModuleID.Devcon Or
                SiMonModuleID.Formel Or
                SiMonModuleID.HostWebSocket Or
                SiMonModuleID.HostWebsocketConnector Or
                SiMonModuleID.IO_BACnet Or
                SiMonModuleID.IO_Beckhoff Or
                SiMonModuleID.IO_NModBus_Master Or
                SiMonModuleID.IO_NModbus_Slave Or
                SiMonModuleID.IO_NModbusConverter Or
                SiMonModuleID.IO_OPC_Client Or
                SiMonModuleID.IO_SNMPManager Or
                SiMonModuleID.IO_KNX Or
                SiMonModuleID.Lastgang Or
                SiMonModuleID.Macros Or
                SiMonModuleID.Mailing Or
                SiMonModuleID.NeuralNet Or
                SiMonModuleID.RegelnNew Or
                SiMonModuleID.RESTApi Or
                SiMonModuleID.S7 Or
                SiMonModuleID.SiMon_UDP Or
                SiMonModuleID.IO_MQTT Or
                SiMonModuleID.SolarInfo Or
                SiMonModuleID.WetterSammler Or
                SiMonModuleID.BasicUDP Or
                SiMonModuleID.SystemUsage Or
                SiMonModuleID.OneSignal

        ' Wait blocks until every selected module has finished loading, so the admin user and
        ' triggers are only set up afterwards.
        _HostModules.Modules_CallLoad(modulesToStart, Nothing).Wait()
    End Sub

    Private Sub InitialiseHostForRedundancy()
        Dim cache = _Cache
        Dim webCache = _Webcache
        Dim initOptions = _IniSettings

        Dim redundancyInfo = webCache.RedundancyInfo.IPs

        ' Repeats the caller's check so the method does nothing when it is called without
        ' redundancy IPs.
        If String.IsNullOrWhiteSpace(redundancyInfo) Then
            Exit Sub
        End If

        Dim currentRedundancyModule = RedundancyModule

        ' Without a redundancy module this branch returns before loading the cache or any module.
        If currentRedundancyModule Is Nothing Then
            Exit Sub
        End If

        ' The redundancy mode is switched on before the cache and the modules are loaded.
        currentRedundancyModule.RedundanzModeRunning = True

        cache.LoadCache(initOptions)
        LoadDatakonfigPipelines()

        webCache.LoadAfterCacheReload(cache)

        ' initialise hostWebsocket module for redundancy
        HostWebSocketModule.InitWebserver()

        ' In redundancy mode only these three modules load, besides the web server started just
        ' above.
        Dim modulesToStart =
                SiMonModuleID.DBCleaner Or
                SiMonModuleID.DBStack Or
                SiMonModuleID.Redundanz
        _HostModules.Modules_CallLoad(modulesToStart, Nothing).Wait()

    End Sub

    Private Sub LoadDatakonfigPipelines()
        Dim dictionary = _Cache.NewDKCacheDictionary

        ' Write actions are generated for the data-configuration dictionary of the cache that was
        ' just loaded.
        _DkWritePipelineFactory.GenerateWriteActions(dictionary)
    End Sub

    ''' <summary>generating SiMonCompilerFlags for compiling into DLLs</summary>
    Private Sub GenerateSiMonCompilerFlags()
        Try
            Dim cache = _Cache

            modLogWrapperHost.LogInfoForHostStartUp("[Startup] generate compiler-flags", False)

            ' The list is created if missing and cleared, so repeated generation replaces the
            ' flags instead of appending to old ones.
            If IsNothing(cache.SiMonCompilerFlags) Then
                cache.SiMonCompilerFlags = New List(Of String)
            End If

            cache.SiMonCompilerFlags.Clear()

            Dim hostAssembly = System.Reflection.Assembly.GetEntryAssembly
            ' The compiler fills the cache's list in place, based on the entry assembly and the
            ' debugger version.
            _CodeCompiler.GetGarroDorCompilerFlags(hostAssembly, HostSettings.DebuggerVersion, cache.SiMonCompilerFlags)

            ' The flags are stored as one pipe-joined text, so a list of "A" and "B" becomes
            ' "A|B".
            cache.xNetDKCompilerFlags.lastvaluetext(True, 1) =
                    String.Join("|", cache.SiMonCompilerFlags)
            modLogWrapperHost.LogInfoForHostStartUp("[Startup] generate compiler-flags done", False)
        Catch ex As Exception
            ' Errors are logged without being rethrown, so start-up goes on without compiler
            ' flags.
            modLogWrapperHost.LogErrorForHostStartUp(ex, False)
        End Try

    End Sub

    Private Sub CreateSystemAdministratorUser()
        modLogWrapperHost.LogInfoForHostStartUp("[Startup] creating admin user", False)
        ' The default admin username and password checks below are read after this evaluation
        ' runs.
        EvaluateEnvironmentVariables()

        If DefaultAdminUsernameIsSet Then
            modLogWrapperHost.LogInfoForHostStartUp("[Startup] [WARNING] Default admin username is set", False)
        End If

        If DefaultAdminPasswordIsSet Then
            modLogWrapperHost.LogInfoForHostStartUp("[Startup] [WARNING] Default admin password is set", False)
        End If

        ' The administrator user is ensured whether or not the default warnings were logged.
        _AdminUserService.AssureSystemAdministratorUser()
        modLogWrapperHost.LogInfoForHostStartUp("[Startup] creating admin user done", False)
    End Sub

    Private Sub WriteStartUpInformation()
        Try
            ' code to write all collected logs for startup into database

            Dim cache = _Cache
            modLogWrapperHost.LogInfoForHostStartUp("[Startup] StartupThread Complete", False)
            modLogWrapperHost.LogInfoForHostStartUp("[Startup] BaseStartupRoutine done", False)

            ' aggregate all logs
            Dim logs As New List(Of clsHostLogMessage)
            ' Host and database start-up logs are merged into one list before being sorted.
            Dim logsHostStartup = modLogWrapperHost.GetStartupLogs()
            logs.AddRange(logsHostStartup)

            Dim logsDBStartup = modLogWrapperDB.GetStartupLogs()
            logs.AddRange(logsDBStartup)

            ' order logs by timestamp
            Dim todayLogs = logs.OrderBy(Function(x) x.Timestamp)

            ' iterate logs and append to stringbuilder
            Dim sbSingleDBText As New StringBuilder
            For Each logItem In todayLogs

                ' A non-blank prefix is written before the message with one space, so prefix "P"
                ' and message "m" give the line "P m"; blank prefixes are left out.
                If String.IsNullOrWhiteSpace(logItem.Prefix) = Not True Then
                    sbSingleDBText.Append(logItem.Prefix).Append(" "c)
                End If

                sbSingleDBText.AppendLine(logItem.Message)
            Next

            Dim xNetStartUpLog = cache.xNetStartUpLog

            ' If no start-up log data configuration exists in the cache, the text is built but
            ' never written.
            If xNetStartUpLog Is Nothing Then
                Exit Sub
            End If

            ' write aggregated logs to DB
            cache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(xNetStartUpLog, 4, DateTime.Now, 0, 0, 0.0, sbSingleDBText.ToString, False, False, Nothing, DateTime.MinValue)


        Catch ex2 As Exception
            ' nothing to do
        End Try
    End Sub

    Private Sub StartTriggers()
        ' On-start-up triggers run first, then the time data configuration is registered before
        ' the time-based triggers are started.
        _HostTimeService.StartOnStartupTriggers()
        _HostTimeService.RegisterTimeDK(_Cache.xNetDKDateTime)
        _HostTimeService.StartTimeBasedTriggers()
    End Sub

End Class
