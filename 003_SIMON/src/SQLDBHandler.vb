''' <summary>
''' Every facet returns the same SQLDBHandlingBase instance through a different interface. Any state
''' changed through one facet is therefore visible through all the others.
''' </summary>
Public Class SQLDBHandler
    Implements IDBHandler

    ''' <summary>
    ''' Friend so that code in this assembly can use the full base type without going through a
    ''' facet interface.
    ''' </summary>
    Friend ReadOnly Property SqlDbHandlingInstance As SQLDBHandlingBase

    ''' <summary>
    ''' The instance must implement every interface returned by the properties below, because each
    ''' getter returns it directly as that interface.
    ''' </summary>
    Sub New(sqlDbHandlingInstance As SQLDBHandlingBase)
        ' The property has no setter, so this constructor is the only place the instance is
        ' assigned, and every facet below keeps returning this one reference for the handler's
        ' whole lifetime. A Nothing argument is not rejected here; each getter would then return
        ' Nothing, and the failure would show up only at the caller's first member access on a
        ' facet.
        Me.SqlDbHandlingInstance = sqlDbHandlingInstance
    End Sub

    Public ReadOnly Property Tables As IDBTableCreator Implements IDBHandler.Tables
        Get
            ' No wrapper or copy is built. The getter only converts the stored reference to the
            ' interface type on each read, so repeated reads cost almost nothing and always yield
            ' the identical object.
            Return SqlDbHandlingInstance
        End Get
    End Property

    ''' <summary>
    ''' Updates is the same object as Tables, so table creation and the update chain act on the same
    ''' instance.
    ''' </summary>
    Public ReadOnly Property Updates As IDBUpdater Implements IDBHandler.Updates
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    ''' <summary>
    ''' Because Queries reads the same field as Tables, an expression such as handler.Queries Is
    ''' handler.Tables evaluates to True. A reference taken from either facet stays usable for as
    ''' long as the handler exists.
    ''' </summary>
    Public ReadOnly Property Queries As IDBCommonQueries Implements IDBHandler.Queries
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    ''' <summary>
    ''' Any connection state held by the instance is shared with every other facet, because no facet
    ''' keeps its own copy. Code working through Connections and code working through, for example,
    ''' MQTT or OPC act on one and the same object.
    ''' </summary>
    Public ReadOnly Property Connections As IDBHandlerConnections Implements IDBHandler.Connections
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    ''' <summary>
    ''' A reference obtained through API can be converted with DirectCast to any other facet
    ''' interface listed in this class, since it is the same underlying object.
    ''' </summary>
    Public ReadOnly Property API As IDBHandlerAPI Implements IDBHandler.API
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property ApiKeys As IDBHandlerApiKeys Implements IDBHandler.ApiKeys
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property BACNet As IDBHandlerBACNet Implements IDBHandler.BACNet
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property BasicUDP As IDBHandlerBasicUDP Implements IDBHandler.BasicUDP
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property Beckhoff As IDBHandlerBeckhoff Implements IDBHandler.Beckhoff
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property Bilder As IDBHandlerBilder Implements IDBHandler.Bilder
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property CMI As IDBHandlerCMI Implements IDBHandler.CMI
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property DataKonfigs As IDBHandlerDataKonfigs Implements IDBHandler.DataKonfigs
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property DataVis As IDBHandlerDataVis Implements IDBHandler.DataVis
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    ''' <summary>
    ''' Exports, like the neighbouring facets, only narrows which members the compiler lets a caller
    ''' reach. At run time the caller still holds the complete SQLDBHandlingBase object.
    ''' </summary>
    Public ReadOnly Property Exports As IDBHandlerExport Implements IDBHandler.Exports
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property FilterIN As IDBHandlerFilterIN Implements IDBHandler.FilterIN
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property Formeln As IDBHandlerFormel Implements IDBHandler.Formeln
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property History As IDBHandlerHistory Implements IDBHandler.History
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property KNX As IDBHandlerKNX Implements IDBHandler.KNX
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property Lastgang As IDBHandlerLastgang Implements IDBHandler.Lastgang
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property Macros As IDBHandlerMacro Implements IDBHandler.Macros
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property Mailings As IDBHandlerMailing Implements IDBHandler.Mailings
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property Meldungen As IDBHandlerMeldung Implements IDBHandler.Meldungen
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property ModBus As IDBHandlerModBus Implements IDBHandler.ModBus
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    ''' <summary>
    ''' Reading MQTT twice, or reading MQTT and then ModBus, returns the same reference each time.
    ''' Callers that compare facets by reference or use them as dictionary keys will therefore see
    ''' them as one entry.
    ''' </summary>
    Public ReadOnly Property MQTT As IDBHandlerMQTT Implements IDBHandler.MQTT
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property NeuralNet As IDBHandlerNeuralNet Implements IDBHandler.NeuralNet
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property OPC As IDBHandlerOPC Implements IDBHandler.OPC
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property Regeln As IDBHandlerRegel Implements IDBHandler.Regeln
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property S7 As IDBHandlerS7 Implements IDBHandler.S7
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property SNMP As IDBHandlerSNMP Implements IDBHandler.SNMP
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    ''' <summary>
    ''' Users follows the same single-line pattern as every other getter here: it returns
    ''' SqlDbHandlingInstance unchanged, with no checks or side effects.
    ''' </summary>
    Public ReadOnly Property Users As IDBHandlerUser Implements IDBHandler.Users
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property WebsocketConnectors As IDBHandlerWebsocketConnector Implements IDBHandler.WebsocketConnectors
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property WWWSchemas As IDBHandlerWWWSchema Implements IDBHandler.WWWSchemas
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property XAMLSchemas As IDBHandlerXAMLSchema Implements IDBHandler.XAMLSchemas
        Get
            Return SqlDbHandlingInstance
        End Get
    End Property

    Public ReadOnly Property XNSystem As IDBHandlerXNSystem Implements IDBHandler.XNSystem
        Get
            ' Each facet is one property of this shape, pairing an IDBHandler member with a return
            ' of SqlDbHandlingInstance. A new facet therefore needs three things: a matching
            ' member on IDBHandler, the interface on the base type, and a property like this one.
            Return SqlDbHandlingInstance
        End Get
    End Property

End Class
