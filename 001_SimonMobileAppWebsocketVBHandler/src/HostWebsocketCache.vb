' Gathers per-host runtime state behind IHostWebsocketCache: UDP, webserver, router, redundancy,
' connector and punch-through sections, plus the active-request cache and the authentication
' cache. The constructor creates each section once and their properties are read-only, so callers
' change a section's contents rather than replace it, and all callers share the same instances.
' The Get methods are shortcuts into those sections, and LoadAfterCacheReload copies the
' redundancy master data configuration from a reloaded cache.
Imports WebSockets.Server.Shared
Imports SiMon_Classes

Public Class HostWebsocketCache
    Implements IHostWebsocketCache

#Region "Public Constructors"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="HostWebsocketCache"/> class.
    ''' </summary>
    Public Sub New()
        ' Read-only auto-properties can only be assigned in the constructor, so creating every
        ' section here means none of their getters returns Nothing.
        _UDPInfo = New UDPInformation
        _WebserverInfo = New WebserverInformation
        _RouterInfo = New RouterInformation
        _RedundancyInfo = New RedundancyInformation
        _WebsocketConnectorInfo = New WebsocketConnectorsInformation
        _PunchThroughInfo = New PunchThroughInformation
        _ActiveRequests = New ActiveHostRequestCache
        _AuthenticationCache = New AuthenticatedConnectionCache
    End Sub

#End Region 'Public Constructors

#Region "Public Properties"

    Public ReadOnly Property ActiveRequests As ActiveHostRequestCache Implements IHostWebsocketCache.ActiveRequests
    Public ReadOnly Property AuthenticationCache As AuthenticatedConnectionCache Implements IHostWebsocketCache.AuthenticationCache
    ''' <summary>
    ''' InstanceName, InstanceType, StartedAsContainer, StartUpTime and UsesHostNetwork are settable
    ''' and keep their type defaults until a caller assigns them.
    ''' </summary>
    Public Property InstanceName As String Implements IHostWebsocketCache.InstanceName

    Public Property InstanceType As clsSiMonInstanz.InstanzTyp Implements IHostWebsocketCache.InstanceType
    Public ReadOnly Property PunchThroughInfo As PunchThroughInformation Implements IHostWebsocketCache.PunchThroughInfo
    Public ReadOnly Property RedundancyInfo As RedundancyInformation Implements IHostWebsocketCache.RedundancyInfo
    Public ReadOnly Property RouterInfo As RouterInformation Implements IHostWebsocketCache.RouterInfo
    Public Property StartedAsContainer As Boolean Implements IHostWebsocketCache.StartedAsContainer
    Public Property StartUpTime As Date Implements IHostWebsocketCache.StartUpTime
    Public ReadOnly Property UDPInfo As UDPInformation Implements IHostWebsocketCache.UDPInfo
    Public Property UsesHostNetwork As Boolean Implements IHostWebsocketCache.UsesHostNetwork
    Public ReadOnly Property WebserverInfo As WebserverInformation Implements IHostWebsocketCache.WebserverInfo
    Public ReadOnly Property WebsocketConnectorInfo As WebsocketConnectorsInformation Implements IHostWebsocketCache.WebsocketConnectorInfo

#End Region 'Public Properties

#Region "Public Methods"

    Public Function GetRedundancyClient() As clsWSClient Implements IHostWebsocketCache.GetRedundancyClient
        ' Returns Nothing until something assigns RedundancyInfo.Client, since the
        ' RedundancyInformation constructor clears it.
        Return RedundancyInfo.Client
    End Function

    Public Function GetRouterClient() As clsWSClientHostRouter Implements IHostWebsocketCache.GetRouterClient
        Return RouterInfo.Client
    End Function

    Public Function GetWebserver() As IWebServer Implements IHostWebsocketCache.GetWebserver
        Return WebserverInfo.Server
    End Function

    Public Function GetWebsocketConnectorClients() As IEnumerable(Of clsWebsocketConnectorMatch) Implements IHostWebsocketCache.GetWebsocketConnectorClients
        Return WebsocketConnectorInfo.Clients.GetAllValues
    End Function

    Public Sub LoadAfterCacheReload(cache As clsCacheBase) Implements IHostWebsocketCache.LoadAfterCacheReload
        Dim dkIsMaster = cache.xNetDKRedundanzIsMaster
        ' Only overwrites when the reloaded cache has a value, so a missing entry keeps the
        ' previous configuration instead of clearing it.
        If dkIsMaster Is Nothing = False Then
            Me.RedundancyInfo.IsRedundancyMasterDK = dkIsMaster
        End If
    End Sub

    Public Function GetPunchThroughClients() As IEnumerable(Of clsActivePunchThrough) Implements IHostWebsocketCache.GetPunchThroughClients
        ' Returns the live ObservableCollection itself rather than a copy.
        Return PunchThroughInfo.Clients
    End Function

#End Region
    'Public Methods

End Class
