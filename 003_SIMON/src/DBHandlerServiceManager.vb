' Holds the websocket sender and cache, the stack and DB caches, the culture service and the write
' pipeline factory handed in at construction. It exposes them read-only through
' IDBHandlerServiceManager, so a handler needs only this one object to reach all of them.
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Classes

Public Class DBHandlerServiceManager
    Implements IDBHandlerServiceManager

    ''' <summary>
    ''' Arguments are stored exactly as given, with no Nothing checks, and the read-only properties
    ''' can't be reassigned afterwards.
    ''' </summary>
    Public Sub New(websocketSender As IHostWebsocketSender,
                   websocketCache As IHostWebsocketCache,
                   dbStackCache As IDBStackCache,
                   dbCache As IDBCache,
                   hostCultureService As IHostCultureService,
                   dkWritePipelineFactory As IDKWritePipelineFactory)
        Me.WebsocketSender = websocketSender
        Me.WebsocketCache = websocketCache
        Me.DBStackCache = dbStackCache
        Me.DBCache = dbCache
        Me.HostCultureService = hostCultureService
        Me.DKWritePipelineFactory = dkWritePipelineFactory
    End Sub

    Public ReadOnly Property WebsocketSender As IHostWebsocketSender Implements IDBHandlerServiceManager.WebsocketSender
    Public ReadOnly Property WebsocketCache As IHostWebsocketCache Implements IDBHandlerServiceManager.WebsocketCache
    Public ReadOnly Property HostCultureService As IHostCultureService Implements IDBHandlerServiceManager.HostCultureService
    ''' <summary>
    ''' DBCache and DBStackCache have no access modifier, and in a class a property without one
    ''' defaults to Public.
    ''' </summary>
    ReadOnly Property DBCache As IDBCache Implements IDBHandlerServiceManager.DBCache
    ReadOnly Property DBStackCache As IDBStackCache Implements IDBHandlerServiceManager.DBStackCache
    Public ReadOnly Property DKWritePipelineFactory As IDKWritePipelineFactory Implements IDBHandlerServiceManager.DKWritePipelineFactory

End Class
