' Collects the host's service registrations into one dependency-injection container and turns them
' into a service provider. A caller constructs it with startup and database settings, then calls
' Initialise to register everything, Build to create the provider, and LateInitialisation to
' attach the module factory and websocket cache to the cache singleton. ApplyStartupSettings
' writes the startup mismatch flag into the database settings object, and AddCacheItems then
' registers that same object as a singleton, so later consumers see the adjusted flag. Every
' database handler interface is served through one shared factory that asks the generation service
' for a database object.
Imports Microsoft.Extensions.DependencyInjection
Imports SIMON
Imports GarroDor.DB
Imports GarroDor.Instance
Imports SiMon_Classes


Public Class Bootstrapper
    Private ReadOnly _StartupSettings As HostStartupSettings
    Private ReadOnly _InitInfo As clsIniOutput

    ''' <summary>
    ''' Created with the bootstrapper and filled by Initialise. A provider that has already been
    ''' built does not see registrations added afterwards; it only picks them up when Build is
    ''' called with rebuild set to True.
    ''' </summary>
    Private ReadOnly _ServiceCollection As IServiceCollection = New ServiceCollection()

    ''' <summary>
    ''' Set only by Build. LateInitialisation reads it so that it does nothing until a provider
    ''' exists.
    ''' </summary>
    Private _HasBeenBuild As Boolean
    Private _ServiceProvider As IServiceProvider

    ''' <summary>
    ''' databaseSettings is later changed by ApplyStartupSettings and registered as a singleton
    ''' instance. Both objects are therefore shared with everything that resolves them from the
    ''' container.
    ''' </summary>
    Public Sub New(ByVal startupSettings As HostStartupSettings, ByVal databaseSettings As clsIniOutput)
        _StartupSettings = startupSettings
        _InitInfo = databaseSettings
    End Sub

    ''' <summary>
    ''' The order matters here. Settings are applied first so that the database settings already
    ''' carry the mismatch flag when AddCacheItems registers them. Calling Initialise a second time
    ''' adds every registration again. The container then returns the last registration of a type
    ''' when a single service is resolved.
    ''' </summary>
    Public Sub Initialise()
        ApplyStartupSettings()
        AddCacheItems()
        AddHostModules()
        AddDBHandler()
        AddWebsocketServices()
        AddMiscellaneousServices()
    End Sub

    ''' <summary>
    ''' Without rebuild, the provider from the previous build is returned. With rebuild = True, a
    ''' new provider is built from the same collection and replaces the stored one. That provider
    ''' has its own set of singletons. For example, Build() twice gives the same provider, while
    ''' Build(True) gives a new one with a fresh clsCache.
    ''' </summary>
    Public Function Build(Optional ByVal rebuild As Boolean = False) As IServiceProvider
        If _HasBeenBuild AndAlso _ServiceProvider IsNot Nothing AndAlso rebuild = False Then
            Return _ServiceProvider
        End If

        _ServiceProvider = _ServiceCollection.BuildServiceProvider()
        ' The flag records whether a provider is now stored. Callers such as LateInitialisation
        ' rely on it.
        _HasBeenBuild = _ServiceProvider IsNot Nothing
        Return _ServiceProvider
    End Function

    ''' <summary>
    ''' Must run after Build; before that it returns without doing anything. It works on the
    ''' provider from the most recent Build. After Build(True), it must run again so that the new
    ''' provider's cache is wired.
    ''' </summary>
    Public Sub LateInitialisation()
        If _HasBeenBuild = False Then
            Return
        End If


        ' Resolving these singletons creates them if nothing has requested them yet.
        ' GetRequiredService throws if a service is not registered.
        Dim Cache As clsCache = _ServiceProvider.GetRequiredService(Of clsCache)
        Dim modulefactory As IHostModuleFactory = _ServiceProvider.GetRequiredService(Of IHostModuleFactory)
        Dim WebsocketCache As Simon_MobileAppWebsocketVBHandler.IHostWebsocketCache = _ServiceProvider.GetRequiredService(Of Simon_MobileAppWebsocketVBHandler.IHostWebsocketCache)


        If Cache Is Nothing = True Then
            Return
        End If

        If modulefactory Is Nothing = True Then
            Return
        End If

        ' clsCacheBase forwards to this same clsCache instance, so consumers that resolve either
        ' type see the module factory and websocket cache set here.
        Cache.DefaultModuleFactory = modulefactory
        Cache.WebsocketCache = WebsocketCache
    End Sub


    ''' <summary>
    ''' Copies IgnoreDBMismatch from the startup settings into the database settings object. A trace
    ''' message is written only when the resulting flag is True.
    ''' </summary>
    Private Sub ApplyStartupSettings()
        Dim Settings As HostStartupSettings = _StartupSettings
        Dim DBSettings As clsIniOutput = _InitInfo

        DBSettings.IgnoreVersionMismatch = Settings.IgnoreDBMismatch

        If _InitInfo.IgnoreVersionMismatch = True Then
            Trace.TraceInformation("DB will now ignore version mismatch")
        End If
    End Sub

    Private Sub AddCacheItems()
        ' Registers the existing objects rather than types. The provider hands out these exact
        ' instances and does not dispose them itself.
        _ServiceCollection.AddSingleton(_InitInfo)
        _ServiceCollection.AddSingleton(_StartupSettings)

        _ServiceCollection.AddSingleton(Of clsCache)()
        ' clsCacheBase is forwarded to the clsCache registration so that both types resolve to one
        ' object. A direct type mapping would instead create a second, separate cache.
        _ServiceCollection.AddSingleton(Of clsCacheBase)(Function(serviceProvider) serviceProvider.GetRequiredService(Of clsCache))

        _ServiceCollection.AddSingleton(Of Simon_MobileAppWebsocketVBHandler.HostWebsocketCache)()
        ' The same forwarding pattern applies here, so the interface and the concrete websocket
        ' cache share one instance.
        _ServiceCollection.AddSingleton(Of Simon_MobileAppWebsocketVBHandler.IHostWebsocketCache)(Function(serviceProvider) serviceProvider.GetRequiredService(Of Simon_MobileAppWebsocketVBHandler.HostWebsocketCache))

        ' One DBCache and one DBStackCache exist per provider. Each is created on first
        ' resolution.
        _ServiceCollection.AddSingleton(Of IDBCache, DBCache)()
        _ServiceCollection.AddSingleton(Of IDBStackCache, DBStackCache)()
    End Sub

    Private Sub AddMiscellaneousServices()
        ' An open generic registration: SimpleLazy(Of T) can be resolved for any T, and a new
        ' wrapper is created on each resolution.
        _ServiceCollection.AddTransient(GetType(SiMon_Common.DependencyInjection.SimpleLazy(Of )))
        ' Transient, so every resolve creates a new GarroDorInstance.
        _ServiceCollection.AddTransient(Of GarroDorInstance)

        ' These singletons are created when first resolved, not when Build runs, and each provider
        ' keeps one instance of each.
        _ServiceCollection.AddSingleton(Of IHostCultureService, HostCultureService)()
        _ServiceCollection.AddSingleton(Of IAdministratorUserService, AdministratorUserService)()
        _ServiceCollection.AddSingleton(Of SiMon_Common.Interfaces.IDataKonfigNameService, SiMon_Common.Services.DataKonfigNameService)()
        _ServiceCollection.AddSingleton(Of IHostTimeService, HostTimeService)()
        _ServiceCollection.AddSingleton(Of IHostStartupService, HostStartupService)()
        _ServiceCollection.AddSingleton(Of IHostModuleFactory, HostModuleFactory)()
        _ServiceCollection.AddSingleton(Of IExportService, ExportService)()
        _ServiceCollection.AddSingleton(Of IDBSettingsService, DBSettingsFileService)()
        _ServiceCollection.AddSingleton(Of IHostReloadService, HostReloadService)()
        _ServiceCollection.AddSingleton(Of IXnSystemLoadingService, XnSystemLoadingService)()
        _ServiceCollection.AddSingleton(Of SiMon_Compilation.ICodeCompiler, SiMon_Compilation.VBCodeCompilerFacade)()

    End Sub

    Private Sub AddWebsocketServices()
        ' The web server builder, sender and authorization are shared singletons. The three
        ' message handlers below are transient, so each resolution gets a new handler.
        _ServiceCollection.AddSingleton(Of IWebserverBuilder, WebserverBuilder)()
        _ServiceCollection.AddSingleton(Of Simon_MobileAppWebsocketVBHandler.IHostWebsocketSender, HostWebsocketSender)()
        _ServiceCollection.AddSingleton(Of IUserAuthorization, UserAuthorization)()

        _ServiceCollection.AddTransient(Of IPunchThroughMessageHandler, PunchThroughMessageHandler)()
        _ServiceCollection.AddTransient(Of IRouterMessageHandler, RouterMessageHandler)()
        _ServiceCollection.AddTransient(Of IWebserverMessageHandler, WebserverMessageHandler)()
    End Sub

    Private Sub AddHostModules()
        ' Each type in HostModules.HostModuleCollection is registered under itself as transient.
        ' Resolving it by that concrete type therefore gives a fresh instance each time. An empty
        ' collection adds nothing.
        For Each modulType In HostModules.HostModuleCollection
            _ServiceCollection.AddTransient(modulType)
        Next
    End Sub

    Private Sub AddDBHandler()
        ' IDBHandler forwards to the ILazyDBHandler registration, so both resolve to the same
        ' LazyDBHandler object.
        _ServiceCollection.AddSingleton(Of ILazyDBHandler, LazyDBHandler)()
        _ServiceCollection.AddSingleton(Of IDBHandler)(Function(provider) provider.GetRequiredService(Of ILazyDBHandler)())
        _ServiceCollection.AddSingleton(Of IDBGenerationService, DBGenerationService)()
        _ServiceCollection.AddSingleton(Of IDBHandlerServiceManager, DBHandlerServiceManager)()
        _ServiceCollection.AddSingleton(Of IDKWritePipelineServiceManager, DKWritePipelineServiceManager)()
        _ServiceCollection.AddSingleton(Of IDKWritePipelineFactory, DKWritePipelineFactory)()

        ' Each interface has its own singleton entry, so DBHandlerFactory runs once per interface
        ' that gets resolved, for up to 35 calls. Whether they share one object depends on GetDB.
        ' The returned SQLDBHandlingBase is converted to the requested interface when it is
        ' resolved.
        _ServiceCollection.AddSingleton(Of IDBCommonQueries)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBEvents)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerAPI)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerApiKeys)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerBACNet)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerBasicUDP)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerBeckhoff)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerBilder)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerCMI)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerConnections)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerDataKonfigs)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerDataVis)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerExport)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerFilterIN)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerFormel)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerHistory)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerKNX)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerLastgang)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerMacro)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerMailing)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerMeldung)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerModBus)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerNeuralNet)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerOPC)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerRegel)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerS7)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerXAMLSchema)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerSNMP)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerUser)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerWebsocketConnector)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerWWWSchema)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerXNSystem)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBTableCreator)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBUpdater)(AddressOf DBHandlerFactory)
        _ServiceCollection.AddSingleton(Of IDBHandlerMQTT)(AddressOf DBHandlerFactory)

        ' Each wrapper's lambda resolves the inner handler while it runs, so DBHandlerFactory
        ' executes when the Lazy singleton is first resolved, not when its Value is read. Every
        ' interface registered above gets a matching Lazy singleton except IDBHandlerApiKeys.
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBCommonQueries))(Function(provider) New Lazy(Of IDBCommonQueries)(provider.GetRequiredService(Of IDBCommonQueries)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBEvents))(Function(provider) New Lazy(Of IDBEvents)(provider.GetRequiredService(Of IDBEvents)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerAPI))(Function(provider) New Lazy(Of IDBHandlerAPI)(provider.GetRequiredService(Of IDBHandlerAPI)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerBACNet))(Function(provider) New Lazy(Of IDBHandlerBACNet)(provider.GetRequiredService(Of IDBHandlerBACNet)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerBasicUDP))(Function(provider) New Lazy(Of IDBHandlerBasicUDP)(provider.GetRequiredService(Of IDBHandlerBasicUDP)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerBeckhoff))(Function(provider) New Lazy(Of IDBHandlerBeckhoff)(provider.GetRequiredService(Of IDBHandlerBeckhoff)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerBilder))(Function(provider) New Lazy(Of IDBHandlerBilder)(provider.GetRequiredService(Of IDBHandlerBilder)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerCMI))(Function(provider) New Lazy(Of IDBHandlerCMI)(provider.GetRequiredService(Of IDBHandlerCMI)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerConnections))(Function(provider) New Lazy(Of IDBHandlerConnections)(provider.GetRequiredService(Of IDBHandlerConnections)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerDataKonfigs))(Function(provider) New Lazy(Of IDBHandlerDataKonfigs)(provider.GetRequiredService(Of IDBHandlerDataKonfigs)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerDataVis))(Function(provider) New Lazy(Of IDBHandlerDataVis)(provider.GetRequiredService(Of IDBHandlerDataVis)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerExport))(Function(provider) New Lazy(Of IDBHandlerExport)(provider.GetRequiredService(Of IDBHandlerExport)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerFilterIN))(Function(provider) New Lazy(Of IDBHandlerFilterIN)(provider.GetRequiredService(Of IDBHandlerFilterIN)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerFormel))(Function(provider) New Lazy(Of IDBHandlerFormel)(provider.GetRequiredService(Of IDBHandlerFormel)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerHistory))(Function(provider) New Lazy(Of IDBHandlerHistory)(provider.GetRequiredService(Of IDBHandlerHistory)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerKNX))(Function(provider) New Lazy(Of IDBHandlerKNX)(provider.GetRequiredService(Of IDBHandlerKNX)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerLastgang))(Function(provider) New Lazy(Of IDBHandlerLastgang)(provider.GetRequiredService(Of IDBHandlerLastgang)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerMacro))(Function(provider) New Lazy(Of IDBHandlerMacro)(provider.GetRequiredService(Of IDBHandlerMacro)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerMailing))(Function(provider) New Lazy(Of IDBHandlerMailing)(provider.GetRequiredService(Of IDBHandlerMailing)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerMeldung))(Function(provider) New Lazy(Of IDBHandlerMeldung)(provider.GetRequiredService(Of IDBHandlerMeldung)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerModBus))(Function(provider) New Lazy(Of IDBHandlerModBus)(provider.GetRequiredService(Of IDBHandlerModBus)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerNeuralNet))(Function(provider) New Lazy(Of IDBHandlerNeuralNet)(provider.GetRequiredService(Of IDBHandlerNeuralNet)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerOPC))(Function(provider) New Lazy(Of IDBHandlerOPC)(provider.GetRequiredService(Of IDBHandlerOPC)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerRegel))(Function(provider) New Lazy(Of IDBHandlerRegel)(provider.GetRequiredService(Of IDBHandlerRegel)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerS7))(Function(provider) New Lazy(Of IDBHandlerS7)(provider.GetRequiredService(Of IDBHandlerS7)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerXAMLSchema))(Function(provider) New Lazy(Of IDBHandlerXAMLSchema)(provider.GetRequiredService(Of IDBHandlerXAMLSchema)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerSNMP))(Function(provider) New Lazy(Of IDBHandlerSNMP)(provider.GetRequiredService(Of IDBHandlerSNMP)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerUser))(Function(provider) New Lazy(Of IDBHandlerUser)(provider.GetRequiredService(Of IDBHandlerUser)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerWebsocketConnector))(Function(provider) New Lazy(Of IDBHandlerWebsocketConnector)(provider.GetRequiredService(Of IDBHandlerWebsocketConnector)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerWWWSchema))(Function(provider) New Lazy(Of IDBHandlerWWWSchema)(provider.GetRequiredService(Of IDBHandlerWWWSchema)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerXNSystem))(Function(provider) New Lazy(Of IDBHandlerXNSystem)(provider.GetRequiredService(Of IDBHandlerXNSystem)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBTableCreator))(Function(provider) New Lazy(Of IDBTableCreator)(provider.GetRequiredService(Of IDBTableCreator)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBUpdater))(Function(provider) New Lazy(Of IDBUpdater)(provider.GetRequiredService(Of IDBUpdater)()))
        _ServiceCollection.AddSingleton(Of Lazy(Of IDBHandlerMQTT))(Function(provider) New Lazy(Of IDBHandlerMQTT)(provider.GetRequiredService(Of IDBHandlerMQTT)()))
    End Sub

    ''' <summary>
    ''' Runs inside whichever provider is resolving the interface. It reads the settings instance
    ''' registered in AddCacheItems, which already carries the mismatch flag from
    ''' ApplyStartupSettings. It also reads the generation service registered in AddDBHandler. The
    ''' result is typed as SQLDBHandlingBase; the container passes it on as the interface that was
    ''' requested.
    ''' </summary>
    Private Shared Function DBHandlerFactory(ByVal serviceProvider As IServiceProvider) As SQLDBHandlingBase
        Dim settings = serviceProvider.GetRequiredService(Of clsIniOutput)
        Dim dbgens = serviceProvider.GetRequiredService(Of IDBGenerationService)
        Return dbgens.GetDB(settings, True)
    End Function
End Class
