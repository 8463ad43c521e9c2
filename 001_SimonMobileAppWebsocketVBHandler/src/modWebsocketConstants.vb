''' <summary>
''' Short key strings for message fields (callback ID, method, data, client ID, info, version), plus
''' the default router host and the default router and host ports, both 80.
''' </summary>
Public Module modWebsocketConstants
    Public Const ID_CALLBACKID = "c_id"
    Public Const ID_METHOD = "m"
    Public Const ID_DATA = "d"
    Public Const ID_CLIENTID = "clientID"
    Public Const ID_CLIENTINFO = "clientInfo"
    Public Const ID_CLIENTVERSION = "clientVersion"

    Public Const DefaultRouterURL = "router.relayservice.example"
    Public Const DefaultRouterPort As Integer = 80
    Public Const DefaultHostPort As Integer = 80

End Module
