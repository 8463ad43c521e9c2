Imports System.Threading
Imports Microsoft.Extensions.DependencyInjection
Imports SiMon_Classes
Imports SiMon_Classes.SiMonModule
Imports Simon_MobileAppWebsocketVBHandler
Imports WebSockets.Common.Punchthrough

Public Module HostService

    Public Property Services As IServiceProvider

    ''' <summary>
    ''' Starts configuration, initialisation and build process of the dependency injection service provider
    ''' </summary>
    ''' <param name="startupSettings">The settings provided at startup capturing input parameters provided to the host and the ini</param>
    ''' <param name="initialisationData">The ini device definition data</param>
    ''' <returns>A service provider</returns>
    Public Function InitialiseServices(startupSettings As HostStartupSettings, initialisationData As clsIniOutput) As IServiceProvider
        Dim bootstrapper As New Bootstrapper(startupSettings, initialisationData)

        'Starts configuration and initialisation of services
        bootstrapper.Initialise()

        'Build service provider
        Dim dependencyInjectionServices As IServiceProvider = bootstrapper.Build(False)
        ' Services is assigned before LateInitialisation runs, so code reached from it that reads
        ' Services finds the built provider.
        Services = dependencyInjectionServices

        bootstrapper.LateInitialisation()

        Return dependencyInjectionServices
    End Function


    ''' <summary>
    ''' Initialise the service that handles router messages. Invoke this after the host startup has completed
    ''' </summary>
    ''' <param name="initialisationData">The setup for a particular router connection</param>
    ''' <returns></returns>
    Public Function InitialiseRouterMessageHandler(initialisationData As clsWSInitInfo) As IRouterMessageHandler
        ' Services stays Nothing until InitialiseServices has run, so calling this earlier throws,
        ' and an unregistered handler type also throws.
        Dim routerMessageHandler As IRouterMessageHandler = Services.GetRequiredService(Of IRouterMessageHandler)()
        routerMessageHandler.InitRouterClient(initialisationData)

        Return routerMessageHandler
    End Function

    ''' <summary>
    ''' Initialise the service that handles web server messages. Invoke this after the host startup has completed
    ''' </summary>
    ''' <param name="initialisationData">The setup for a particular web server connection</param>
    ''' <returns></returns>
    Public Function InitialiseWebserverMessageHandler(initialisationData As WebserverInitInfo) As IWebserverMessageHandler
        ' Same precondition as the router handler: InitialiseServices must have run first.
        Dim webserverMessageHandler As IWebserverMessageHandler = Services.GetRequiredService(Of IWebserverMessageHandler)()
        webserverMessageHandler.InitialiseWebServer(initialisationData)

        Return webserverMessageHandler
    End Function

    ''' <summary>
    ''' Initialise the service that handles punch through connections. Invoke this after the host startup has completed
    ''' </summary>
    ''' <param name="initialisationData">The setup for a particular web server connection</param>
    ''' <returns></returns>
    Public Function InitialisePunchThroughMessageHandler(initialisationData As clsPunchThroughHelper) As IPunchThroughMessageHandler
        Dim punchThroughMessageHandler As IPunchThroughMessageHandler = Services.GetRequiredService(Of IPunchThroughMessageHandler)()
        punchThroughMessageHandler.InsertOrUpdatePunchThrough(initialisationData)

        Return punchThroughMessageHandler
    End Function

    ''' <summary>
    ''' Runs the initialisation methods of all available modules
    ''' </summary>
    Public Async Function InitialiseHostModules(Optional ByVal token As CancellationToken = Nothing) As Task(Of List(Of SiMonModuleBase))
        Dim loadResults As New List(Of SiMonModuleBase)
        Dim loadedModules As New List(Of SiMonModuleBase)
        For Each moduleType As Type In HostModules.HostModuleCollection
            ' Every type in HostModuleCollection must be registered and derive from
            ' SiMonModuleBase, or resolution or the cast throws before any module loads.
            Dim serviceInstance As SiMonModuleBase = CType(Services.GetRequiredService(moduleType), SiMonModuleBase)

            'Add in a backup if the load process somehow fails before it can eventually add the module. Note: This is a guard against code bugs and may not know about all implementations
            loadedModules.Add(serviceInstance)
        Next

        'Load the modules in the order of their init order number
        Dim orderedModules = loadedModules.OrderBy(Function(x) x.InitOrderNumber)
        If token = Nothing Then token = CancellationToken.None

        ' OrderBy is stable, so modules with equal InitOrderNumber keep their HostModuleCollection
        ' order; numbers 2, 1, 2 load as second, first, third.
        For Each loader As SiMonModuleBase In orderedModules
            'Run the load method
            Dim loadResult As SiMonModuleResult = Await loader.LoadModuleAsync(token)

            'Check if the load failed
            If loadResult <> SiMonModuleResult.success Then LogErrorForHostStartUpAndPush(New Exception($"Failed to load module of type {loader.GetType}"))

            'Track which modules completed the load process
            loadResults.Add(loader)
        Next

        ' The list holds every module whose load returned, failed or not; an exception from a load
        ' ends the loop, so later modules never load and nothing is returned.
        Return loadResults
    End Function

End Module
