' Answers the two init-configuration requests by filling messageArgs.MyAnswer with one entry per
' configuration section. Each handler first reads every section from _DB, plus the in-memory DKs
' values and _InitInfo, and holds the results in locals. It then adds a key "m" echoing the
' requested method, followed by one serialized collection per key. RequestInitConfigComp_V1 passes
' each serialized string through CompressString. RequestInitConfig sends plain serialized text
' under a smaller set of keys.
Imports System.Collections.ObjectModel
Imports SiMon_Classes
Imports SiMon_Classes.modHostCrypt

Partial Public MustInherit Class WebsocketMessageHandler

	Implements IWebsocketEventHandler

	''' <summary>
	''' Builds the compressed init answer: every section is serialized and then compressed on its
	''' own, so the client must decompress each key separately. It also carries sections that
	''' RequestInitConfig lacks: API classes, methods and keys, Beckhoff, OPC, SNMP, neural nets, S7,
	''' configudpcmi and systemhistory. All loads run before anything is added to the answer, so an
	''' exception from any loader leaves MyAnswer without data sections.
	''' </summary>
	Private Sub RequestInitConfigComp_V1(messageArgs As WebsocketMessageArgs)
		' MyInit is used only as the second argument to ToDecryptedClientList when the ini section
		' is built.
		Dim MyInit As clsIniOutput = _InitInfo

		' The loader results stay in locals only until they are serialized below; nothing is
		' stored on the handler, so every request reads the database again.
		Dim MyBasicUdps As ObservableCollection(Of clsBasicUDP) = _DB.BasicUDP.LoadBasicUDP
		Dim MyBenutzer As ObservableCollection(Of clsUser) = _DB.Users.LoadUser(False)
		' The second argument is False here but True in RequestInitConfig, so the two answers load
		' their bilder section with different options.
		Dim MyBilder As ObservableCollection(Of clsBilder) = _DB.Bilder.LoadBilder(False, False)
		Dim MyConfigApiClassen As ObservableCollection(Of clsConfigApiClass) = _DB.API.readConfigApiClassFromDB
		Dim MyConfigApiMethods As ObservableCollection(Of clsConfigApiMethod) = _DB.API.readConfigApiMethodFromDB
		Dim MyApiKeys As ObservableCollection(Of clsApiKey) = _DB.ApiKeys.ReadApiKeys
		Dim MyConfigBACnetP As ObservableCollection(Of clsBACnetProperty) = _DB.BACNet.readConfigBACnetPropfromDB(False)
		Dim MyConfigBACnetServerP As ObservableCollection(Of clsBACnetServerProperty) = _DB.BACNet.readConfigBACnetServerPropfromDB
		Dim MyConfigBACnetT As ObservableCollection(Of clsBACnetTransport) = _DB.BACNet.readConfigBACnetTransportfromDB
		Dim MyConfigBeckhoff As ObservableCollection(Of clsConfigBeckhoffNet) = _DB.Beckhoff.ReadConfigBeckhoffFromDB
		Dim MyConfigCGIData As ObservableCollection(Of clsConfigCMICGIDATA) = _DB.CMI.readConfigCMICGIDATAfromDB
		Dim MyConfigCGINet As ObservableCollection(Of clsConfigCMICGINET) = _DB.CMI.readConfigCMICGINETfromDB
		Dim MyConfigKNXNet As ObservableCollection(Of clsConfigKNXNet) = _DB.KNX.readConfigKNXNETfromDB(False)
		Dim MyConfigKNXr As ObservableCollection(Of clsConfigKNXData) = _DB.KNX.readConfigKNXrfromDB
		Dim MyConfigKNXw As ObservableCollection(Of clsConfigKNXData) = _DB.KNX.readConfigKNXwfromDB
		Dim MyConfigNModBusM As ObservableCollection(Of clsConfigNModBusMaster) = _DB.ModBus.readConfigModBusMaster(False)
		Dim MyConfigNModBusS As ObservableCollection(Of clsConfigNModbusSlave) = _DB.ModBus.readConfigModBusSlave
		Dim MyConfigMQTT As ObservableCollection(Of clsConfigMQTTBroker) = _DB.MQTT.readConfigMQTTBroker
		Dim MyConfigOPCClient As ObservableCollection(Of clsConfigOPCClient) = _DB.OPC.readConfigOPCClient
		' MyConfigUDPCMIREAD and MyConfigUDPREAD both come from readConfigUDPCMIREADfromDB, which
		' is called twice here, so the keys configudpcmi and configudpread are built from the same
		' loader.
		Dim MyConfigUDPCMIREAD As ObservableCollection(Of clsConfigUDPCMI) = _DB.CMI.readConfigUDPCMIREADfromDB
		Dim MyConfigUDPREAD As ObservableCollection(Of clsConfigUDPCMI) = _DB.CMI.readConfigUDPCMIREADfromDB
		Dim MyConfigUDPCMIWRITE As ObservableCollection(Of clsConfigUDPCMI) = _DB.CMI.readConfigUDPCMIWRITEfromDB
		Dim MyConfigSNMP As ObservableCollection(Of clsConfigSNMPManager) = _DB.SNMP.readConfigSNMP
		' DKs.Values is copied into a new ObservableCollection at this moment, so datenpunkte is a
		' snapshot of the in-memory DKs values taken during the request rather than a database
		' read.
		Dim MyDPs As ObservableCollection(Of clsDataKonfig) = New ObservableCollection(Of clsDataKonfig)(DKs.Values)
		Dim MyExports As ObservableCollection(Of clsExport) = _DB.Exports.LoadExports
		Dim MyFilterIN As ObservableCollection(Of clsFilterIN) = _DB.FilterIN.LoadFilterIN
		Dim MyFormeln As ObservableCollection(Of clsFormel) = _DB.Formeln.LoadFormeln(False)
		Dim MyMacros As ObservableCollection(Of clsMacro) = _DB.Macros.LoadMacros(False)
		Dim MyMacroVorlagen As ObservableCollection(Of clsMacroVorlage) = _DB.Macros.LoadMacroVorlagen
		Dim MyMail As ObservableCollection(Of clsMail) = _DB.Mailings.LoadAllMailing
		Dim MyMeldungen As ObservableCollection(Of clsMeldung) = _DB.Meldungen.LoadMeldungen(False)
		Dim MyNeuralNet As ObservableCollection(Of clsConfigNeuralNet) = _DB.NeuralNet.LoadNeuralNetConfig
		Dim MyRegeln As ObservableCollection(Of clsRegel) = _DB.Regeln.LoadRegeln(True)
		Dim MySchemas As ObservableCollection(Of clsWWWSchema) = _DB.WWWSchemas.LoadWWWSchemata(False)
		Dim MySchemasXAML As ObservableCollection(Of clsSchemaXAML) = _DB.XAMLSchemas.LoadSchemataXAML(False, False)
		Dim MyConfigS7 As ObservableCollection(Of clsConfigS7Base) = _DB.S7.LoadS7
		Dim MyConfigWSC As ObservableCollection(Of clsHostWebsocketConnector) = _DB.WebsocketConnectors.LoadWebsocketConnector
		' The XNSystem rows are read over the Config connection and then passed, together with
		' XNSystemToDecryptBeforeSendToClient and MyInit, through ToDecryptedClientList; the
		' client receives that result, not the raw rows.
		Dim MyI As ObservableCollection(Of clsXNSystem) = _DB.XNSystem.LoadXNSystem(DBConnectionType.Config).ToDecryptedClientList(XNSystemToDecryptBeforeSendToClient, MyInit)
		' This is the only load in the method that uses the History connection; the XNSystem read
		' above uses Config.
		Dim MySystemHistory As ObservableCollection(Of clsXNSystemHistory) = _DB.XNSystem.LoadXNSystemHistory(DBConnectionType.History)

		' The "m" key carries the method this answer responds to and is added before any data
		' section.
		messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
		' Each section is serialized first and then compressed, so a client must decompress and
		' then deserialize every key on its own. The key strings are what the client looks up, so
		' renaming one breaks the client's lookup of that section.
		messageArgs.MyAnswer.Add("basicudp", CompressString(Serialize(MyBasicUdps)))
		messageArgs.MyAnswer.Add("benutzer", CompressString(Serialize(MyBenutzer)))
		messageArgs.MyAnswer.Add("bilder", CompressString(Serialize(MyBilder)))
		messageArgs.MyAnswer.Add("configapiclasses", CompressString(Serialize(MyConfigApiClassen)))
		messageArgs.MyAnswer.Add("configapimethods", CompressString(Serialize(MyConfigApiMethods)))
		messageArgs.MyAnswer.Add("apikeys", CompressString(Serialize(MyApiKeys)))
		messageArgs.MyAnswer.Add("configbacnetp", CompressString(Serialize(MyConfigBACnetP)))
		messageArgs.MyAnswer.Add("configbacnetserverp", CompressString(Serialize(MyConfigBACnetServerP)))
		messageArgs.MyAnswer.Add("configbacnett", CompressString(Serialize(MyConfigBACnetT)))
		messageArgs.MyAnswer.Add("configbeckhoff", CompressString(Serialize(MyConfigBeckhoff)))
		messageArgs.MyAnswer.Add("configcgidata", CompressString(Serialize(MyConfigCGIData)))
		messageArgs.MyAnswer.Add("configcginet", CompressString(Serialize(MyConfigCGINet)))
		messageArgs.MyAnswer.Add("configknxnet", CompressString(Serialize(MyConfigKNXNet)))
		messageArgs.MyAnswer.Add("configknxr", CompressString(Serialize(MyConfigKNXr)))
		messageArgs.MyAnswer.Add("configknxw", CompressString(Serialize(MyConfigKNXw)))
		messageArgs.MyAnswer.Add("configmodbusm", CompressString(Serialize(MyConfigNModBusM)))
		messageArgs.MyAnswer.Add("configmodbuss", CompressString(Serialize(MyConfigNModBusS)))
		messageArgs.MyAnswer.Add("configmqtt", CompressString(Serialize(MyConfigMQTT)))
		messageArgs.MyAnswer.Add("opcclients", CompressString(Serialize(MyConfigOPCClient)))
		' configudpcmi and configudpread carry data from the same loader, serialized and
		' compressed separately.
		messageArgs.MyAnswer.Add("configudpcmi", CompressString(Serialize(MyConfigUDPCMIREAD)))
		messageArgs.MyAnswer.Add("configudpread", CompressString(Serialize(MyConfigUDPREAD)))
		messageArgs.MyAnswer.Add("configudpwrite", CompressString(Serialize(MyConfigUDPCMIWRITE)))
		messageArgs.MyAnswer.Add("configsnmp", CompressString(Serialize(MyConfigSNMP)))
		messageArgs.MyAnswer.Add("datenpunkte", CompressString(Serialize(MyDPs)))
		messageArgs.MyAnswer.Add("eingangsfilter", CompressString(Serialize(MyFilterIN)))
		messageArgs.MyAnswer.Add("email", CompressString(Serialize(MyMail)))
		messageArgs.MyAnswer.Add("exports", CompressString(Serialize(MyExports)))
		messageArgs.MyAnswer.Add("formeln", CompressString(Serialize(MyFormeln)))
		' ini holds the list returned by ToDecryptedClientList.
		messageArgs.MyAnswer.Add("ini", CompressString(Serialize(MyI)))
		messageArgs.MyAnswer.Add("macros", CompressString(Serialize(MyMacros)))
		messageArgs.MyAnswer.Add("macrovorlagen", CompressString(Serialize(MyMacroVorlagen)))
		messageArgs.MyAnswer.Add("meldungen", CompressString(Serialize(MyMeldungen)))
		messageArgs.MyAnswer.Add("neuralnets", CompressString(Serialize(MyNeuralNet)))
		messageArgs.MyAnswer.Add("regeln", CompressString(Serialize(MyRegeln)))
		messageArgs.MyAnswer.Add("schemahtml", CompressString(Serialize(MySchemas)))
		messageArgs.MyAnswer.Add("schemaxaml", CompressString(Serialize(MySchemasXAML)))
		messageArgs.MyAnswer.Add("s7config", CompressString(Serialize(MyConfigS7)))
		messageArgs.MyAnswer.Add("websocketconnectors", CompressString(Serialize(MyConfigWSC)))
		' systemhistory is the last key added and the only section whose data comes from the
		' History connection.
		messageArgs.MyAnswer.Add("systemhistory", CompressString(Serialize(MySystemHistory)))

	End Sub

	''' <summary>
	''' Builds the uncompressed init answer with the same load-then-add pattern as
	''' RequestInitConfigComp_V1, but each value is the plain Serialize output. Every loader runs
	''' before the first Add, so an exception from a loader stops the method before MyAnswer
	''' receives any key, including "m".
	''' </summary>
	Private Sub RequestInitConfig(messageArgs As WebsocketMessageArgs)
		Dim MyInit As clsIniOutput = _InitInfo

		Dim MyBasicUdps As ObservableCollection(Of clsBasicUDP) = _DB.BasicUDP.LoadBasicUDP
		Dim MyBenutzer As ObservableCollection(Of clsUser) = _DB.Users.LoadUser(False)
		' The second argument is True here, unlike the compressed variant, which passes False.
		Dim MyBilder As ObservableCollection(Of clsBilder) = _DB.Bilder.LoadBilder(False, True)
		Dim MyConfigBACnetP As ObservableCollection(Of clsBACnetProperty) = _DB.BACNet.readConfigBACnetPropfromDB(False)
		Dim MyConfigBACnetServerP As ObservableCollection(Of clsBACnetServerProperty) = _DB.BACNet.readConfigBACnetServerPropfromDB
		Dim MyConfigBACnetT As ObservableCollection(Of clsBACnetTransport) = _DB.BACNet.readConfigBACnetTransportfromDB
		Dim MyConfigCGIData As ObservableCollection(Of clsConfigCMICGIDATA) = _DB.CMI.readConfigCMICGIDATAfromDB
		Dim MyConfigCGINet As ObservableCollection(Of clsConfigCMICGINET) = _DB.CMI.readConfigCMICGINETfromDB
		' The CMI read and write lists are sent under the keys configudpread and configudpwrite;
		' this answer has no configudpcmi key.
		Dim MyConfigUDPCMIREAD As ObservableCollection(Of clsConfigUDPCMI) = _DB.CMI.readConfigUDPCMIREADfromDB
		Dim MyConfigUDPCMIWRITE As ObservableCollection(Of clsConfigUDPCMI) = _DB.CMI.readConfigUDPCMIWRITEfromDB
		Dim MyConfigKNXNet As ObservableCollection(Of clsConfigKNXNet) = _DB.KNX.readConfigKNXNETfromDB(False)
		Dim MyConfigKNXr As ObservableCollection(Of clsConfigKNXData) = _DB.KNX.readConfigKNXrfromDB
		Dim MyConfigKNXw As ObservableCollection(Of clsConfigKNXData) = _DB.KNX.readConfigKNXwfromDB
		Dim MyConfigNModBusM As ObservableCollection(Of clsConfigNModBusMaster) = _DB.ModBus.readConfigModBusMaster(False)
		Dim MyConfigNModBusS As ObservableCollection(Of clsConfigNModbusSlave) = _DB.ModBus.readConfigModBusSlave
		Dim MyConfigMQTT As ObservableCollection(Of clsConfigMQTTBroker) = _DB.MQTT.readConfigMQTTBroker
		' As in the compressed variant, datenpunkte is a snapshot copy of DKs.Values taken at
		' request time.
		Dim MyDPs As ObservableCollection(Of clsDataKonfig) = New ObservableCollection(Of clsDataKonfig)(DKs.Values)
		Dim MyExports As ObservableCollection(Of clsExport) = _DB.Exports.LoadExports
		Dim MyFilterIN As ObservableCollection(Of clsFilterIN) = _DB.FilterIN.LoadFilterIN
		Dim MyFormeln As ObservableCollection(Of clsFormel) = _DB.Formeln.LoadFormeln(False)
		Dim MyMacros As ObservableCollection(Of clsMacro) = _DB.Macros.LoadMacros(False)
		Dim MyMacroVorlagen As ObservableCollection(Of clsMacroVorlage) = _DB.Macros.LoadMacroVorlagen
		Dim MyMail As ObservableCollection(Of clsMail) = _DB.Mailings.LoadAllMailing
		Dim MyMeldungen As ObservableCollection(Of clsMeldung) = _DB.Meldungen.LoadMeldungen(False)
		Dim MyRegeln As ObservableCollection(Of clsRegel) = _DB.Regeln.LoadRegeln(True)
		Dim MySchemas As ObservableCollection(Of clsWWWSchema) = _DB.WWWSchemas.LoadWWWSchemata(False)
		Dim MySchemasXAML As ObservableCollection(Of clsSchemaXAML) = _DB.XAMLSchemas.LoadSchemataXAML(False, False)
		Dim MyConfigWSC As ObservableCollection(Of clsHostWebsocketConnector) = _DB.WebsocketConnectors.LoadWebsocketConnector
		' Same Config-connection read and ToDecryptedClientList step as in the compressed variant,
		' so both answers send the same form of the XNSystem list.
		Dim MyI As ObservableCollection(Of clsXNSystem) = _DB.XNSystem.LoadXNSystem(DBConnectionType.Config).ToDecryptedClientList(XNSystemToDecryptBeforeSendToClient, MyInit)

		' "m" again echoes the requested method, which tells the client which of the two formats
		' it received.
		messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
		' Values here are plain serialized strings; a client that decompresses every key, as the
		' compressed answer requires, would fail on them.
		messageArgs.MyAnswer.Add("basicudp", Serialize(MyBasicUdps))
		messageArgs.MyAnswer.Add("benutzer", Serialize(MyBenutzer))
		messageArgs.MyAnswer.Add("bilder", Serialize(MyBilder))
		messageArgs.MyAnswer.Add("configbacnetp", Serialize(MyConfigBACnetP))
		messageArgs.MyAnswer.Add("configbacnetserverp", Serialize(MyConfigBACnetServerP))
		messageArgs.MyAnswer.Add("configbacnett", Serialize(MyConfigBACnetT))
		messageArgs.MyAnswer.Add("configcgidata", Serialize(MyConfigCGIData))
		messageArgs.MyAnswer.Add("configcginet", Serialize(MyConfigCGINet))
		messageArgs.MyAnswer.Add("configknxnet", Serialize(MyConfigKNXNet))
		messageArgs.MyAnswer.Add("configknxr", Serialize(MyConfigKNXr))
		messageArgs.MyAnswer.Add("configknxw", Serialize(MyConfigKNXw))
		messageArgs.MyAnswer.Add("configmodbusm", Serialize(MyConfigNModBusM))
		messageArgs.MyAnswer.Add("configmodbuss", Serialize(MyConfigNModBusS))
		messageArgs.MyAnswer.Add("configmqtt", Serialize(MyConfigMQTT))
		messageArgs.MyAnswer.Add("configudpread", Serialize(MyConfigUDPCMIREAD))
		messageArgs.MyAnswer.Add("configudpwrite", Serialize(MyConfigUDPCMIWRITE))
		messageArgs.MyAnswer.Add("datenpunkte", Serialize(MyDPs))
		messageArgs.MyAnswer.Add("eingangsfilter", Serialize(MyFilterIN))
		messageArgs.MyAnswer.Add("email", Serialize(MyMail))
		messageArgs.MyAnswer.Add("exports", Serialize(MyExports))
		messageArgs.MyAnswer.Add("formeln", Serialize(MyFormeln))
		messageArgs.MyAnswer.Add("ini", Serialize(MyI))
		messageArgs.MyAnswer.Add("macros", Serialize(MyMacros))
		messageArgs.MyAnswer.Add("macrovorlagen", Serialize(MyMacroVorlagen))
		messageArgs.MyAnswer.Add("meldungen", Serialize(MyMeldungen))
		messageArgs.MyAnswer.Add("regeln", Serialize(MyRegeln))
		messageArgs.MyAnswer.Add("schemahtml", Serialize(MySchemas))
		messageArgs.MyAnswer.Add("schemaxaml", Serialize(MySchemasXAML))
		' websocketconnectors is the last key, and no section in this answer is read over the
		' History connection.
		messageArgs.MyAnswer.Add("websocketconnectors", Serialize(MyConfigWSC))

	End Sub

End Class
