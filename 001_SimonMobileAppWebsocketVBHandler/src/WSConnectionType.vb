''' <summary>
''' Explicit values keep the numbers fixed if members are reordered. unknown = 0 is the default.
''' </summary>
Public Enum WSConnectionType
    unknown = 0
    clientRouter = 1
    clientHost = 2
    hostRouter = 3
    hostclientRouter = 4        ' Websocketclient - > When host is used as client to another router
    hostclientClient = 5        ' Websocketclient - > When host is used as client to another client
End Enum
