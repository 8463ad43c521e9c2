' Contract for the host's shared runtime state: instance identity and startup details, and
' information objects for the webserver, router, redundancy, websocket connectors, punch-through
' and UDP, plus the active-request and authentication caches. The Get methods return the live
' server and client objects that sit behind several of these information objects.
' LoadAfterCacheReload takes a cache object and is meant to be called after a cache reload.
Imports SiMon_Classes
Imports WebSockets.Common
Imports WebSockets.Server.Shared

Public Interface IHostWebsocketCache
    Property InstanceName As String
    Property InstanceType As clsSiMonInstanz.InstanzTyp

    Property StartUpTime As DateTime
    Property StartedAsContainer As Boolean

    Property UsesHostNetwork As Boolean

    ReadOnly Property WebserverInfo As WebserverInformation

    ReadOnly Property RouterInfo As RouterInformation

    ReadOnly Property RedundancyInfo As RedundancyInformation

    ReadOnly Property WebsocketConnectorInfo As WebsocketConnectorsInformation

    ReadOnly Property PunchThroughInfo As PunchThroughInformation

    ReadOnly Property UDPInfo As UDPInformation

    ReadOnly Property ActiveRequests As ActiveHostRequestCache

    ReadOnly Property AuthenticationCache As AuthenticatedConnectionCache

    Function GetWebserver() As IWebServer

    Function GetRouterClient() As clsWSClientHostRouter

    Function GetRedundancyClient() As clsWSClient

    Function GetWebsocketConnectorClients() As IEnumerable(Of clsWebsocketConnectorMatch)

    Function GetPunchThroughClients() As IEnumerable(Of clsActivePunchThrough)

    Sub LoadAfterCacheReload(cache As clsCacheBase)

End Interface
