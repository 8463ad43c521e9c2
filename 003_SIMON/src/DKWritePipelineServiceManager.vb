Imports SiMon_Common.DependencyInjection
Imports Simon_MobileAppWebsocketVBHandler

''' <summary>
''' Bundles the services the value-writing pipeline needs so they can be passed around as one
''' object. All four are assigned only here and cannot be replaced afterwards.
''' </summary>
Public Class DKWritePipelineServiceManager
    Implements IDKWritePipelineServiceManager

    ''' <summary>
    ''' Used to compare values to current DB values before writing them
    ''' </summary>
    Public ReadOnly Property DbCache As IDBCache Implements IDKWritePipelineServiceManager.DbCache

    ''' <summary>
    ''' Only used in method DB.addHistory() to enqueue value and write them into the DB using the pipeline instance
    ''' </summary>
    Public ReadOnly Property DbStackCache As IDBStackCache Implements IDKWritePipelineServiceManager.DbStackCache

    ''' <summary>
    ''' Required to read retentionperiod dependencies of datakonfigs with allowDelete=true.
    ''' Also required to read topics in UpdateHandler for mqtt clients
    ''' </summary>
    Public ReadOnly Property DbHandler As SimpleLazy(Of IDBHandler) Implements IDKWritePipelineServiceManager.DbHandler

    ''' <summary>
    ''' Used to send values to Apps which are currently having a websocket connection
    ''' </summary>
    Public ReadOnly Property WebsocketSender As IHostWebsocketSender Implements IDKWritePipelineServiceManager.WebsocketSender

    ''' <summary>
    ''' The handler arrives wrapped in SimpleLazy and is stored that way. Nothing here unwraps it.
    ''' </summary>
    Sub New(
            dbStackCache As IDBStackCache,
            websocketSender As IHostWebsocketSender,
            dbCache As IDBCache,
            dbHandler As SimpleLazy(Of IDBHandler))

        Me.DbStackCache = dbStackCache
        Me.WebsocketSender = websocketSender
        Me.DbCache = dbCache
        Me.DbHandler = dbHandler

    End Sub

End Class
