' The GarroDor.Instance contracts that HostInstanceBuilder and GarroDorInstance implement,
' with the members those two classes implement.
Namespace Global.GarroDor.Instance

    ''' <summary>
    ''' Commands passed to SendHostCommand, with an optional payload whose type the interface leaves
    ''' open.
    ''' </summary>
    Public Enum HostCommandType
        Reload
        Close
    End Enum

    ''' <summary>
    ''' Websocket cache of the host modules (no members in use yet).
    ''' </summary>
    Public Interface IModuleWebsocketCache
    End Interface

    ''' <summary>
    ''' A running host: its state is read through the properties, changes arrive through the
    ''' StatusChanged and HostLog events, and StartHostThread, StopHostAndWaitForFinish and
    ''' SendHostCommand drive it.
    ''' </summary>
    Public Interface IHostInstance
        ReadOnly Property Status As HostInstanceStatus
        ReadOnly Property DataCache As clsCacheBase
        ReadOnly Property DatabaseSettings As clsIniOutput
        ReadOnly Property HostStartupSettings As HostStartupSettings
        ReadOnly Property HostWebcache As Simon_MobileAppWebsocketVBHandler.IHostWebsocketCache
        ReadOnly Property HostWebsocketSender As Simon_MobileAppWebsocketVBHandler.IHostWebsocketSender
        ReadOnly Property ServiceWebCache As IModuleWebsocketCache
        ReadOnly Property HostToClientRequestManager As Simon_MobileAppWebsocketVBHandler.IHostToClientRequestManager
        Event StatusChanged As EventHandler(Of HostStatusChangedEventArgs)
        Event HostLog As EventHandler(Of HostLoggingItem)
        Sub StartHostThread()
        ''' <summary>
        ''' Returns a Task, so callers can await the stop rather than polling Status.
        ''' </summary>
        Function StopHostAndWaitForFinish() As Task
        Function SendHostCommand(command As HostCommandType, Optional payload As Object = Nothing) As Task
    End Interface

    ''' <summary>
    ''' Gathers settings and services through its properties and Init methods, and BuildHostInstance
    ''' hands the host back as IHostInstance.
    ''' </summary>
    Public Interface IHostInstanceBuilder
        Property LogStartUp As Boolean
        Property StartupSettings As HostStartupSettings
        Property IniSettings As clsIniOutput
        Property Services As IServiceProvider
        ''' <summary>
        ''' Typed as the concrete GarroDorInstance rather than IHostInstance, so implementers must
        ''' store that class here.
        ''' </summary>
        Property HostInstance As Global.GarroDor.Library.GarroDorInstance
        Sub InitDatabaseSettings(iniOutput As clsIniOutput)
        Sub InitHostStartupSettings(startupSettings As HostStartupSettings)
        Sub InitialiseServices()
        Function BuildHostInstance() As IHostInstance
        ''' <summary>
        ''' Reset is asynchronous and returns a Task for callers to await.
        ''' </summary>
        Function Reset() As Task
    End Interface

End Namespace
