' Extends IDBHandler with one SimpleLazy(Of T) property per database sub-handler. Callers reach
' table creation, updates, common queries, connections and each domain handler through that
' wrapper rather than through a direct reference. The Interfaces region holds one property per
' domain interface, from API through XNSystem. Every property is read-only, so the interface
' offers no way to swap a handler.
Imports SiMon_Classes
Imports SiMon_Common.DependencyInjection

Public Interface ILazyDBHandler
    Inherits IDBHandler

    ''' <summary>
    ''' LazyTables is typed as IDBTableCreator, not IDBTableService, so only the creation, existence
    ''' and rename methods are reachable through it.
    ''' </summary>
    ReadOnly Property LazyTables As SimpleLazy(Of IDBTableCreator)
    ReadOnly Property LazyUpdates As SimpleLazy(Of IDBUpdater)

#Region "Interfaces"
    ReadOnly Property LazyQueries As SimpleLazy(Of IDBCommonQueries)
    ReadOnly Property LazyConnections As SimpleLazy(Of IDBHandlerConnections)


    ReadOnly Property LazyAPI As SimpleLazy(Of IDBHandlerAPI)
    ReadOnly Property LazyBACNet As SimpleLazy(Of IDBHandlerBACNet)
    ReadOnly Property LazyBasicUDP As SimpleLazy(Of IDBHandlerBasicUDP)
    ReadOnly Property LazyBeckhoff As SimpleLazy(Of IDBHandlerBeckhoff)
    ReadOnly Property LazyBilder As SimpleLazy(Of IDBHandlerBilder)
    ReadOnly Property LazyCMI As SimpleLazy(Of IDBHandlerCMI)
    ReadOnly Property LazyDataKonfigs As SimpleLazy(Of IDBHandlerDataKonfigs)
    ReadOnly Property LazyDataVis As SimpleLazy(Of IDBHandlerDataVis)
    ReadOnly Property LazyExports As SimpleLazy(Of IDBHandlerExport)
    ReadOnly Property LazyFilterIN As SimpleLazy(Of IDBHandlerFilterIN)
    ReadOnly Property LazyFormeln As SimpleLazy(Of IDBHandlerFormel)
    ReadOnly Property LazyHistory As SimpleLazy(Of IDBHandlerHistory)
    ReadOnly Property LazyKNX As SimpleLazy(Of IDBHandlerKNX)
    ReadOnly Property LazyLastgang As SimpleLazy(Of IDBHandlerLastgang)
    ReadOnly Property LazyMacros As SimpleLazy(Of IDBHandlerMacro)
    ReadOnly Property LazyMailings As SimpleLazy(Of IDBHandlerMailing)
    ReadOnly Property LazyMeldungen As SimpleLazy(Of IDBHandlerMeldung)
    ReadOnly Property LazyModBus As SimpleLazy(Of IDBHandlerModBus)
    ReadOnly Property LazyNeuralNet As SimpleLazy(Of IDBHandlerNeuralNet)
    ReadOnly Property LazyOPC As SimpleLazy(Of IDBHandlerOPC)
    ReadOnly Property LazyRegeln As SimpleLazy(Of IDBHandlerRegel)
    ReadOnly Property LazyS7 As SimpleLazy(Of IDBHandlerS7)
    ReadOnly Property LazySNMP As SimpleLazy(Of IDBHandlerSNMP)
    ReadOnly Property LazyUsers As SimpleLazy(Of IDBHandlerUser)
    ReadOnly Property LazyWebsocketConnectors As SimpleLazy(Of IDBHandlerWebsocketConnector)
    ReadOnly Property LazyWWWSchemas As SimpleLazy(Of IDBHandlerWWWSchema)
    ReadOnly Property LazyXAMLSchemas As SimpleLazy(Of IDBHandlerXAMLSchema)
    ''' <summary>
    ''' LazyXNSystem exposes IDBHandlerXNSystem with its version getter and setter, while the
    ''' version check itself sits on LazyUpdates through IDBUpdater.
    ''' </summary>
    ReadOnly Property LazyXNSystem As SimpleLazy(Of IDBHandlerXNSystem)

#End Region
End Interface
