Imports SIMON
Imports SiMon_Common.DependencyInjection

''' <summary>
''' Gives every database handler through one object in two forms. The plain property reads the
''' wrapper's Value, and the Lazy property hands out the wrapper itself. The constructor only
''' stores wrappers, so building this class creates no handler.
''' </summary>
Public Class LazyDBHandler
	Implements ILazyDBHandler

	''' <summary>
	''' There is one wrapper per handler, and each is set once in the constructor. The plain
	''' property and the Lazy property for a handler read this same field, so both forms refer
	''' to one wrapper.
	''' </summary>
	Private ReadOnly _ApiHandler As SimpleLazy(Of IDBHandlerAPI)
	''' <summary>
	''' Because every field is ReadOnly, only the constructor can assign it. After construction the
	''' stored wrapper never changes, so what Value later yields is up to SimpleLazy and not to this
	''' class.
	''' </summary>
	Private ReadOnly _ApiKeyHandler As SimpleLazy(Of IDBHandlerApiKeys)
	''' <summary>
	''' The field is spelled BACnet, while its properties are spelled BACNet and LazyBACNet. VB
	''' compares identifiers without regard to case, so both spellings compile, but a case-sensitive
	''' text search will find only one of them.
	''' </summary>
	Private ReadOnly _BACnetHandler As SimpleLazy(Of IDBHandlerBACNet)
	''' <summary>
	''' This class depends only on the interface type inside each wrapper. No concrete handler class
	''' is named anywhere here, so which implementation a wrapper produces is settled by whoever
	''' builds it.
	''' </summary>
	Private ReadOnly _BasicUDPHandler As SimpleLazy(Of IDBHandlerBasicUDP)
	Private ReadOnly _BeckhoffHandler As SimpleLazy(Of IDBHandlerBeckhoff)
	Private ReadOnly _BilderHandler As SimpleLazy(Of IDBHandlerBilder)
	Private ReadOnly _CMIHandler As SimpleLazy(Of IDBHandlerCMI)
	''' <summary>
	''' The field is singular, but it backs the plural Connections and LazyConnections properties.
	''' Search by the field name when tracing either property.
	''' </summary>
	Private ReadOnly _ConnectionHandler As SimpleLazy(Of IDBHandlerConnections)
	Private ReadOnly _DataKonfigsHandler As SimpleLazy(Of IDBHandlerDataKonfigs)
	Private ReadOnly _DataVisHandler As SimpleLazy(Of IDBHandlerDataVis)
	Private ReadOnly _ExportHandler As SimpleLazy(Of IDBHandlerExport)
	''' <summary>
	''' This field backs Exports and LazyExports. Its type IDBHandlerExport is singular, like the
	''' field name.
	''' </summary>
	Private ReadOnly _FilterINHandler As SimpleLazy(Of IDBHandlerFilterIN)
	''' <summary>
	''' This field backs Formeln and LazyFormeln. The same singular field and plural property
	''' pattern holds for _MacroHandler with Macros, _MailingHandler with Mailings, _MeldungHandler
	''' with Meldungen, _RegelHandler with Regeln and _UserHandler with Users.
	''' </summary>
	Private ReadOnly _FormelHandler As SimpleLazy(Of IDBHandlerFormel)
	Private ReadOnly _HistoryHandler As SimpleLazy(Of IDBHandlerHistory)
	Private ReadOnly _KNXHandler As SimpleLazy(Of IDBHandlerKNX)
	Private ReadOnly _LastgangHandler As SimpleLazy(Of IDBHandlerLastgang)
	Private ReadOnly _MacroHandler As SimpleLazy(Of IDBHandlerMacro)
	Private ReadOnly _MailingHandler As SimpleLazy(Of IDBHandlerMailing)
	Private ReadOnly _MeldungHandler As SimpleLazy(Of IDBHandlerMeldung)
	Private ReadOnly _ModBusHandler As SimpleLazy(Of IDBHandlerModBus)
	Private ReadOnly _MQTTHandler As SimpleLazy(Of IDBHandlerMQTT)
	Private ReadOnly _NeuralNetHandler As SimpleLazy(Of IDBHandlerNeuralNet)
	Private ReadOnly _OPCHandler As SimpleLazy(Of IDBHandlerOPC)
	''' <summary>
	''' The wrapped type here is IDBCommonQueries rather than an IDBHandler interface. Whatever
	''' supplies the constructor argument must therefore provide a SimpleLazy(Of IDBCommonQueries).
	''' </summary>
	Private ReadOnly _QueriesHandler As SimpleLazy(Of IDBCommonQueries)
	Private ReadOnly _RegelHandler As SimpleLazy(Of IDBHandlerRegel)
	Private ReadOnly _S7Handler As SimpleLazy(Of IDBHandlerS7)
	''' <summary>
	''' This field backs XAMLSchemas and LazyXAMLSchemas. WWWSchemas has its own field further
	''' down, so the two schema kinds must not be swapped.
	''' </summary>
	Private ReadOnly _SchemaHandler As SimpleLazy(Of IDBHandlerXAMLSchema)
	Private ReadOnly _SNMPHandler As SimpleLazy(Of IDBHandlerSNMP)
	Private ReadOnly _UserHandler As SimpleLazy(Of IDBHandlerUser)
	Private ReadOnly _WebsocketConnectorHandler As SimpleLazy(Of IDBHandlerWebsocketConnector)
	''' <summary>
	''' IDBHandlerWWWSchema and the IDBHandlerXAMLSchema of _SchemaHandler are different type
	''' arguments. The compiler will refuse to assign one wrapper to the other's field or return it
	''' from the other's property.
	''' </summary>
	Private ReadOnly _WWWSchemaHandler As SimpleLazy(Of IDBHandlerWWWSchema)
	Private ReadOnly _XNSystemHandler As SimpleLazy(Of IDBHandlerXNSystem)
	''' <summary>
	''' This field backs Tables and LazyTables, and the field below backs Updates and
	''' LazyUpdates. Their names differ from the property names.
	''' </summary>
	Private ReadOnly _CreateTableHandler As SimpleLazy(Of IDBTableCreator)
	Private ReadOnly _UpdateHandler As SimpleLazy(Of IDBUpdater)

	''' <summary>
	''' Every parameter has a distinct type, so a container can resolve each one by type alone.
	''' The order only matters for callers who construct this class by hand. Adding a handler
	''' takes several steps: a field, a parameter, an assignment, a plain property and a Lazy
	''' property, plus the matching ILazyDBHandler members.
	''' </summary>
	Public Sub New(apiHandler As SimpleLazy(Of IDBHandlerAPI), apiKeyHandler As SimpleLazy(Of IDBHandlerApiKeys), bacnetHandler As SimpleLazy(Of IDBHandlerBACNet), basicUDPHandler As SimpleLazy(Of IDBHandlerBasicUDP), beckhoffHandler As SimpleLazy(Of IDBHandlerBeckhoff), bilderHandler As SimpleLazy(Of IDBHandlerBilder), cmiHandler As SimpleLazy(Of IDBHandlerCMI), connectionHandler As SimpleLazy(Of IDBHandlerConnections), dataKonfigsHandler As SimpleLazy(Of IDBHandlerDataKonfigs), dataVisHandler As SimpleLazy(Of IDBHandlerDataVis), exportHandler As SimpleLazy(Of IDBHandlerExport), filterINHandler As SimpleLazy(Of IDBHandlerFilterIN), formelHandler As SimpleLazy(Of IDBHandlerFormel), historyHandler As SimpleLazy(Of IDBHandlerHistory), kNXHandler As SimpleLazy(Of IDBHandlerKNX), lastgangHandler As SimpleLazy(Of IDBHandlerLastgang), macroHandler As SimpleLazy(Of IDBHandlerMacro), mailingHandler As SimpleLazy(Of IDBHandlerMailing), meldungHandler As SimpleLazy(Of IDBHandlerMeldung), modBusHandler As SimpleLazy(Of IDBHandlerModBus), mqttHandler As SimpleLazy(Of IDBHandlerMQTT), neuralNetHandler As SimpleLazy(Of IDBHandlerNeuralNet), oPCHandler As SimpleLazy(Of IDBHandlerOPC), queriesHandler As SimpleLazy(Of IDBCommonQueries), regelHandler As SimpleLazy(Of IDBHandlerRegel), s7Handler As SimpleLazy(Of IDBHandlerS7), schemaHandler As SimpleLazy(Of IDBHandlerXAMLSchema), sNMPHandler As SimpleLazy(Of IDBHandlerSNMP), userHandler As SimpleLazy(Of IDBHandlerUser), websocketConnectorHandler As SimpleLazy(Of IDBHandlerWebsocketConnector), wWWSchemaHandler As SimpleLazy(Of IDBHandlerWWWSchema), xNSystemHandler As SimpleLazy(Of IDBHandlerXNSystem), createTableHandler As SimpleLazy(Of IDBTableCreator), updateHandler As SimpleLazy(Of IDBUpdater))
		' Each step only stores the argument it is given. No Value is read and no argument is
		' checked. If a wrapper argument is Nothing, it is kept as Nothing, so the plain property
		' fails later when it reads .Value, and the Lazy property hands Nothing to its caller.
		_ApiHandler = apiHandler
		_ApiKeyHandler = apiKeyHandler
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
		' Parameter spellings such as kNXHandler, oPCHandler, sNMPHandler and wWWSchemaHandler
		' differ only in case from simpler forms. VB ignores case, so only the leading underscore
		' keeps each field apart from its parameter. Drop the underscore and the line assigns the
		' parameter to itself, leaving the field Nothing.
		_KNXHandler = kNXHandler
		_LastgangHandler = lastgangHandler
		_MacroHandler = macroHandler
		_MailingHandler = mailingHandler
		_MeldungHandler = meldungHandler
		_ModBusHandler = modBusHandler
		_MQTTHandler = mqttHandler
		_NeuralNetHandler = neuralNetHandler
		_OPCHandler = oPCHandler
		' The assignments follow the parameter order, but that order has no effect. No assignment
		' reads another field, so any order gives the same result.
		_QueriesHandler = queriesHandler
		_RegelHandler = regelHandler
		_S7Handler = s7Handler
		_SchemaHandler = schemaHandler
		_SNMPHandler = sNMPHandler
		_UserHandler = userHandler
		_WebsocketConnectorHandler = websocketConnectorHandler
		_WWWSchemaHandler = wWWSchemaHandler
		_XNSystemHandler = xNSystemHandler
		' A new handler's assignment belongs with these. A field that is declared but never
		' assigned here stays Nothing, and nothing flags it until one of its properties is used.
		_CreateTableHandler = createTableHandler
		_UpdateHandler = updateHandler
	End Sub

	''' <summary>
	''' The plain properties read Value on every call. This is where a handler is first created,
	''' not when LazyDBHandler is built. Any code that only needs to pass a handler along should
	''' use the Lazy form instead.
	''' </summary>
	Public ReadOnly Property API As IDBHandlerAPI Implements ILazyDBHandler.API
		Get
			' No result is kept in this class. Whether two reads of API return the same handler
			' instance is decided entirely by SimpleLazy.
			Return _ApiHandler.Value
		End Get
	End Property

	''' <summary>
	''' The property is plural, while the field it reads, _ApiKeyHandler, is singular.
	''' </summary>
	Public ReadOnly Property ApiKeys As IDBHandlerApiKeys Implements ILazyDBHandler.ApiKeys
		Get
			Return _ApiKeyHandler.Value
		End Get
	End Property
	''' <summary>
	''' Although the casing differs, this reads the field declared as _BACnetHandler. That is the
	''' same wrapper LazyBACNet returns.
	''' </summary>
	Public ReadOnly Property BACNet As IDBHandlerBACNet Implements ILazyDBHandler.BACNet
		Get
			Return _BACnetHandler.Value
		End Get
	End Property

	Public ReadOnly Property BasicUDP As IDBHandlerBasicUDP Implements ILazyDBHandler.BasicUDP
		Get
			Return _BasicUDPHandler.Value
		End Get
	End Property

	Public ReadOnly Property Beckhoff As IDBHandlerBeckhoff Implements ILazyDBHandler.Beckhoff
		Get
			' Any code placed after this Return would never run, so checks or logging for this
			' getter must come before it.
			Return _BeckhoffHandler.Value

		End Get
	End Property

	Public ReadOnly Property Bilder As IDBHandlerBilder Implements ILazyDBHandler.Bilder
		Get
			Return _BilderHandler.Value
		End Get
	End Property

	Public ReadOnly Property CMI As IDBHandlerCMI Implements ILazyDBHandler.CMI
		Get
			Return _CMIHandler.Value
		End Get
	End Property

	''' <summary>
	''' Connections reads _ConnectionHandler. Renaming that field means changing both this getter
	''' and LazyConnections.
	''' </summary>
	Public ReadOnly Property Connections As IDBHandlerConnections Implements ILazyDBHandler.Connections
		Get
			Return _ConnectionHandler.Value
		End Get
	End Property

	''' <summary>
	''' Each Implements clause binds the property to the interface member named after the dot. The
	''' property's own name can change without affecting callers that go through ILazyDBHandler, as
	''' long as that clause keeps naming an existing member.
	''' </summary>
	Public ReadOnly Property DataKonfigs As IDBHandlerDataKonfigs Implements ILazyDBHandler.DataKonfigs
		Get
			Return _DataKonfigsHandler.Value
		End Get
	End Property

	Public ReadOnly Property DataVis As IDBHandlerDataVis Implements ILazyDBHandler.DataVis
		Get
			Return _DataVisHandler.Value
		End Get
	End Property

	''' <summary>
	''' The property is named Exports (plural) but reads _ExportHandler.
	''' </summary>
	Public ReadOnly Property Exports As IDBHandlerExport Implements ILazyDBHandler.Exports
		Get
			Return _ExportHandler.Value
		End Get
	End Property

	Public ReadOnly Property FilterIN As IDBHandlerFilterIN Implements ILazyDBHandler.FilterIN
		Get
			Return _FilterINHandler.Value
		End Get
	End Property

	''' <summary>
	''' This getter reads _FormelHandler. The German plural in the property name does not match the
	''' singular field.
	''' </summary>
	Public ReadOnly Property Formeln As IDBHandlerFormel Implements ILazyDBHandler.Formeln
		Get
			Return _FormelHandler.Value
		End Get
	End Property

	Public ReadOnly Property History As IDBHandlerHistory Implements ILazyDBHandler.History
		Get
			Return _HistoryHandler.Value
		End Get
	End Property

	Public ReadOnly Property KNX As IDBHandlerKNX Implements ILazyDBHandler.KNX
		Get
			Return _KNXHandler.Value
		End Get
	End Property

	Public ReadOnly Property Lastgang As IDBHandlerLastgang Implements ILazyDBHandler.Lastgang
		Get
			Return _LastgangHandler.Value
		End Get
	End Property

	Public ReadOnly Property Macros As IDBHandlerMacro Implements ILazyDBHandler.Macros
		Get
			Return _MacroHandler.Value
		End Get
	End Property

	Public ReadOnly Property Mailings As IDBHandlerMailing Implements ILazyDBHandler.Mailings
		Get
			Return _MailingHandler.Value
		End Get
	End Property

	Public ReadOnly Property Meldungen As IDBHandlerMeldung Implements ILazyDBHandler.Meldungen
		Get
			Return _MeldungHandler.Value
		End Get
	End Property

	Public ReadOnly Property ModBus As IDBHandlerModBus Implements ILazyDBHandler.ModBus
		Get
			Return _ModBusHandler.Value
		End Get
	End Property

	Public ReadOnly Property MQTT As IDBHandlerMQTT Implements ILazyDBHandler.MQTT
		Get
			Return _MQTTHandler.Value
		End Get
	End Property

	Public ReadOnly Property NeuralNet As IDBHandlerNeuralNet Implements ILazyDBHandler.NeuralNet
		Get
			Return _NeuralNetHandler.Value
		End Get
	End Property

	Public ReadOnly Property OPC As IDBHandlerOPC Implements ILazyDBHandler.OPC
		Get
			' Every plain getter has the same shape. It returns the result of Value directly and
			' adds no conversion, check or caching on top.
			Return _OPCHandler.Value
		End Get
	End Property

	''' <summary>
	''' Queries is typed IDBCommonQueries rather than an IDBHandler interface. LazyQueries below
	''' returns the same wrapper.
	''' </summary>
	Public ReadOnly Property Queries As IDBCommonQueries Implements ILazyDBHandler.Queries
		Get
			Return _QueriesHandler.Value
		End Get
	End Property

	Public ReadOnly Property Regeln As IDBHandlerRegel Implements ILazyDBHandler.Regeln
		Get
			Return _RegelHandler.Value
		End Get
	End Property

	Public ReadOnly Property S7 As IDBHandlerS7 Implements ILazyDBHandler.S7
		Get
			Return _S7Handler.Value
		End Get
	End Property

	''' <summary>
	''' This reads _SchemaHandler, not _WWWSchemaHandler.
	''' </summary>
	Public ReadOnly Property XAMLSchemas As IDBHandlerXAMLSchema Implements ILazyDBHandler.XAMLSchemas
		Get
			' XAMLSchemas and WWWSchemas have different return types. Code that asks for one
			' cannot be handed the other by mistake without a compile error.
			Return _SchemaHandler.Value
		End Get
	End Property

	Public ReadOnly Property SNMP As IDBHandlerSNMP Implements ILazyDBHandler.SNMP
		Get
			Return _SNMPHandler.Value
		End Get
	End Property

	Public ReadOnly Property Users As IDBHandlerUser Implements ILazyDBHandler.Users
		Get
			' Users reads the singular _UserHandler, and LazyUsers returns that same field.
			Return _UserHandler.Value
		End Get
	End Property

	Public ReadOnly Property WebsocketConnectors As IDBHandlerWebsocketConnector Implements ILazyDBHandler.WebsocketConnectors
		Get
			Return _WebsocketConnectorHandler.Value
		End Get
	End Property

	Public ReadOnly Property WWWSchemas As IDBHandlerWWWSchema Implements ILazyDBHandler.WWWSchemas
		Get
			Return _WWWSchemaHandler.Value
		End Get
	End Property

	Public ReadOnly Property XNSystem As IDBHandlerXNSystem Implements ILazyDBHandler.XNSystem
		Get
			Return _XNSystemHandler.Value
		End Get
	End Property

	''' <summary>
	''' This reads _CreateTableHandler.
	''' </summary>
	Public ReadOnly Property Tables As IDBTableCreator Implements ILazyDBHandler.Tables
		Get
			Return _CreateTableHandler.Value
		End Get
	End Property

	Public ReadOnly Property Updates As IDBUpdater Implements ILazyDBHandler.Updates
		Get
			' This reads _UpdateHandler, so renaming that field means changing both Updates and
			' LazyUpdates.
			Return _UpdateHandler.Value
		End Get
	End Property
	''' <summary>
	''' The Lazy properties return the wrapper without touching Value. A caller can therefore
	''' hold it or pass it on and defer creating the handler until it is really needed.
	''' </summary>
	Public ReadOnly Property LazyTables As SimpleLazy(Of IDBTableCreator) Implements ILazyDBHandler.LazyTables
		Get
			' The Lazy list starts with Tables, Updates, Queries and Connections and then runs
			' mostly alphabetically. That order differs from the fields and the constructor, so
			' match members by name, not by position.
			Return _CreateTableHandler
		End Get
	End Property

	Public ReadOnly Property LazyUpdates As SimpleLazy(Of IDBUpdater) Implements ILazyDBHandler.LazyUpdates
		Get
			Return _UpdateHandler
		End Get
	End Property

	Public ReadOnly Property LazyQueries As SimpleLazy(Of IDBCommonQueries) Implements ILazyDBHandler.LazyQueries
		Get
			' A caller that holds this wrapper and reads Value later gets whatever SimpleLazy
			' yields at that time. The result is not a handler fixed at the moment LazyQueries was
			' read.
			Return _QueriesHandler
		End Get
	End Property

	Public ReadOnly Property LazyConnections As SimpleLazy(Of IDBHandlerConnections) Implements ILazyDBHandler.LazyConnections
		Get
			Return _ConnectionHandler
		End Get
	End Property

	Public ReadOnly Property LazyAPI As SimpleLazy(Of IDBHandlerAPI) Implements ILazyDBHandler.LazyAPI
		Get
			' Because the wrapper itself is returned, the caller can read Value on its own. This
			' class takes no part in that later read.
			Return _ApiHandler
		End Get
	End Property

	Public ReadOnly Property LazyBACNet As SimpleLazy(Of IDBHandlerBACNet) Implements ILazyDBHandler.LazyBACNet
		Get
			Return _BACnetHandler
		End Get
	End Property

	Public ReadOnly Property LazyBasicUDP As SimpleLazy(Of IDBHandlerBasicUDP) Implements ILazyDBHandler.LazyBasicUDP
		Get
			Return _BasicUDPHandler
		End Get
	End Property

	Public ReadOnly Property LazyBeckhoff As SimpleLazy(Of IDBHandlerBeckhoff) Implements ILazyDBHandler.LazyBeckhoff
		Get
			' If Nothing was passed to the constructor for this wrapper, Nothing is returned here.
			' The caller, not this class, then meets the failure when it reads .Value.
			Return _BeckhoffHandler
		End Get
	End Property

	Public ReadOnly Property LazyBilder As SimpleLazy(Of IDBHandlerBilder) Implements ILazyDBHandler.LazyBilder
		Get
			Return _BilderHandler
		End Get
	End Property

	Public ReadOnly Property LazyCMI As SimpleLazy(Of IDBHandlerCMI) Implements ILazyDBHandler.LazyCMI
		Get
			Return _CMIHandler
		End Get
	End Property

	Public ReadOnly Property LazyDataKonfigs As SimpleLazy(Of IDBHandlerDataKonfigs) Implements ILazyDBHandler.LazyDataKonfigs
		Get
			Return _DataKonfigsHandler
		End Get
	End Property

	Public ReadOnly Property LazyDataVis As SimpleLazy(Of IDBHandlerDataVis) Implements ILazyDBHandler.LazyDataVis
		Get
			Return _DataVisHandler
		End Get
	End Property

	Public ReadOnly Property LazyExports As SimpleLazy(Of IDBHandlerExport) Implements ILazyDBHandler.LazyExports
		Get
			Return _ExportHandler
		End Get
	End Property

	Public ReadOnly Property LazyFilterIN As SimpleLazy(Of IDBHandlerFilterIN) Implements ILazyDBHandler.LazyFilterIN
		Get
			Return _FilterINHandler
		End Get
	End Property

	Public ReadOnly Property LazyFormeln As SimpleLazy(Of IDBHandlerFormel) Implements ILazyDBHandler.LazyFormeln
		Get
			Return _FormelHandler
		End Get
	End Property

	Public ReadOnly Property LazyHistory As SimpleLazy(Of IDBHandlerHistory) Implements ILazyDBHandler.LazyHistory
		Get
			Return _HistoryHandler
		End Get
	End Property

	Public ReadOnly Property LazyKNX As SimpleLazy(Of IDBHandlerKNX) Implements ILazyDBHandler.LazyKNX
		Get
			' Each Lazy getter returns its field unchanged on every call. Repeated calls therefore
			' give the same wrapper that the constructor stored.
			Return _KNXHandler
		End Get
	End Property

	Public ReadOnly Property LazyLastgang As SimpleLazy(Of IDBHandlerLastgang) Implements ILazyDBHandler.LazyLastgang
		Get
			Return _LastgangHandler
		End Get
	End Property

	Public ReadOnly Property LazyMacros As SimpleLazy(Of IDBHandlerMacro) Implements ILazyDBHandler.LazyMacros
		Get
			Return _MacroHandler
		End Get
	End Property

	Public ReadOnly Property LazyMailings As SimpleLazy(Of IDBHandlerMailing) Implements ILazyDBHandler.LazyMailings
		Get
			Return _MailingHandler
		End Get
	End Property

	Public ReadOnly Property LazyMeldungen As SimpleLazy(Of IDBHandlerMeldung) Implements ILazyDBHandler.LazyMeldungen
		Get
			Return _MeldungHandler
		End Get
	End Property

	Public ReadOnly Property LazyModBus As SimpleLazy(Of IDBHandlerModBus) Implements ILazyDBHandler.LazyModBus
		Get
			Return _ModBusHandler
		End Get
	End Property

	Public ReadOnly Property LazyNeuralNet As SimpleLazy(Of IDBHandlerNeuralNet) Implements ILazyDBHandler.LazyNeuralNet
		Get
			Return _NeuralNetHandler
		End Get
	End Property

	Public ReadOnly Property LazyOPC As SimpleLazy(Of IDBHandlerOPC) Implements ILazyDBHandler.LazyOPC
		Get
			Return _OPCHandler
		End Get
	End Property

	Public ReadOnly Property LazyRegeln As SimpleLazy(Of IDBHandlerRegel) Implements ILazyDBHandler.LazyRegeln
		Get
			Return _RegelHandler
		End Get
	End Property

	Public ReadOnly Property LazyS7 As SimpleLazy(Of IDBHandlerS7) Implements ILazyDBHandler.LazyS7
		Get
			' Holding this wrapper instead of calling S7 lets a caller decide whether Value is
			' ever read at all.
			Return _S7Handler
		End Get
	End Property

	Public ReadOnly Property LazySNMP As SimpleLazy(Of IDBHandlerSNMP) Implements ILazyDBHandler.LazySNMP
		Get
			Return _SNMPHandler
		End Get
	End Property

	Public ReadOnly Property LazyUsers As SimpleLazy(Of IDBHandlerUser) Implements ILazyDBHandler.LazyUsers
		Get
			Return _UserHandler
		End Get
	End Property

	Public ReadOnly Property LazyWebsocketConnectors As SimpleLazy(Of IDBHandlerWebsocketConnector) Implements ILazyDBHandler.LazyWebsocketConnectors
		Get
			Return _WebsocketConnectorHandler
		End Get
	End Property

	Public ReadOnly Property LazyWWWSchemas As SimpleLazy(Of IDBHandlerWWWSchema) Implements ILazyDBHandler.LazyWWWSchemas
		Get
			' This returns _WWWSchemaHandler, typed IDBHandlerWWWSchema. The compiler will not let
			' it stand in for the XAML wrapper returned just below, so the two schema kinds stay
			' apart.
			Return _WWWSchemaHandler
		End Get
	End Property

	''' <summary>
	''' This returns _SchemaHandler, the same wrapper that XAMLSchemas reads.
	''' </summary>
	Public ReadOnly Property LazyXAMLSchemas As SimpleLazy(Of IDBHandlerXAMLSchema) Implements ILazyDBHandler.LazyXAMLSchemas
		Get
			Return _SchemaHandler
		End Get
	End Property

	Public ReadOnly Property LazyXNSystem As SimpleLazy(Of IDBHandlerXNSystem) Implements ILazyDBHandler.LazyXNSystem
		Get
			' A Lazy property whose Implements target names no member of ILazyDBHandler fails to
			' compile. A new handler's Lazy member and its interface declaration must therefore be
			' added together.
			Return _XNSystemHandler
		End Get
	End Property

End Class
