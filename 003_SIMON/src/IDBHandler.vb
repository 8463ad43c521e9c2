''' <summary>
''' Gathers the database layer behind one entry point, where each read-only property exposes a
''' separate interface for one area, such as common queries, connections or one protocol's
''' configuration. Callers reach every operation through these properties. Adding an area therefore
''' means adding a property here, which every implementing class must then supply.
''' </summary>
Public Interface IDBHandler

    ''' <summary>
    ''' Queries and Connections return the statement and connection interfaces declared alongside
    ''' this one. The properties from API onward each return the store for one configuration area.
    ''' </summary>
    ReadOnly Property Tables As IDBTableCreator
    ReadOnly Property Updates As IDBUpdater
    ReadOnly Property Queries As IDBCommonQueries
    ReadOnly Property Connections As IDBHandlerConnections
    ReadOnly Property API As IDBHandlerAPI
    ReadOnly Property ApiKeys As IDBHandlerApiKeys
    ReadOnly Property BACNet As IDBHandlerBACNet
    ReadOnly Property BasicUDP As IDBHandlerBasicUDP
    ReadOnly Property Beckhoff As IDBHandlerBeckhoff
    ReadOnly Property Bilder As IDBHandlerBilder
    ReadOnly Property CMI As IDBHandlerCMI
    ReadOnly Property DataKonfigs As IDBHandlerDataKonfigs
    ReadOnly Property DataVis As IDBHandlerDataVis
    ReadOnly Property Exports As IDBHandlerExport
    ReadOnly Property FilterIN As IDBHandlerFilterIN
    ReadOnly Property Formeln As IDBHandlerFormel
    ReadOnly Property History As IDBHandlerHistory

    ReadOnly Property KNX As IDBHandlerKNX
    ReadOnly Property Lastgang As IDBHandlerLastgang
    ReadOnly Property Macros As IDBHandlerMacro
    ReadOnly Property Mailings As IDBHandlerMailing
    ReadOnly Property Meldungen As IDBHandlerMeldung
    ReadOnly Property ModBus As IDBHandlerModBus
    ReadOnly Property MQTT As IDBHandlerMQTT
    ReadOnly Property NeuralNet As IDBHandlerNeuralNet
    ReadOnly Property OPC As IDBHandlerOPC
    ReadOnly Property Regeln As IDBHandlerRegel
    ReadOnly Property S7 As IDBHandlerS7
    ReadOnly Property SNMP As IDBHandlerSNMP
    ReadOnly Property Users As IDBHandlerUser
    ReadOnly Property WebsocketConnectors As IDBHandlerWebsocketConnector
    ReadOnly Property WWWSchemas As IDBHandlerWWWSchema
    ReadOnly Property XAMLSchemas As IDBHandlerXAMLSchema
    ReadOnly Property XNSystem As IDBHandlerXNSystem
End Interface
