Option Strict On
Option Explicit On

Imports SIMON

''' <summary>
''' Groups the data access handlers for each area behind one IDBHandler. Every property returns
''' the instance passed to the constructor, unchanged and without a null check, so a property
''' returns Nothing if its handler was passed as Nothing.
''' </summary>
Public Class DBHandler
    Implements SIMON.IDBHandler

    ''' <summary>
    ''' Each field holds one handler exactly as it arrives in the constructor. ReadOnly lets only
    ''' the constructor assign it, so the reference cannot be swapped after construction, though the
    ''' handler object it points to may still change its own state.
    ''' </summary>
    Private ReadOnly _ApiHandler As SIMON.IDBHandlerAPI
    ''' <summary>
    ''' Declared without the SIMON qualifier, so the name is resolved through the file's imports.
    ''' Its property, ApiKeys, sits at the end of the class even though this is the second
    ''' constructor parameter.
    ''' </summary>
    Private ReadOnly _ApiKeyHandler As IDBHandlerApiKeys
    Private ReadOnly _BACnetHandler As SIMON.IDBHandlerBACNet
    Private ReadOnly _BasicUDPHandler As SIMON.IDBHandlerBasicUDP
    Private ReadOnly _BeckhoffHandler As SIMON.IDBHandlerBeckhoff
    Private ReadOnly _BilderHandler As SIMON.IDBHandlerBilder
    Private ReadOnly _CMIHandler As SIMON.IDBHandlerCMI
    Private ReadOnly _ConnectionHandler As SIMON.IDBHandlerConnections
    Private ReadOnly _DataKonfigsHandler As SIMON.IDBHandlerDataKonfigs
    Private ReadOnly _DataVisHandler As SIMON.IDBHandlerDataVis
    Private ReadOnly _ExportHandler As SIMON.IDBHandlerExport
    Private ReadOnly _FilterINHandler As SIMON.IDBHandlerFilterIN
    Private ReadOnly _FormelHandler As SIMON.IDBHandlerFormel
    Private ReadOnly _HistoryHandler As SIMON.IDBHandlerHistory
    Private ReadOnly _KNXHandler As SIMON.IDBHandlerKNX
    Private ReadOnly _LastgangHandler As SIMON.IDBHandlerLastgang
    Private ReadOnly _MacroHandler As SIMON.IDBHandlerMacro
    Private ReadOnly _MailingHandler As SIMON.IDBHandlerMailing
    Private ReadOnly _MeldungHandler As SIMON.IDBHandlerMeldung
    Private ReadOnly _ModBusHandler As SIMON.IDBHandlerModBus
    Private ReadOnly _MQTTHandler As SIMON.IDBHandlerMQTT
    Private ReadOnly _NeuralNetHandler As SIMON.IDBHandlerNeuralNet
    Private ReadOnly _OPCHandler As SIMON.IDBHandlerOPC
    ''' <summary>
    ''' The type is IDBCommonQueries rather than an IDBHandler-prefixed interface, and it is exposed
    ''' through the Queries property.
    ''' </summary>
    Private ReadOnly _QueriesHandler As SIMON.IDBCommonQueries
    Private ReadOnly _RegelHandler As SIMON.IDBHandlerRegel
    Private ReadOnly _S7Handler As SIMON.IDBHandlerS7
    ''' <summary>
    ''' Backs XAMLSchemas, not a property named Schema. Keep it apart from _WWWSchemaHandler, which
    ''' backs WWWSchemas with a different interface type.
    ''' </summary>
    Private ReadOnly _SchemaHandler As SIMON.IDBHandlerXAMLSchema
    Private ReadOnly _SNMPHandler As SIMON.IDBHandlerSNMP
    Private ReadOnly _UserHandler As SIMON.IDBHandlerUser
    Private ReadOnly _WebsocketConnectorHandler As SIMON.IDBHandlerWebsocketConnector
    Private ReadOnly _WWWSchemaHandler As SIMON.IDBHandlerWWWSchema
    Private ReadOnly _XNSystemHandler As SIMON.IDBHandlerXNSystem
    ''' <summary>
    ''' The field name differs from its property: _CreateTableHandler is what Tables returns.
    ''' </summary>
    Private ReadOnly _CreateTableHandler As SIMON.IDBTableCreator
    ''' <summary>
    ''' Backs Updates, whose property type is written unqualified as IDBUpdater while this field
    ''' uses SIMON.IDBUpdater. With Option Strict On, the Return in Updates compiles only because
    ''' the field converts to the property type without narrowing.
    ''' </summary>
    Private ReadOnly _UpdateHandler As SIMON.IDBUpdater

    ''' <summary>
    ''' Each parameter is stored once and never replaced, so all callers of a property share the
    ''' same handler instance for the lifetime of this object.
    ''' </summary>
    Public Sub New(apiHandler As SIMON.IDBHandlerAPI, apiKeyHandler As IDBHandlerApiKeys, bacnetHandler As SIMON.IDBHandlerBACNet, basicUDPHandler As SIMON.IDBHandlerBasicUDP, beckhoffHandler As SIMON.IDBHandlerBeckhoff, bilderHandler As SIMON.IDBHandlerBilder, cmiHandler As SIMON.IDBHandlerCMI, connectionHandler As SIMON.IDBHandlerConnections, dataKonfigsHandler As SIMON.IDBHandlerDataKonfigs, dataVisHandler As SIMON.IDBHandlerDataVis, exportHandler As SIMON.IDBHandlerExport, filterINHandler As SIMON.IDBHandlerFilterIN, formelHandler As SIMON.IDBHandlerFormel, historyHandler As SIMON.IDBHandlerHistory, kNXHandler As SIMON.IDBHandlerKNX, lastgangHandler As SIMON.IDBHandlerLastgang, macroHandler As SIMON.IDBHandlerMacro, mailingHandler As SIMON.IDBHandlerMailing, meldungHandler As SIMON.IDBHandlerMeldung, modBusHandler As SIMON.IDBHandlerModBus, mqttHandler As SIMON.IDBHandlerMQTT, neuralNetHandler As SIMON.IDBHandlerNeuralNet, oPCHandler As SIMON.IDBHandlerOPC, queriesHandler As SIMON.IDBCommonQueries, regelHandler As SIMON.IDBHandlerRegel, s7Handler As SIMON.IDBHandlerS7, schemaHandler As SIMON.IDBHandlerXAMLSchema, sNMPHandler As SIMON.IDBHandlerSNMP, userHandler As SIMON.IDBHandlerUser, websocketConnectorHandler As SIMON.IDBHandlerWebsocketConnector, wWWSchemaHandler As SIMON.IDBHandlerWWWSchema, xNSystemHandler As SIMON.IDBHandlerXNSystem, createTableHandler As SIMON.IDBTableCreator, updateHandler As SIMON.IDBUpdater)
        ' When IDBHandler gains a member, this class will not compile until it has a matching
        ' property with an Implements clause. The value that property returns has to come through
        ' a new parameter and field assigned here, since no other code in the class sets fields.
        _ApiHandler = apiHandler
        _ApiKeyHandler = apiKeyHandler
        ' Every parameter has a different interface type, so passing arguments in the wrong order
        ' usually fails at compile time instead of silently wiring a handler to the wrong
        ' property. It only slips through for an object that implements both interfaces involved.
        _BACnetHandler = bacnetHandler
        _BasicUDPHandler = basicUDPHandler
        _BeckhoffHandler = beckhoffHandler
        _BilderHandler = bilderHandler
        _CMIHandler = cmiHandler
        _ConnectionHandler = connectionHandler
        _DataKonfigsHandler = dataKonfigsHandler
        _DataVisHandler = dataVisHandler
        _ExportHandler = exportHandler
        _FilterINHandler = filterINHandler
        _FormelHandler = formelHandler
        _HistoryHandler = historyHandler
        _KNXHandler = kNXHandler
        _LastgangHandler = lastgangHandler
        _MacroHandler = macroHandler
        _MailingHandler = mailingHandler
        _MeldungHandler = meldungHandler
        _ModBusHandler = modBusHandler
        _MQTTHandler = mqttHandler
        _NeuralNetHandler = neuralNetHandler
        _OPCHandler = oPCHandler
        _QueriesHandler = queriesHandler
        _RegelHandler = regelHandler
        _S7Handler = s7Handler
        _SchemaHandler = schemaHandler
        _SNMPHandler = sNMPHandler
        _UserHandler = userHandler
        _WebsocketConnectorHandler = websocketConnectorHandler
        _WWWSchemaHandler = wWWSchemaHandler
        _XNSystemHandler = xNSystemHandler
        _CreateTableHandler = createTableHandler
        ' This assignment ends construction and no other work runs, so the object is usable as
        ' soon as New returns. A handler passed as Nothing only surfaces when a caller
        ' dereferences what its property returns.
        _UpdateHandler = updateHandler
    End Sub

    ''' <summary>
    ''' Every property follows this shape: a getter with no setter that returns its field directly.
    ''' Reading a property twice yields the same reference, and the read itself does no database
    ''' work.
    ''' </summary>
    Public ReadOnly Property API As SIMON.IDBHandlerAPI Implements SIMON.IDBHandler.API
        Get
            Return _ApiHandler
        End Get
    End Property

    Public ReadOnly Property BACNet As SIMON.IDBHandlerBACNet Implements SIMON.IDBHandler.BACNet
        Get
            Return _BACnetHandler
        End Get
    End Property

    Public ReadOnly Property BasicUDP As SIMON.IDBHandlerBasicUDP Implements SIMON.IDBHandler.BasicUDP
        Get
            Return _BasicUDPHandler
        End Get
    End Property

    Public ReadOnly Property Beckhoff As SIMON.IDBHandlerBeckhoff Implements SIMON.IDBHandler.Beckhoff
        Get
            Return _BeckhoffHandler
        End Get
    End Property

    Public ReadOnly Property Bilder As SIMON.IDBHandlerBilder Implements SIMON.IDBHandler.Bilder
        Get
            Return _BilderHandler
        End Get
    End Property

    Public ReadOnly Property CMI As SIMON.IDBHandlerCMI Implements SIMON.IDBHandler.CMI
        Get
            Return _CMIHandler
        End Get
    End Property

    ''' <summary>
    ''' Connections is served by _ConnectionHandler. Property and field names do not always match,
    ''' so when tracing which parameter ends up where, follow the Return line rather than the name.
    ''' </summary>
    Public ReadOnly Property Connections As SIMON.IDBHandlerConnections Implements SIMON.IDBHandler.Connections
        Get
            Return _ConnectionHandler
        End Get
    End Property

    Public ReadOnly Property DataKonfigs As SIMON.IDBHandlerDataKonfigs Implements SIMON.IDBHandler.DataKonfigs
        Get
            Return _DataKonfigsHandler
        End Get
    End Property

    Public ReadOnly Property DataVis As SIMON.IDBHandlerDataVis Implements SIMON.IDBHandler.DataVis
        Get
            Return _DataVisHandler
        End Get
    End Property

    ''' <summary>
    ''' Exports returns _ExportHandler, which comes from the exportHandler parameter.
    ''' </summary>
    Public ReadOnly Property Exports As SIMON.IDBHandlerExport Implements SIMON.IDBHandler.Exports
        Get
            Return _ExportHandler
        End Get
    End Property

    Public ReadOnly Property FilterIN As SIMON.IDBHandlerFilterIN Implements SIMON.IDBHandler.FilterIN
        Get
            Return _FilterINHandler
        End Get
    End Property

    ''' <summary>
    ''' Formeln maps to formelHandler. The interface member is plural while the field and parameter
    ''' are singular, as with Macros, Mailings, Meldungen, Regeln, Users and WebsocketConnectors
    ''' below.
    ''' </summary>
    Public ReadOnly Property Formeln As SIMON.IDBHandlerFormel Implements SIMON.IDBHandler.Formeln
        Get
            Return _FormelHandler
        End Get
    End Property

    Public ReadOnly Property History As SIMON.IDBHandlerHistory Implements SIMON.IDBHandler.History
        Get
            Return _HistoryHandler
        End Get
    End Property

    Public ReadOnly Property KNX As SIMON.IDBHandlerKNX Implements SIMON.IDBHandler.KNX
        Get
            Return _KNXHandler
        End Get
    End Property

    Public ReadOnly Property Lastgang As SIMON.IDBHandlerLastgang Implements SIMON.IDBHandler.Lastgang
        Get
            Return _LastgangHandler
        End Get
    End Property

    ''' <summary>
    ''' Macros returns the instance from macroHandler; the plural name does not mean a collection of
    ''' handlers.
    ''' </summary>
    Public ReadOnly Property Macros As SIMON.IDBHandlerMacro Implements SIMON.IDBHandler.Macros
        Get
            Return _MacroHandler
        End Get
    End Property

    Public ReadOnly Property Mailings As SIMON.IDBHandlerMailing Implements SIMON.IDBHandler.Mailings
        Get
            Return _MailingHandler
        End Get
    End Property

    ''' <summary>
    ''' Meldungen returns the single IDBHandlerMeldung passed as meldungHandler.
    ''' </summary>
    Public ReadOnly Property Meldungen As SIMON.IDBHandlerMeldung Implements SIMON.IDBHandler.Meldungen
        Get
            Return _MeldungHandler
        End Get
    End Property

    Public ReadOnly Property ModBus As SIMON.IDBHandlerModBus Implements SIMON.IDBHandler.ModBus
        Get
            Return _ModBusHandler
        End Get
    End Property

    Public ReadOnly Property MQTT As SIMON.IDBHandlerMQTT Implements SIMON.IDBHandler.MQTT
        Get
            Return _MQTTHandler
        End Get
    End Property

    Public ReadOnly Property NeuralNet As SIMON.IDBHandlerNeuralNet Implements SIMON.IDBHandler.NeuralNet
        Get
            Return _NeuralNetHandler
        End Get
    End Property

    Public ReadOnly Property OPC As SIMON.IDBHandlerOPC Implements SIMON.IDBHandler.OPC
        Get
            Return _OPCHandler
        End Get
    End Property

    ''' <summary>
    ''' Queries returns the IDBCommonQueries instance from queriesHandler. Along with Tables and
    ''' Updates, it is one of three handlers whose type name does not begin with IDBHandler.
    ''' </summary>
    Public ReadOnly Property Queries As SIMON.IDBCommonQueries Implements SIMON.IDBHandler.Queries
        Get
            Return _QueriesHandler
        End Get
    End Property

    ''' <summary>
    ''' Regeln returns _RegelHandler, set from regelHandler.
    ''' </summary>
    Public ReadOnly Property Regeln As SIMON.IDBHandlerRegel Implements SIMON.IDBHandler.Regeln
        Get
            Return _RegelHandler
        End Get
    End Property

    Public ReadOnly Property S7 As SIMON.IDBHandlerS7 Implements SIMON.IDBHandler.S7
        Get
            Return _S7Handler
        End Get
    End Property

    ''' <summary>
    ''' XAMLSchemas is backed by _SchemaHandler, fed from the schemaHandler parameter. WWWSchemas
    ''' below is a separate handler, and the two are never interchanged here.
    ''' </summary>
    Public ReadOnly Property XAMLSchemas As SIMON.IDBHandlerXAMLSchema Implements SIMON.IDBHandler.XAMLSchemas
        Get
            Return _SchemaHandler
        End Get
    End Property

    Public ReadOnly Property SNMP As SIMON.IDBHandlerSNMP Implements SIMON.IDBHandler.SNMP
        Get
            Return _SNMPHandler
        End Get
    End Property

    Public ReadOnly Property Users As SIMON.IDBHandlerUser Implements SIMON.IDBHandler.Users
        Get
            Return _UserHandler
        End Get
    End Property

    Public ReadOnly Property WebsocketConnectors As SIMON.IDBHandlerWebsocketConnector Implements SIMON.IDBHandler.WebsocketConnectors
        Get
            Return _WebsocketConnectorHandler
        End Get
    End Property

    ''' <summary>
    ''' WWWSchemas returns the wWWSchemaHandler argument, independent of the XAML schema handler
    ''' above.
    ''' </summary>
    Public ReadOnly Property WWWSchemas As SIMON.IDBHandlerWWWSchema Implements SIMON.IDBHandler.WWWSchemas
        Get
            Return _WWWSchemaHandler
        End Get
    End Property

    Public ReadOnly Property XNSystem As SIMON.IDBHandlerXNSystem Implements SIMON.IDBHandler.XNSystem
        Get
            Return _XNSystemHandler
        End Get
    End Property

    ''' <summary>
    ''' Tables hands out createTableHandler, the IDBTableCreator given at construction.
    ''' </summary>
    Public ReadOnly Property Tables As SIMON.IDBTableCreator Implements SIMON.IDBHandler.Tables
        Get
            Return _CreateTableHandler
        End Get
    End Property

    ''' <summary>
    ''' Unlike the properties above, this Implements clause names IDBHandler without the SIMON
    ''' qualifier. An Implements clause can only name an interface the class implements, and the
    ''' class declares SIMON.IDBHandler, so this is the same interface reached through the import.
    ''' </summary>
    Public ReadOnly Property Updates As IDBUpdater Implements IDBHandler.Updates
        Get
            Return _UpdateHandler
        End Get
    End Property

    ''' <summary>
    ''' ApiKeys returns the second constructor argument, apiKeyHandler. It comes last in the class
    ''' but is an ordinary member of the same interface.
    ''' </summary>
    Public ReadOnly Property ApiKeys As IDBHandlerApiKeys Implements IDBHandler.ApiKeys
        Get
            Return _ApiKeyHandler
        End Get
    End Property
End Class
