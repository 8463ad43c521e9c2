Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent
Imports SiMon_Classes.CSharp
Imports CryptoLib.AES
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Microsoft.Extensions.Configuration


Partial Public MustInherit Class clsCacheBase
    Inherits CommunityToolkit.Mvvm.ComponentModel.ObservableObject

    ''' <summary>
    ''' CommonApplicationData differs per platform, so the path is built at construction, with
    ''' simon\simonimages added under it. Nothing here creates the folder.
    ''' </summary>
    Public ImagePath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData).ToString, "simon", "simonimages")
    Private _LastCompiledMacroCodeLines As New System.Collections.Generic.List(Of String)
    Public _MyInstName As String = ""

    Public xNetValueStorageLock As New Object
    ''' <summary>
    ''' Dictionary is not thread-safe, so every read and write of xNetValueStorage must hold
    ''' xNetValueStorageLock.
    ''' </summary>
    Public xNetValueStorage As New Dictionary(Of String, Object)

    ''' <summary>
    ''' The ReadOnly reference never changes, so bindings to HostLogs stay valid.
    ''' ObservableCollection is not thread-safe, so writers on several threads need _HostLogLock.
    ''' </summary>
    Public ReadOnly HostLogs As New System.Collections.ObjectModel.ObservableCollection(Of clsHostLogMessage)
    ''' <summary>
    ''' This is a public field, so callers may change the 2500 at runtime.
    ''' </summary>
    Public HostLogLimit As Integer = 2500
    Protected ReadOnly _HostLogLock As New Object

    ''' <summary>
    ''' BackgroundLogs follows the same rule as HostLogs: the reference is fixed, and concurrent
    ''' writers take _BackgroundLogsLock.
    ''' </summary>
    Public ReadOnly BackgroundLogs As New System.Collections.ObjectModel.ObservableCollection(Of clsDateString)
    ''' <summary>
    ''' This is a public field with a default of 1000 entries, and it can be changed at runtime.
    ''' </summary>
    Public BackgroundLogLimit As Integer = 1000
    Protected ReadOnly _BackgroundLogsLock As New Object

    ''' <summary>
    ''' Each instance gets "SiMon" plus a new Guid in its default format, 36 characters, giving 41
    ''' characters in all. Two caches in one process therefore never share a name, and the name
    ''' changes on every start.
    ''' </summary>
    Public _UDPInstName As String = "SiMon" & System.Guid.NewGuid().ToString

    Public Shared ReadOnly AdminUser As System.Security.SecureString = SecureStrings.ConvertToSecureString("xNet")
    Public Shared ReadOnly AdminPass As System.Security.SecureString = SecureStrings.ConvertToSecureString("<ADMIN_PASSWORD>")
    Public Shared ReadOnly AdminPassWON As System.Security.SecureString = SecureStrings.ConvertToSecureString("<ADMIN_PASSWORD_WON>")
    Public Shared ReadOnly AES_Pass As System.Security.SecureString = SecureStrings.ConvertToSecureString("<AES_PASSWORD>")
    Public Shared ReadOnly AES_Salt As System.Security.SecureString = SecureStrings.ConvertToSecureString("<AES_SALT>")

    ''' <summary>
    ''' Die Standard-Version, die implizierte Versions wird '1.0.0.0' genommen
    ''' </summary>
    ''' <returns></returns>
    Public Shared Property DefaultHostVersion As System.Version = New System.Version(1, 0, 0, 0)

    ''' <summary>
    ''' Hostcache 
    ''' Benutzer
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedUser As New System.Collections.ObjectModel.ObservableCollection(Of clsUser)

    ''' <summary>
    ''' XAML-Schema's sind im Adminstrations-Bereich des Hosts bzw. im Web-Editor sicht-/bearbeitbar
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedSchemaXAML As New System.Collections.ObjectModel.ObservableCollection(Of clsSchemaXAML)

    ''' <summary>
    ''' HTML-Schema
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedSchemaHTML As New System.Collections.ObjectModel.ObservableCollection(Of clsWWWSchema)

    ''' <summary>
    ''' Regeln
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedRegeln As New System.Collections.ObjectModel.ObservableCollection(Of clsRegel)

    ''' <summary>
    ''' Formeln
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedFormeln As New System.Collections.ObjectModel.ObservableCollection(Of clsFormel)

    ''' <summary>
    ''' Meldungen
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedMeldungen As New System.Collections.ObjectModel.ObservableCollection(Of clsMeldung)

    ''' <summary>
    ''' Eingangsfilter
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedFilterIN As New System.Collections.ObjectModel.ObservableCollection(Of clsFilterIN)

    ''' <summary>
    ''' Email-Clients
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedMailClients As New System.Collections.ObjectModel.ObservableCollection(Of clsMail)

    ''' <summary>
    ''' MacroVorlagen
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedMacroVorlagen As New System.Collections.ObjectModel.ObservableCollection(Of clsMacroVorlage)

    ''' <summary>
    ''' Macros
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedMacros As New System.Collections.ObjectModel.ObservableCollection(Of clsMacro)

    ''' <summary>
    ''' Exports
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedExports As New System.Collections.ObjectModel.ObservableCollection(Of clsExport)

    ''' <summary>
    ''' Liste der aktiven SiMon-Instanzen
    ''' </summary>
    ''' <returns></returns>
    Public Property SiMonUDPList As New System.Collections.ObjectModel.ObservableCollection(Of clsSiMonInstanz)

    ''' <summary>
    ''' Hostcache 
    ''' Datenkollektion als ObservableCollection
    ''' Datenkollektionen sind Teildatenmengen, die für eine Kollektion zusammengefasst sind. Es sind nicht alle Datenkollektionen geladen, sondern nur die von der UI benötigten Teildatenmengen
    ''' </summary>
    ''' <returns></returns>
    Public Property NewDKCacheDictionary As New clsObservableConcurrentDictionary(Of String, clsDataKonfig)

    ''' <summary>
    ''' HostCache
    ''' Datenkollektion als ConcurrentDictionary
    ''' </summary>
    ''' <returns></returns>
    Public Property NewDKCacheDictionaryX As ConcurrentDictionary(Of String, clsDataKonfig) = New ConcurrentDictionary(Of String, clsDataKonfig)

    ''' <summary>
    ''' HostCahe
    ''' Cache für konvertierte XAML-Dateien
    ''' </summary>
    ''' <returns></returns>
    Public Property ConvertedXamlsCacheDictionary As ConcurrentDictionary(Of String, String) = New ConcurrentDictionary(Of String, String)

    ''' <summary>
    ''' HostCache
    ''' Systemdaten beziehen sich immer auf ein Quell- oder Zielsystem
    ''' Sie dienen dem Aufbau der MasterLiveData
    ''' ConvertXMLtoXNSystem ist die Funktion, die zur Komvertierung von XML-Systemeinträgen in XNSystemeinträge verwendet wird
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedXNSystem As New System.Collections.ObjectModel.ObservableCollection(Of clsXNSystem)

    ''' <summary>
    ''' HostCache
    ''' Liste der Verlaufshistorien von Systemdaten
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedXNSystemHistory As New System.Collections.ObjectModel.ObservableCollection(Of clsXNSystemHistory)

    ''' <summary>
    ''' HostCache
    ''' Liste der realen Datenobjekte
    ''' Daten, die von bereits von Systeme anderweitig bereitgestellt werden
    ''' Mögliche Überschneidung mit IO-Daten (Sender/Empfänger)
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedBasicUDP As New System.Collections.ObjectModel.ObservableCollection(Of clsBasicUDP)

    ''' <summary>
    ''' HostCache
    ''' Liste der Bilder/Fotos/Bigdata
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedImages As New System.Collections.ObjectModel.ObservableCollection(Of clsBilder)

    ''' <summary>
    ''' Liste der Push-Ids
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedPushIds As New System.Collections.ObjectModel.ObservableCollection(Of String)

    ''' <summary>
    ''' HostCache
    ''' Liste der Converter-Konfigurationen
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedNeuralNetConfig As New System.Collections.ObjectModel.ObservableCollection(Of clsConfigNeuralNet)

    ''' <summary>
    ''' HostCache
    ''' Liste der S7-Konfigurationen
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedS7Config As New System.Collections.ObjectModel.ObservableCollection(Of clsConfigS7Base)

    ''' <summary>
    ''' HostCache
    ''' Liste der Hosts mit aktiven NeuralNet-Handlern
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedHostWebsocketConnectors As New System.Collections.ObjectModel.ObservableCollection(Of clsHostWebsocketConnector)

    ''' <summary>
    ''' Liste der aktivierten Callback-Handler
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedCallBacks As New ConcurrentDictionary(Of String, clsCallBackHandler)

    'Kollektionen der KonfigNetzwerk-Kollektoren
    Public Property ConfigUDPCMIRead_Collect As New System.Collections.ObjectModel.ObservableCollection(Of clsConfigUDPCMI)

    ''' <summary>
    ''' Write targets use the same clsConfigUDPCMI type as the read list above and are filled from
    ''' the configudpwrite key.
    ''' </summary>
    Public Property ConfigUDPCMIWrite_Collect As New System.Collections.ObjectModel.ObservableCollection(Of clsConfigUDPCMI)

    ''' <summary>
    ''' The CGI settings are split into a network list (configcginet) and a data list
    ''' (configcgidata).
    ''' </summary>
    Public Property ConfigCGIRead_Collect_Net As New System.Collections.ObjectModel.ObservableCollection(Of clsConfigCMICGINET)

    Public Property ConfigCGIRead_Collect_Data As New System.Collections.ObjectModel.ObservableCollection(Of clsConfigCMICGIDATA)

    Public Property ConfigNModBusMaster_Collect As New System.Collections.ObjectModel.ObservableCollection(Of clsConfigNModBusMaster)

    Public Property ConfigNModBusSlave_Collect As New System.Collections.ObjectModel.ObservableCollection(Of clsConfigNModBusSlave)

    Public Property ConfigSNMPManager_Collect As New System.Collections.ObjectModel.ObservableCollection(Of clsConfigSNMPManager)

    Public Property ConfigOPCClient_Collect As New System.Collections.ObjectModel.ObservableCollection(Of clsConfigOPCClient)

    Public Property ConfigKNXNet_Collect As New System.Collections.ObjectModel.ObservableCollection(Of clsConfigKNXNet)

    Public Property ConfigKNXDataR_Collect As New System.Collections.ObjectModel.ObservableCollection(Of clsConfigKNXData)

    ''' <summary>
    ''' This shares clsConfigKNXData with ConfigKNXDataR_Collect and is filled from configknxw.
    ''' </summary>
    Public Property ConfigKNXDataW_Collect As New System.Collections.ObjectModel.ObservableCollection(Of clsConfigKNXData)

    Public Property ConfigBeckhoff_Collect As New System.Collections.ObjectModel.ObservableCollection(Of clsConfigBeckhoffNet)

    Public Property ConfigMQTT_Collect As New System.Collections.ObjectModel.ObservableCollection(Of clsConfigMQTTBroker)

    ''' <summary>
    ''' The BACnet transport, property and server property lists are filled from configbacnett,
    ''' configbacnetp and configbacnetserverp.
    ''' </summary>
    Public Property ConfigBACnetTransport_Collect As New System.Collections.ObjectModel.ObservableCollection(Of clsBACnetTransport)

    Public Property ConfigBACnetProperty_Collect As New System.Collections.ObjectModel.ObservableCollection(Of clsBACnetProperty)

    Public Property ConfigBACnetServerProperty_Collect As New System.Collections.ObjectModel.ObservableCollection(Of clsBACnetServerProperty)

    ''' <summary>
    ''' API classes and API methods are separate lists, filled from configapiclasses and
    ''' configapimethods.
    ''' </summary>
    Public Property ConfigApiClass_Collect As New System.Collections.ObjectModel.ObservableCollection(Of clsConfigApiClass)

    Public Property ConfigApiMethod_Collect As New System.Collections.ObjectModel.ObservableCollection(Of clsConfigApiMethod)

    ''' <summary>
    ''' Liste der ApiKeys
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedApiKeys As New System.Collections.ObjectModel.ObservableCollection(Of clsApiKey)

    ''' <summary>
    ''' Die Methode füllt den Cache aus einem Websocket-Kollektions-Objekt vom Typ Jobject
    ''' </summary>
    ''' <param name="Cache"></param>
    ''' <param name="data"></param>
    ''' <param name="logger"></param>
    Public Shared Sub FillCacheFromWebsocket(ByVal Cache As clsCacheBase, ByVal data As JObject, Optional ByVal logger As ILogger = Nothing)

        'Liste der Datenkollektionen
        'Überprüfe alle Schlüssel in data auf das Vorhandensein der Kollektion und füge die neuen Daten in die Kollektion ein
        'Vorhandene Datenkollektionen werden aktualisert => Fire Even OnDKPropertyChanged
        Dim dks = Cache.GetDKCacheDictionaries
        ' There is no Try block here, so if any update throws, the collections already processed
        ' keep their new data and every later one stays as it was. Cache is used first on the line
        ' above, so a Nothing Cache fails before anything changes.
        UpdateCollectionsIfKeyExists(dks, data, "datenpunkte", logger)

        'Dem Cache müssen alle Kollektionseinträge hinzugefügt werden, so dass sie verfügbar sind

        'XAML-Schemata
        UpdateCollectionIfKeyExists(Of clsSchemaXAML)(Cache.CachedSchemaXAML, data, "schemaxaml", logger)
        'Bilder
        UpdateCollectionIfKeyExists(Of clsBilder)(Cache.CachedImages, data, "bilder", logger)
        'Regeln
        UpdateCollectionIfKeyExists(Of clsRegel)(Cache.CachedRegeln, data, "regeln", logger)
        'Meldungen
        UpdateCollectionIfKeyExists(Of clsMeldung)(Cache.CachedMeldungen, data, "meldungen", logger)
        'Formeln
        UpdateCollectionIfKeyExists(Of clsFormel)(Cache.CachedFormeln, data, "formeln", logger)
        'Benutzer
        UpdateCollectionIfKeyExists(Of clsUser)(Cache.CachedUser, data, "benutzer", logger)
        'Exports
        UpdateCollectionIfKeyExists(Of clsExport)(Cache.CachedExports, data, "exports", logger)
        'Macros
        UpdateCollectionIfKeyExists(Of clsMacro)(Cache.CachedMacros, data, "macros", logger)
        'Macrovorlagen
        UpdateCollectionIfKeyExists(Of clsMacroVorlage)(Cache.CachedMacroVorlagen, data, "macrovorlagen", logger)
        'Email-Clients
        UpdateCollectionIfKeyExists(Of clsMail)(Cache.CachedMailClients, data, "email", logger)
        'Eingangsfilter
        UpdateCollectionIfKeyExists(Of clsFilterIN)(Cache.CachedFilterIN, data, "eingangsfilter", logger)
        'Systemdaten
        UpdateCollectionIfKeyExists(Of clsXNSystem)(Cache.CachedXNSystem, data, "ini", logger)
        'Systemhistory
        UpdateCollectionIfKeyExists(Of clsXNSystemHistory)(Cache.CachedXNSystemHistory, data, "systemhistory", logger)
        'KonnektorenDaten von Drittsystemen
        UpdateCollectionIfKeyExists(Of clsBasicUDP)(Cache.CachedBasicUDP, data, "basicudp", logger)
        'WebsocketConnectors
        UpdateCollectionIfKeyExists(Of clsHostWebsocketConnector)(Cache.CachedHostWebsocketConnectors, data, "websocketconnectors", logger)
        'ApiKeys
        UpdateCollectionIfKeyExists(Of clsApiKey)(Cache.CachedApiKeys, data, "apikeys", logger)

        'Netzwerkkollektoren
        UpdateCollectionIfKeyExists(Of clsConfigCMICGIDATA)(Cache.ConfigCGIRead_Collect_Data, data, "configcgidata", logger)
        ' Each target is the collection the property holds at call time. The properties have
        ' setters, so a collection swapped in earlier is the one that gets filled.
        UpdateCollectionIfKeyExists(Of clsConfigCMICGINET)(Cache.ConfigCGIRead_Collect_Net, data, "configcginet", logger)
        ' The read and write UDP lists share the type clsConfigUDPCMI. Only the key string decides
        ' which list gets the data, so swapping configudpread and configudpwrite would silently
        ' mix them.
        UpdateCollectionIfKeyExists(Of clsConfigUDPCMI)(Cache.ConfigUDPCMIRead_Collect, data, "configudpread", logger)
        UpdateCollectionIfKeyExists(Of clsConfigUDPCMI)(Cache.ConfigUDPCMIWrite_Collect, data, "configudpwrite", logger)
        UpdateCollectionIfKeyExists(Of clsConfigKNXNet)(Cache.ConfigKNXNet_Collect, data, "configknxnet", logger)
        ' The KNX read and write lists also share clsConfigKNXData. configknxr must go to the R
        ' list and configknxw to the W list.
        UpdateCollectionIfKeyExists(Of clsConfigKNXData)(Cache.ConfigKNXDataR_Collect, data, "configknxr", logger)
        UpdateCollectionIfKeyExists(Of clsConfigKNXData)(Cache.ConfigKNXDataW_Collect, data, "configknxw", logger)
        UpdateCollectionIfKeyExists(Of clsBACnetTransport)(Cache.ConfigBACnetTransport_Collect, data, "configbacnett", logger)
        UpdateCollectionIfKeyExists(Of clsBACnetProperty)(Cache.ConfigBACnetProperty_Collect, data, "configbacnetp", logger)
        UpdateCollectionIfKeyExists(Of clsBACnetServerProperty)(Cache.ConfigBACnetServerProperty_Collect, data, "configbacnetserverp", logger)
        UpdateCollectionIfKeyExists(Of clsConfigBeckhoffNet)(Cache.ConfigBeckhoff_Collect, data, "configbeckhoff", logger)
        UpdateCollectionIfKeyExists(Of clsConfigNModBusMaster)(Cache.ConfigNModBusMaster_Collect, data, "configmodbusm", logger)
        ' The type is written clsConfigNModbusSlave here and clsConfigNModBusSlave in the
        ' property. Visual Basic ignores case in names, so both mean the same type.
        UpdateCollectionIfKeyExists(Of clsConfigNModbusSlave)(Cache.ConfigNModBusSlave_Collect, data, "configmodbuss", logger)
        UpdateCollectionIfKeyExists(Of clsConfigMQTTBroker)(Cache.ConfigMQTT_Collect, data, "configmqtt", logger)
        ' Keys follow no single pattern: neuralnets and opcclients lack the config prefix. Each
        ' string must match the sender's key exactly, as lower case is used throughout.
        UpdateCollectionIfKeyExists(Of clsConfigNeuralNet)(Cache.CachedNeuralNetConfig, data, "neuralnets", logger)
        UpdateCollectionIfKeyExists(Of clsConfigOPCClient)(Cache.ConfigOPCClient_Collect, data, "opcclients", logger)
        UpdateCollectionIfKeyExists(Of clsConfigApiClass)(Cache.ConfigApiClass_Collect, data, "configapiclasses", logger)
        UpdateCollectionIfKeyExists(Of clsConfigApiMethod)(Cache.ConfigApiMethod_Collect, data, "configapimethods", logger)
        UpdateCollectionIfKeyExists(Of clsConfigSNMPManager)(Cache.ConfigSNMPManager_Collect, data, "configsnmp", logger)

        ' S7 comes last so that SetS7Parents, which follows, sees the refreshed list.
        UpdateCollectionIfKeyExists(Of clsConfigS7Base)(Cache.CachedS7Config, data, "s7config", logger)
        ' This runs after the s7config update so that it sees the entries just received. It runs
        ' on every call, even when data carried no s7config key, and then works on whatever
        ' CachedS7Config already holds.
        SetS7Parents(Cache)

    End Sub

    ''' <summary>
    ''' This is Private and Shared, so only code in this class calls it, and it holds no state of
    ''' its own.
    ''' </summary>
    Private Shared Sub SetS7Parents(ByVal Cache As clsCacheBase)
        ' It receives the live CachedS7Config collection and not a snapshot.
        clsConfigS7Base.SetS7ConfigParents(Cache.CachedS7Config)
    End Sub

End Class
