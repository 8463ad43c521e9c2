' Groups, as read-only properties, websocket sending and caching, the host culture service, two
' database caches and the DK write pipeline factory.
Imports Simon_MobileAppWebsocketVBHandler

Public Interface IDBHandlerServiceManager
    ReadOnly Property WebsocketSender As IHostWebsocketSender
    ReadOnly Property WebsocketCache As IHostWebsocketCache
    ReadOnly Property HostCultureService As SiMon_Classes.IHostCultureService
    ReadOnly Property DBCache As IDBCache
    ReadOnly Property DBStackCache As IDBStackCache
    ReadOnly Property DKWritePipelineFactory As IDKWritePipelineFactory
End Interface
