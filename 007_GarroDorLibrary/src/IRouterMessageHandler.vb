' Initialises a router client from clsWSInitInfo and closes it again.
Imports Simon_MobileAppWebsocketVBHandler

Public Interface IRouterMessageHandler
    Sub CloseRouterClient()
    Sub InitRouterClient(initInfo As clsWSInitInfo)
End Interface
