Imports System.Threading.Tasks.Dataflow
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Common.DependencyInjection
Imports SiMon_Classes

Public Interface IDKWritePipelineServiceManager

    ' Interfaces für die Service Komponenten
    ReadOnly Property WebsocketSender As IHostWebsocketSender
    ''' <summary>
    ''' Only DbHandler is wrapped in SimpleLazy, while the websocket sender and both caches are
    ''' handed out directly.
    ''' </summary>
    ReadOnly Property DbHandler As SimpleLazy(Of IDBHandler)

    ' Interfaces zum Cache im Memory
    ReadOnly Property DbCache As IDBCache
    'Interfaces zum Puffern der Daten in der DB
    ReadOnly Property DbStackCache As IDBStackCache


End Interface
