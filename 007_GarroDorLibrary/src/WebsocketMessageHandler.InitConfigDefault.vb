' Answers a client's request for the full initial configuration. The handler reads each
' configuration table through the shared _DB accessor and takes the data configs from the
' in-memory DKs dictionary. It then stores each collection in messageArgs.MyAnswer as a
' serialized, then compressed string under a fixed lowercase key, next to an "m" entry holding the
' requested method. All loading finishes before the first Add, so a read that throws stops the
' method before this handler has added anything to the answer.
Imports System.Collections.ObjectModel
Imports System.Net.Sockets
Imports FluentFTP
Imports System.ComponentModel
Imports SiMon.DB
Imports System.Collections.Concurrent
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes

Imports SiMon_Classes.modHostCrypt

Partial Public MustInherit Class WebsocketMessageHandler
    Implements IWebsocketEventHandler


#Region "Datakonfigs"
#End Region

#Region "Sending initial Config values (even if not observed)"

    ''' <summary>
    ''' Every data entry is built the same way, CompressString(Serialize(collection)), so a receiver
    ''' must decompress and then deserialize each key on its own. Only the key strings appear in the
    ''' answer; renaming a local variable leaves the output unchanged, while renaming a key changes
    ''' what the receiver gets.
    ''' </summary>
    Private Sub RequestInitConfigComp_Default(messageArgs As WebsocketMessageArgs)
        ' The init info is read once here and used only as the second argument when the XNSystem
        ' list is decrypted further down.
        Dim myINIROOT As clsIniOutput = _InitInfo


        Dim AllBasicUDP As ObservableCollection(Of clsBasicUDP) = _DB.BasicUDP.LoadBasicUDP()

        Dim allUsers As ObservableCollection(Of clsUser) = _DB.Users.LoadUser(False)

        ' The Boolean flags differ from loader to loader, for example False, True here and True
        ' for LoadRegeln. Each call keeps its own flags; they are not shared settings.
        Dim allBildder As ObservableCollection(Of clsBilder) = _DB.Bilder.LoadBilder(False, True)

        Dim allConfigApiClasses As ObservableCollection(Of clsConfigApiClass) = _DB.API.readConfigApiClassFromDB()

        Dim allConfigApiMethods As ObservableCollection(Of clsConfigApiMethod) = _DB.API.readConfigApiMethodFromDB()

        Dim allConfigBACnetP As ObservableCollection(Of clsBACnetProperty) = _DB.BACNet.readConfigBACnetPropfromDB(False)

        Dim allConfigBACnetS As ObservableCollection(Of clsBACnetServerProperty) = _DB.BACNet.readConfigBACnetServerPropfromDB()

        Dim allConfigBACnetT As ObservableCollection(Of clsBACnetTransport) = _DB.BACNet.readConfigBACnetTransportfromDB()

        Dim allConfigBeckhoff As ObservableCollection(Of clsConfigBeckhoffNet) = _DB.Beckhoff.ReadConfigBeckhoffFromDB()

        Dim allConfigCGIData As ObservableCollection(Of clsConfigCMICGIDATA) = _DB.CMI.readConfigCMICGIDATAfromDB()

        Dim allConfigCGINET As ObservableCollection(Of clsConfigCMICGINET) = _DB.CMI.readConfigCMICGINETfromDB()

        Dim allConfigKNXConnection As ObservableCollection(Of clsConfigKNXNet) = _DB.KNX.readConfigKNXNETfromDB(False)

        Dim allConfigKNXr As ObservableCollection(Of clsConfigKNXData) = _DB.KNX.readConfigKNXrfromDB()

        Dim allConfigKNXw As ObservableCollection(Of clsConfigKNXData) = _DB.KNX.readConfigKNXwfromDB()

        Dim allConfigModBusMaster As ObservableCollection(Of clsConfigNModBusMaster) = _DB.ModBus.readConfigModBusMaster(False)

        Dim allConfigModBusSlave As ObservableCollection(Of clsConfigNModbusSlave) = _DB.ModBus.readConfigModBusSlave()

        Dim allConfigMQTTBroker As ObservableCollection(Of clsConfigMQTTBroker) = _DB.MQTT.readConfigMQTTBroker()

        Dim allConfigUDPREAD As ObservableCollection(Of clsConfigUDPCMI) = _DB.CMI.readConfigUDPCMIREADfromDB()

        Dim allConfigUDPWRITE As ObservableCollection(Of clsConfigUDPCMI) = _DB.CMI.readConfigUDPCMIWRITEfromDB()

        ' Data configs come from the current DKs dictionary values, not from a database read.
        ' Wrapping them in a new collection captures the set of entries present at this moment, so
        ' later additions to DKs do not appear in this answer.
        Dim allDKs As New ObservableCollection(Of clsDataKonfig)(DKs.Values)

        Dim AllExports As ObservableCollection(Of clsExport) = _DB.Exports.LoadExports()

        Dim allFilterIN As ObservableCollection(Of clsFilterIN) = _DB.FilterIN.LoadFilterIN()

        Dim allFormula As ObservableCollection(Of clsFormel) = _DB.Formeln.LoadFormeln(False)

        Dim allMacros As ObservableCollection(Of clsMacro) = _DB.Macros.LoadMacros(False)

        Dim allMacroVorlagen As ObservableCollection(Of clsMacroVorlage) = _DB.Macros.LoadMacroVorlagen()

        Dim allMails As ObservableCollection(Of clsMail) = _DB.Mailings.LoadAllMailing()

        Dim allMeldungen As ObservableCollection(Of clsMeldung) = _DB.Meldungen.LoadMeldungen(False)

        Dim allRegeln As ObservableCollection(Of clsRegel) = _DB.Regeln.LoadRegeln(True)

        Dim allWWWSchemata As ObservableCollection(Of clsWWWSchema) = _DB.WWWSchemas.LoadWWWSchemata(False)

        Dim allXAMLSchemata As ObservableCollection(Of clsSchemaXAML) = _DB.XAMLSchemas.LoadSchemataXAML(False, False)

        Dim AllWebsocketConnector As ObservableCollection(Of clsHostWebsocketConnector) = _DB.WebsocketConnectors.LoadWebsocketConnector()

        ' This is the only collection passed through ToDecryptedClientList, using
        ' XNSystemToDecryptBeforeSendToClient and the init info, before it is serialized; every
        ' other collection is serialized as loaded. It also names DBConnectionType.Config
        ' explicitly, unlike the other loaders.
        Dim INI As ObservableCollection(Of clsXNSystem) = _DB.XNSystem.LoadXNSystem(DBConnectionType.Config).ToDecryptedClientList(XNSystemToDecryptBeforeSendToClient, myINIROOT)

        ' The requested method name is returned under "m" and is added before any data key.
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)

        ' Adding a new configuration type takes two steps: a load in the block above and an Add
        ' here with a key not used elsewhere in this method.
        messageArgs.MyAnswer.Add("basicudp", CompressString(Serialize(AllBasicUDP)))

        messageArgs.MyAnswer.Add("benutzer", CompressString(Serialize(allUsers)))

        messageArgs.MyAnswer.Add("bilder", CompressString(Serialize(allBildder)))

        messageArgs.MyAnswer.Add("configapiclasses", CompressString(Serialize(allConfigApiClasses)))

        messageArgs.MyAnswer.Add("configapimethods", CompressString(Serialize(allConfigApiMethods)))

        messageArgs.MyAnswer.Add("configbacnetp", CompressString(Serialize(allConfigBACnetP)))

        messageArgs.MyAnswer.Add("configbacnetserverp", CompressString(Serialize(allConfigBACnetS)))

        messageArgs.MyAnswer.Add("configbacnett", CompressString(Serialize(allConfigBACnetT)))

        messageArgs.MyAnswer.Add("configbeckhoff", CompressString(Serialize(allConfigBeckhoff)))

        messageArgs.MyAnswer.Add("configcgidata", CompressString(Serialize(allConfigCGIData)))

        messageArgs.MyAnswer.Add("configcginet", CompressString(Serialize(allConfigCGINET)))

        messageArgs.MyAnswer.Add("configknxnet", CompressString(Serialize(allConfigKNXConnection)))

        messageArgs.MyAnswer.Add("configknxr", CompressString(Serialize(allConfigKNXr)))

        messageArgs.MyAnswer.Add("configknxw", CompressString(Serialize(allConfigKNXw)))

        messageArgs.MyAnswer.Add("configmodbusm", CompressString(Serialize(allConfigModBusMaster)))

        messageArgs.MyAnswer.Add("configmodbuss", CompressString(Serialize(allConfigModBusSlave)))

        messageArgs.MyAnswer.Add("configmqtt", CompressString(Serialize(allConfigMQTTBroker)))

        messageArgs.MyAnswer.Add("configudpread", CompressString(Serialize(allConfigUDPREAD)))

        messageArgs.MyAnswer.Add("configudpwrite", CompressString(Serialize(allConfigUDPWRITE)))

        ' The DKs snapshot goes out under "datenpunkte", a key unrelated to the variable name.
        messageArgs.MyAnswer.Add("datenpunkte", CompressString(Serialize(allDKs)))

        messageArgs.MyAnswer.Add("eingangsfilter", CompressString(Serialize(allFilterIN)))

        messageArgs.MyAnswer.Add("email", CompressString(Serialize(allMails)))

        messageArgs.MyAnswer.Add("exports", CompressString(Serialize(AllExports)))

        messageArgs.MyAnswer.Add("formeln", CompressString(Serialize(allFormula)))

        ' The decrypted XNSystem list, not the raw database rows, is what goes out under "ini".
        messageArgs.MyAnswer.Add("ini", CompressString(Serialize(INI)))

        messageArgs.MyAnswer.Add("macros", CompressString(Serialize(allMacros)))

        messageArgs.MyAnswer.Add("macrovorlagen", CompressString(Serialize(allMacroVorlagen)))

        messageArgs.MyAnswer.Add("meldungen", CompressString(Serialize(allMeldungen)))

        messageArgs.MyAnswer.Add("regeln", CompressString(Serialize(allRegeln)))

        messageArgs.MyAnswer.Add("schemahtml", CompressString(Serialize(allWWWSchemata)))

        messageArgs.MyAnswer.Add("schemaxaml", CompressString(Serialize(allXAMLSchemata)))

        ' After "m", the keys are added in alphabetical order, from "basicudp" to
        ' "websocketconnectors". A new key can be placed in that order to keep the list easy to
        ' check against the loads above.
        messageArgs.MyAnswer.Add("websocketconnectors", CompressString(Serialize(AllWebsocketConnector)))

    End Sub

#End Region

End Class
