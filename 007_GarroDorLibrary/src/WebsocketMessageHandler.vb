' Routes incoming websocket JSON messages to handler methods chosen by the message's "m" text, and
' builds the JObject reply that goes back to the sender. CalcWebsocketMessage is the entry point.
' It reads the callback id, method name and client id, copies the ids into the reply, forwards the
' request to the redundancy host, and hands a WebsocketMessageArgs to ExecuteHandlerMethod. Three
' lookup tables supply the targets: one for whole messages, and two for per-item upsert and delete
' keyed by a short item-type name. Database, sender, authorization, caches and ini output are
' injected once through the constructor and shared read-only by every handler.
Imports FluentFTP.Helpers
Imports MQTTnet.Packets
Imports Newtonsoft.Json.Linq
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Classes
Imports GarroDor.DB
Imports GarroDor.Instance
Imports WebSockets.Common
Imports WebSockets.Server

Partial Public MustInherit Class WebsocketMessageHandler
    Implements IWebsocketEventHandler

    ''' <summary>
    ''' Reads the cache's dictionary on every access instead of holding its own reference, so it
    ''' always follows whatever dictionary the cache exposes at that moment.
    ''' </summary>
    Protected ReadOnly Property DKs() As clsObservableConcurrentDictionary(Of String, clsDataKonfig)
        Get
            Return _Cache.NewDKCacheDictionary
        End Get
    End Property

    ''' <summary>
    ''' These six dependencies are assigned only in the constructor and are never reassigned, so
    ''' every handler call on one instance works against the same database, sender and caches.
    ''' </summary>
    Protected ReadOnly _DB As SIMON.IDBHandler
    Protected ReadOnly _WebsocketSender As IHostWebsocketSender
    Protected ReadOnly _UserAuthorization As IUserAuthorization
    Protected ReadOnly _Cache As clsCache
    Protected ReadOnly _WebsocketCache As IHostWebsocketCache
    Protected ReadOnly _InitInfo As clsIniOutput

    ''' <summary>
    ''' The events implement IWebsocketEventHandler, so code holding only the interface can
    ''' subscribe to them without knowing this class.
    ''' </summary>
    Public Event RestartHostRequested As EventHandler(Of EventArgs) Implements IWebsocketEventHandler.RestartHostRequested
    Public Event ReloadHostRequested As EventHandler(Of EventArgs) Implements IWebsocketEventHandler.ReloadHostRequested
    Public Event SetEnvironmentVariableRequested As EventHandler(Of clsEnvironmentVariableArgs) Implements IWebsocketEventHandler.SetEnvironmentVariableRequested

    Public Event ExportRequested As ExportRequestedEventHandler Implements IWebsocketEventHandler.ExportRequested
    Public Event ExportByNameRequested As ExportRequestedByNameEventHandler Implements IWebsocketEventHandler.ExportByNameRequested

    ''' <summary>
    ''' Stores the dependencies as given, with no Nothing checks, so a missing dependency fails only
    ''' when a handler first uses it.
    ''' </summary>
    Public Sub New(
                   dataCache As clsCache,
                   websocketCache As IHostWebsocketCache,
                   initInfo As clsIniOutput,
                   dbHandler As SIMON.IDBHandler,
                   websocketSender As IHostWebsocketSender,
                   userAuthorization As IUserAuthorization
                   )
        _DB = dbHandler
        _WebsocketSender = websocketSender
        _UserAuthorization = userAuthorization
        _Cache = dataCache
        _WebsocketCache = websocketCache
        _InitInfo = initInfo
    End Sub

    ''' <summary>
    ''' Held as a string array because that is the form String.Split takes for string separators.
    ''' </summary>
    Protected Shared ReadOnly _ValueSeparator() As String = {"|"}
    ''' <summary>
    ''' Matched with the default case-sensitive comparer; "viewerpingreq" is also a key of the
    ''' dispatch table below.
    ''' </summary>
    Private Shared _DebuggingRequestsToIgnore As New HashSet(Of String) From {"viewerpingreq"}

    ''' <summary>
    ''' Every dispatch target has this one shape: it takes the message arguments and returns
    ''' nothing, so a handler writes its reply into the answer object carried inside the arguments.
    ''' </summary>
    Private Delegate Sub MessageHandlerMethodDelegate(messageArgs As WebsocketMessageArgs)
    ''' <summary>
    ''' Keys are all lowercase and the dictionary uses the default ordinal comparer, so a name is
    ''' found only in exactly this casing. A From initializer calls Add for each pair, so a repeated
    ''' key throws while every instance is being built; each key must stay unique. Two keys may
    ''' share a target, as "requestappini" and "requestinitappcomp" both do here. Being an instance
    ''' field, AddressOf binds each delegate to this instance, so overrides in a derived class are
    ''' the ones called.
    ''' </summary>
    Private ReadOnly _DelegateDictionary As New Dictionary(Of String, MessageHandlerMethodDelegate) From {
        {"changedkname", AddressOf ChangeDKName},
        {"changeview", AddressOf ChangeView},
        {"datavis_requesthistorycount", AddressOf DataVis_RequestHistoryCount},
        {"datavis_requesthistorycount_timeframe", AddressOf DataVis_RequestHistoryCount_TimeFrame},
        {"datavis_requesthistoryvalcomp_list", AddressOf DataVis_RequestHistoryValues_Compressed_List},
        {"deletealldata", AddressOf DeleteAllData},
        {"deleteimage", AddressOf DeleteImage},
        {"dorestart", AddressOf DoRestart},
        {"exportrequest", AddressOf ExportRequest},
        {"exportrequestcomp", AddressOf ExportRequestComp},
        {"hostrouterpingreq", AddressOf HostRouterPingRequest},
        {"loadchartdatatest", AddressOf LoadChartDataTest},
        {"postdk", AddressOf PostDK},
        {"postdkbase64", AddressOf PostDKBase64},
        {"pwchange", AddressOf PWChange},
        {"pwchangelogin", AddressOf PWChangeLogin},
        {"realtimedk", AddressOf RealtimeDK},
        {"realtimedkbase64", AddressOf RealtimeDKBase64},
        {"receivedk", AddressOf ReceiveDK},
        {"redundanzrequest", AddressOf RedundanzRequest},
        {"registerpushtoken", AddressOf RegisterPushToken},
        {"reloadhost", AddressOf ReloadHost},
        {"requestapiinitcomp", AddressOf RequestAPIInitComp},
        {"requestappini", AddressOf RequestAppIni},
        {"requestinitappcomp", AddressOf RequestAppIni},
        {"requestdebugtest", AddressOf RequestDebugTest},
        {"requestdiagramm", AddressOf RequestDiagramm},
        {"requestdiagrammcomp", AddressOf RequestDiagrammComp},
        {"requestdkscomp", AddressOf RequestDKsComp},
        {"requestexport", AddressOf RequestExport},
        {"requestexportbyname", AddressOf RequestExportByName},
        {"requestexportcomp", AddressOf RequestExportComp},
        {"requesthistoryvalues_comp_async", AddressOf RequestHistoryValues_Comp_Async},
        {"requesthostversion", AddressOf RequestHostVersion},
        {"requestimagebinaries", AddressOf RequestImageBinaries},
        {"requestinitconfig", AddressOf RequestInitConfig},
        {"requestinitconfigcomp", AddressOf RequestInitConfigComp},
        {"requestlastgangdiagramm", AddressOf RequestLastgangDiagramm},
        {"requestreconnectviewerini", AddressOf RequestReconnectViewerIni},
        {"requestreconnectviewerinicomp", AddressOf RequestReconnectViewerIniComp},
        {"requestschemes", AddressOf RequestSchemes},
        {"requestvaluelist", AddressOf RequestValueList},
        {"requestvaluelistcomp", AddressOf RequestValueListComp},
        {"requestviewerini", AddressOf RequestViewerIni},
        {"requestviewerinicomp", AddressOf RequestViewerIniComp},
        {"requestxamlscomp", AddressOf RequestXAMLsComp},
        {"routerhostpingansw", AddressOf HostRouterPingAnswer},
        {"s7serviceinitalrequest", AddressOf S7ServiceInitialRequest},
        {"save_apiclassescomp", AddressOf SaveAPIClassesComp},
        {"save_apimethodscomp", AddressOf SaveAPIMethodsComp},
        {"save_bacnetproperty", AddressOf SaveBACnetPropertyComp},
        {"save_bacnettransport", AddressOf SaveBACnetTransportComp},
        {"save_bacnetserverproperty", AddressOf SaveBACnetServerPropertyComp},
        {"save_beckhoff", AddressOf SaveBeckhoff},
        {"save_basicupd", AddressOf SaveBasicUDP},
        {"save_basicupdcomp", AddressOf SaveBasicUDPComp},
        {"save_bilder", AddressOf SaveBilder},
        {"save_bildercomp", AddressOf SaveBilderComp},
        {"save_cmicgidata", AddressOf SaveCMICGIData},
        {"save_cmicgidatacomp", AddressOf SaveCMICGIDataComp},
        {"save_cmicginet", AddressOf SaveCMICGINet},
        {"save_cmicginetcomp", AddressOf SaveCMICGINetComp},
        {"save_cmiudpread", AddressOf SaveCMIUDPRead},
        {"save_cmiudpreadcomp", AddressOf SaveCMIUDPReadComp},
        {"save_cmiudpwrite", AddressOf SaveCMIUDPWrite},
        {"save_cmiudpwritecomp", AddressOf SaveCMIUDPWriteComp},
        {"save_datakonfigs", AddressOf SaveDatakonfigs},
        {"save_datakonfigscomp", AddressOf SaveDatakonfigsComp},
        {"save_exports", AddressOf SaveExports},
        {"save_exportscomp", AddressOf SaveExportsComp},
        {"save_filterin", AddressOf SaveFilterIN},
        {"save_formeln", AddressOf SaveFormeln},
        {"save_formelncomp", AddressOf SaveFormelnComp},
        {"save_html", AddressOf SaveHTML},
        {"save_htmlcomp", AddressOf SaveHTMLComp},
        {"save_knxnet", AddressOf SaveKNXNet},
        {"save_knxwrite", AddressOf SaveKNXNetWrite},
        {"save_knxread", AddressOf SaveKNXRead},
        {"save_macros", AddressOf SaveMacros},
        {"save_macroscomp", AddressOf SaveMacrosComp},
        {"save_macrovorlagen", AddressOf SaveMacroVorlagen},
        {"save_macrovorlagencomp", AddressOf SaveMacroVorlagenComp},
        {"save_mail", AddressOf SaveMail},
        {"save_mailcomp", AddressOf SaveMailComp},
        {"save_meldung", AddressOf SaveMeldung},
        {"save_meldungcomp", AddressOf SaveMeldungComp},
        {"save_modbusmaster", AddressOf SaveModbusMaster},
        {"save_modbusslave", AddressOf SaveModbusSlave},
        {"save_neuralnet", AddressOf SaveNeuralNet},
        {"save_opcclient", AddressOf SaveOPCClient},
        {"save_snmp", AddressOf SaveSNMP},
        {"save_regeln", AddressOf SaveRegeln},
        {"save_s7", AddressOf SaveS7},
        {"save_user", AddressOf SaveUser},
        {"save_usercomp", AddressOf SaveUserComp},
        {"save_xamls", AddressOf SaveXAMLs},
        {"save_xamlscomp", AddressOf SaveXAMLsComp},
        {"save_xnsystem", AddressOf SaveXNSystem},
        {"save_xnsystemcomp", AddressOf SaveXNSystemComp},
        {"save_xnsystemhistorycomp", AddressOf SaveXNSystemHistoryComp},
        {"save_websocketconnectorscomp", AddressOf SaveWebsocketConnectorsComp},
        {"schreibemacro", AddressOf SchreibeMacro},
        {"schreibemacrocomp", AddressOf SchreibeMacroComp},
        {"sizetest", AddressOf SizeTest},
        {"unregisterpushtoken", AddressOf UnregisterPushToken},
        {"userlogin", AddressOf UserLogin},
        {"viewerpingreq", AddressOf ViewerPingRequest},
        {"tcppunch", AddressOf RequestTcppunch},
        {"nodkpush", AddressOf RequestNoDKPush},
        {"createdk", AddressOf CreateDKFromWS},
        {"changedk", AddressOf ChangeDKFromWS},
        {"modifycacheitems", AddressOf ModifyCacheItems},
        {"save_apikeyscomp", AddressOf SaveApiKeysComp},
        {"modulelogin", AddressOf ModuleLogin},
        {"moduleinfo", AddressOf ModuleInfo},
        {"modulelogging", AddressOf ModuleLogging},
        {"setmodulepushlogflag", AddressOf SetModulePushLogFlag},
        {"moduleinfosummaryrequest", AddressOf ModuleInfoSummaryRequest},
        {"modulecommandrequest", AddressOf ModuleCommandRequest},
        {"moduledatarequest", AddressOf ModuleDataRequest},
        {"hostclientrequestanswer", AddressOf HostClientRequestAnswer},
        {"setenvironmentvariable", AddressOf SetEnvironmentVariable},
        {"insertorupdatesinglevalue", AddressOf InsertOrUpdateSingleValue},
        {"deletesinglevalue", AddressOf DeleteSingleValue}
        }

    ''' <summary>
    ''' Maps an item-type name to the method that inserts or updates one item of that type. The same
    ''' 32 keys, spelled the same way, appear in the delete table below, so each type here can also
    ''' be deleted. A new type needs an entry in both tables.
    ''' </summary>
    Private ReadOnly _SingleWebsocketUpsertDelegates As New Dictionary(Of String, SingleWebsocketUpsertstrategy) From {
        {"apiclass", AddressOf UpsertApiClass},
        {"apimethod", AddressOf UpsertApiMethod},
        {"bacnetprop", AddressOf UpsertBACnetProp},
        {"bacnetserverprop", AddressOf UpsertBACnetServerProp},
        {"bacnettransport", AddressOf UpsertBACnetTransport},
        {"beckhoff", AddressOf UpsertBeckhoff},
        {"cmicgidata", AddressOf UpsertCmiCgiData},
        {"cmicginet", AddressOf UpsertCmiCgiNet},
        {"modbusmaster", AddressOf UpsertModbusMaster},
        {"modbusslave", AddressOf UpsertModbusSlave},
        {"knxnet", AddressOf UpsertKnxNet},
        {"knxr", AddressOf UpsertKnxR},
        {"knxw", AddressOf UpsertKnxW},
        {"opc", AddressOf UpsertOpc},
        {"smnp", AddressOf UpsertSmnp},
        {"udpcmiread", AddressOf UpsertUdpCmiRead},
        {"udpcmiwrite", AddressOf UpsertUdpCmiWrite},
        {"datakonfig", AddressOf UpsertDataKonfig},
        {"export", AddressOf UpsertExport},
        {"filter", AddressOf UpsertFilter},
        {"formel", AddressOf UpsertFormel},
        {"lastgang", AddressOf UpsertLastgang},
        {"macro", AddressOf UpsertMacro},
        {"macrovorlage", AddressOf UpsertMacroVorlage},
        {"mailing", AddressOf UpsertMailing},
        {"meldung", AddressOf UpsertMeldung},
        {"neuralnetwork", AddressOf UpsertNeuralNetwork},
        {"regel", AddressOf UpsertRegel},
        {"s7", AddressOf UpsertS7},
        {"schema", AddressOf UpsertSchema},
        {"user", AddressOf UpsertUser},
        {"websocketconnector", AddressOf UpsertWebsocketConnector}
        }

    ''' <summary>
    ''' Mirror of the upsert table: the same type names, each mapped to the method that removes one
    ''' item of that type.
    ''' </summary>
    Private ReadOnly _SingleWebsocketDeleteDelegates As New Dictionary(Of String, SingleWebsocketDeletestrategy) From {
        {"apiclass", AddressOf DeleteApiClass},
        {"apimethod", AddressOf DeleteApiMethod},
        {"bacnetprop", AddressOf DeleteBacnetProp},
        {"bacnetserverprop", AddressOf DeleteBACnetServerProp},
        {"bacnettransport", AddressOf DeleteBACnetTransport},
        {"beckhoff", AddressOf DeleteBeckhoff},
        {"cmicgidata", AddressOf DeleteCmiCgiData},
        {"cmicginet", AddressOf DeleteCmiCgiNet},
        {"modbusmaster", AddressOf DeleteModbusMaster},
        {"modbusslave", AddressOf DeleteModbusSlave},
        {"knxnet", AddressOf DeleteKnxNet},
        {"knxr", AddressOf DeleteKnxR},
        {"knxw", AddressOf DeleteKnxW},
        {"opc", AddressOf DeleteOpc},
        {"smnp", AddressOf DeleteSmnp},
        {"udpcmiread", AddressOf DeleteIUdpCmiRead},
        {"udpcmiwrite", AddressOf DeleteUdpCmiWrite},
        {"datakonfig", AddressOf DeleteDataKonfig},
        {"export", AddressOf DeleteExport},
        {"filter", AddressOf DeleteFilter},
        {"formel", AddressOf DeleteFormel},
        {"lastgang", AddressOf DeleteLastgang},
        {"macro", AddressOf DeleteMacro},
        {"macrovorlage", AddressOf DeleteMacroVorlage},
        {"mailing", AddressOf DeleteMailing},
        {"meldung", AddressOf DeleteMeldung},
        {"neuralnetwork", AddressOf DeleteNeuralNetwork},
        {"regel", AddressOf DeleteRegel},
        {"s7", AddressOf DeleteS7},
        {"schema", AddressOf DeleteSchema},
        {"user", AddressOf DeleteUser},
        {"websocketconnector", AddressOf DeleteWebsocketConnector}
        }


    ''' <summary>
    ''' Returns Nothing when the message has no method name, otherwise whatever ExecuteHandlerMethod
    ''' returns, and on an exception the partly built reply. callerInfo is filled in by the compiler
    ''' with the calling member's name and appears only in log text. Example:
    ''' {"m":"userlogin","c_id":5} gives m = "userlogin", a reply already holding the callback id,
    ''' and a dispatch to the login handler.
    ''' </summary>
    Public Overridable Function CalcWebsocketMessage(data As JObject,
                                                     Optional mySocket As WebsocketBase = Nothing,
                                                     Optional wasRouter As Boolean = False,
                                                     <System.Runtime.CompilerServices.CallerMemberName> Optional callerInfo As String = ""
                                                        ) As JObject
        ' Created before the Try so the catch path can still return it, keeping any ids that were
        ' copied in before the failure.
        Dim answ As New JObject

        Try

            ' JObject.GetValue returns Nothing for a missing property, and the name match is
            ' exact, so "C_ID" or a missing key leaves the token Nothing without throwing.
            Dim callbackID_JToken = data.GetValue("c_id")
            Dim m_JToken = data.GetValue("m")


            ' The null-conditional turns a missing "m" into Nothing. IsNullOrWhiteSpace then
            ' rejects that case, an empty string and blanks alike.
            Dim m As String = m_JToken?.ToString
            If String.IsNullOrWhiteSpace(m) Then
                LogError(New Exception($"No Method found in CalcWebsocketMessage: Message:{data} WasRouter:{wasRouter} CallerInfo:{callerInfo}"), False, False)
                ' Callers must handle a Nothing result here; it is the only path that returns no
                ' reply object at all.
                Return Nothing
            End If

            Dim toID_JToken = data.GetValue("clientID")

            ' The ids are copied before dispatch, so the reply carries them whatever the handler
            ' later adds or leaves out.
            AddCallbackIDToAnswer(answ, callbackID_JToken)
            AddClientIDToAnswer(answ, toID_JToken)
            ' Forwarding happens before the local handler runs, so the redundancy host receives
            ' the request even if local handling then throws. mySocket may still be Nothing here
            ' when the caller passed none.
            SendRequestToRedundancyHost(mySocket, m, data)

            ' Router client info is read fresh for every message instead of being cached in the
            ' handler.
            Dim clientInfo = _WebsocketCache.RouterInfo.Client

            ' The same answ instance goes into the arguments, so a handler that writes into args
            ' fills the reply started above.
            Dim args = New WebsocketMessageArgs(data, answ, callbackID_JToken, m, mySocket, clientInfo, wasRouter)
            ' The handler's result is returned as is. That may be answ, another object or Nothing,
            ' depending on ExecuteHandlerMethod.
            Return ExecuteHandlerMethod(m, args)

        Catch e As Exception
            ' The whole incoming JSON is placed in the wrapping message, with the original
            ' exception kept as the inner one, so the log shows both the payload and the cause.
            LogError(New Exception($"WebsocketData: |{data}|", e), False, False)
        End Try

        ' Reached only after the catch, since every successful path has already returned.
        Return answ

    End Function


End Class
