' Declares, inside the partial cache base class, every websocket message type exchanged between
' host, viewer, config, router and module peers, plus a small holder describing one cache
' collection. Each member is mapped to its wire string by a Description attribute, which
' ForWebsocketMessage reads through GetEnumDescription. The Description text, not the member name,
' is therefore what goes on the wire. IgnoreWhenDebugging marks the ping members that
' GetIgnorableWebsocketMethodsWhenDebugging lists, and WebsocketVersionAttribute tags the later
' members with a four-part number.
Imports System.ComponentModel
Imports OneOf
Imports SiMon_Classes.Helper
Imports SiMon_Unsafe

Partial Public MustInherit Class clsCacheBase
    Inherits CommunityToolkit.Mvvm.ComponentModel.ObservableObject

    'Bekommt der ViewerClient von der Host als Nachricht mitgeteilt
    Public Enum WebsocketMessageType
        ''' <summary>
        ''' Values are explicit and run contiguously from 0 to 132, so each member keeps its number
        ''' regardless of where it sits in the list.
        ''' </summary>
        <Description("requestdiagramm")> viewerrequestdiagramm = 0
        ''' <summary>
        ''' Many members come in pairs where the comp variant follows its base, for example
        ''' requestdiagramm at 0 and requestdiagrammcomp at 1.
        ''' </summary>
        <Description("requestdiagrammcomp")> viewerrequestdiagrammcomp = 1
        <Description("requestexportbyname")> viewerrequestexportbyname = 2
        <Description("requestexport")> viewerrequestexport = 3
        <Description("requestexportcomp")> viewerrequestexportcomp = 4
        ''' <summary>
        ''' The wire text exportrequest differs from requestexport at 3 only by word order, so the
        ''' two strings must not be swapped.
        ''' </summary>
        <Description("exportrequest")> viewerexportrequest = 5
        <Description("exportrequestcomp")> viewerexportrequestcomp = 6
        <Description("schreibemacro")> viewerschreibemacro = 7
        <Description("schreibemacrocomp")> viewerschreibemacrocomp = 8
        <Description("requestvaluelist")> viewerrequestvaluelist = 9
        <Description("requestvaluelistcomp")> viewerrequestvaluelistcomp = 10 'Liste mit den aktuellen Werten (diagrammlisten.dat oder vxlist.dat als Stringliste)
        <Description("requestviewerini")> viewerrequestviewerini = 11
        <Description("requestviewerinicomp")> viewerrequestviewerinicomp = 12
        ''' <summary>
        ''' requestdkscomp has no plain partner, unlike its neighbours.
        ''' </summary>
        <Description("requestdkscomp")> viewerrequestdkscomp = 13
        <Description("postdk")> viewerpostdk = 14
        <Description("postdkbase64")> viewerpostdkbase64 = 15
        <Description("pwchangelogin")> viewerpwchangelogin = 16
        <Description("pwchange")> viewerpwchange = 17
        <Description("requesthostversion")> viewerrequesthostversion = 18
        <Description("requestxamlscomp")> viewerrequestxamlscomp = 19
        <Description("requestimagebinaries")> viewerrequestimagebinaries = 20
        ''' <summary>
        ''' The member prefix switches from viewer to config here, but the Description drops the
        ''' prefix, so ForWebsocketMessage returns requestinitconfig.
        ''' </summary>
        <Description("requestinitconfig")> configrequestinitconfig = 21
        <Description("requestinitconfigcomp")> configrequestinitconfigcomp = 22
        ''' <summary>
        ''' Members 23 to 26 carry no prefix in either the member name or the wire text.
        ''' </summary>
        <Description("requestlastgangdiagramm")> requestlastgangdiagramm = 23
        <Description("requestreconnectviewerini")> requestreconnectviewerini = 24
        <Description("requestreconnectviewerinicomp")> requestreconnectviewerinicomp = 25
        <Description("requestschemes")> requestschemes = 26
        ''' <summary>
        ''' From here the member name and the wire text diverge: requestdatavishistorycount sends
        ''' datavis_requesthistorycount, so any lookup by received text must go through the
        ''' Description.
        ''' </summary>
        <Description("datavis_requesthistorycount")> requestdatavishistorycount = 27
        <Description("datavis_requesthistorycount_timeframe")> requestdatavishistorycount_timeframe = 28
        ''' <summary>
        ''' A member name without comp maps to a comp wire string,
        ''' datavis_requesthistoryvalcomp_list.
        ''' </summary>
        <Description("datavis_requesthistoryvalcomp_list")> requestdatavishistoryvalues = 29
        ''' <summary>
        ''' Save messages drop the config prefix on the wire and keep the underscore, for example
        ''' configsave_xamls sends save_xamls.
        ''' </summary>
        <Description("save_xamls")> configsave_xamls = 30
        <Description("save_xamlscomp")> configsave_xamlscomp = 31
        <Description("save_html")> configsave_html = 32
        <Description("save_htmlcomp")> configsave_htmlcomp = 33
        <Description("save_bilder")> configsave_bilder = 34
        <Description("save_bildercomp")> configsave_bildercomp = 35
        <Description("save_cmiudpread")> configsave_cmiudpread = 36
        <Description("save_cmiudpreadcomp")> configsave_cmiudpreadcomp = 37
        <Description("save_cmiudpwrite")> configsave_cmiudpwrite = 38
        <Description("save_cmiudpwritecomp")> configsave_cmiudpwritecomp = 39
        <Description("save_cmicgidata")> configsave_cmicgidata = 40
        <Description("save_cmicgidatacomp")> configsave_cmicgidatacomp = 41
        <Description("save_cmicginet")> configsave_cmicginet = 42
        <Description("save_cmicginetcomp")> configsave_cmicginetcomp = 43
        <Description("save_user")> configsave_user = 44
        <Description("save_usercomp")> configsave_usercomp = 45
        <Description("save_xnsystem")> configsave_xnsystem = 46
        <Description("save_xnsystemcomp")> configsave_xnsystemcomp = 47
        ''' <summary>
        ''' The member has a capital H, but its wire text is all lowercase; it also has no plain
        ''' save_xnsystemhistory partner.
        ''' </summary>
        <Description("save_xnsystemhistorycomp")> configsave_xnsystemHistorycomp = 48
        <Description("save_regeln")> configsave_regeln = 49
        <Description("save_regelncomp")> configsave_regelncomp = 50
        ''' <summary>
        ''' The English member name configsave_notification sends the German wire text save_meldung,
        ''' so name and Description must be edited as a pair.
        ''' </summary>
        <Description("save_meldung")> configsave_notification = 51
        <Description("save_meldungcomp")> configsave_notificationcomp = 52
        <Description("save_formeln")> configsave_formeln = 53
        <Description("save_formelncomp")> configsave_formelncomp = 54
        ''' <summary>
        ''' configsave_filterin has no comp partner, unlike the save pairs around it.
        ''' </summary>
        <Description("save_filterin")> configsave_filterin = 55
        <Description("save_datakonfigs")> configsave_datakonfigs = 56
        <Description("save_datakonfigscomp")> configsave_datakonfigscomp = 57
        <Description("save_mail")> configsave_mail = 58
        <Description("save_mailcomp")> configsave_mailcomp = 59
        <Description("save_macrovorlagen")> configsave_macrovorlagen = 60
        <Description("save_macrovorlagencomp")> configsave_macrovorlagencomp = 61
        <Description("save_macros")> configsave_macros = 62
        <Description("save_macroscomp")> configsave_macroscomp = 63
        <Description("save_exports")> configsave_exports = 64
        <Description("save_exportscomp")> configsave_exportscomp = 65
        ''' <summary>
        ''' Values 66 to 68 and 71 to 72 carry no save_ prefix in their Description, although their
        ''' member names start with config.
        ''' </summary>
        <Description("deletealldata")> configdeletealldata = 66
        <Description("reloadhost")> configreloadhost = 67
        <Description("dorestart")> configdorestart = 68
        <Description("save_basicupd")> configsave_basicupd = 69
        <Description("save_basicupdcomp")> configsave_basicupdcomp = 70
        <Description("changedkname")> configchangedkname = 71
        <Description("deleteimage")> configdeleteimage = 72
        <Description("save_apikeyscomp")> configsave_apikeyscomp = 73 'Deprecated
        <Description("save_apiclassescomp")> configsave_apiclassescomp = 74 'Deprecated
        <Description("save_apimethodscomp")> configsave_apimethodscomp = 75 'Deprecated
        ''' <summary>
        ''' configsave_changedk sends changedk, and configsave_createdkscomp sends createdk,
        ''' dropping both save_ and comp.
        ''' </summary>
        <Description("changedk")> configsave_changedk = 76
        <Description("createdk")> configsave_createdkscomp = 77
        ''' <summary>
        ''' The word host in the member name is absent from the wire text
        ''' save_websocketconnectorscomp.
        ''' </summary>
        <Description("save_websocketconnectorscomp")> configsave_hostwebsocketconnectorscomp = 78
        ''' <summary>
        ''' Values 79 to 91 are single save messages without a comp partner, one for each subsystem
        ''' named in the member.
        ''' </summary>
        <Description("save_bacnetproperty")> configsave_bacnetproperty = 79
        <Description("save_bacnetserverproperty")> configsave_bacnetserverproperty = 80
        <Description("save_bacnettransport")> configsave_bacnettransport = 81
        <Description("save_beckhoff")> configsave_beckhoff = 82
        <Description("save_knxnet")> configsave_knxnet = 83
        <Description("save_knxwrite")> configsave_knxwrite = 84
        <Description("save_knxread")> configsave_knxread = 85
        <Description("save_modbusmaster")> configsave_modbusmaster = 86
        <Description("save_modbusslave")> configsave_modbusslave = 87
        ''' <summary>
        ''' save_neuralNet keeps a capital N in its wire text, unlike the lowercase strings around
        ''' it.
        ''' </summary>
        <Description("save_neuralNet")> configsave_neuralNet = 88
        <Description("save_opcclient")> configsave_opcclient = 89
        <Description("save_s7")> configsave_s7 = 90
        <Description("save_snmp")> configsave_snmp = 91
        ''' <summary>
        ''' apprequest_initconfigcomp sends requestinitappcomp, a reordered form of its name.
        ''' </summary>
        <Description("requestinitappcomp")> apprequest_initconfigcomp = 92
        <Description("modifycacheitems")> modify_cacheitems = 93
        <Description("setenvironmentvariable")> system_setenvironmentvariable = 94
        <Description("requestapiinitcomp")> apirequest_initconfig_comp = 95
        ''' <summary>
        ''' The wire text RequestHistoryValues_Comp_Async uses mixed case with underscores and
        ''' shares no word order with the member name.
        ''' </summary>
        <Description("RequestHistoryValues_Comp_Async")> apirequest_history_compasync = 96
        <Description("deletesinglevalue")> deletesinglevalue = 97
        <Description("insertorupdatesinglevalue")> insertorupdatesinglevalue = 98
        <Description("userlogin")> userlogin = 99
        <Description("changeview")> changeview = 100
        <Description("requestdebugtest")> requestdebugtest = 101

        ''' <summary>
        ''' The four ping members, 102 to 105, are the only ones marked IgnoreWhenDebugging, so
        ''' exactly these are yielded by GetIgnorableWebsocketMethodsWhenDebugging. Marking another
        ''' member adds it to that list with no other change.
        ''' </summary>
        <IgnoreWhenDebugging>
        <Description("viewerpingreq")> viewerpingreq = 102

        <IgnoreWhenDebugging>
        <Description("hostpingansw")> hostpingansw = 103 'Sendet der Host bei Empfang einer Ping-Anfrage

        <IgnoreWhenDebugging>
        <Description("hostrouterpingreq")> hostrouterpingreq = 104 'Host schickt einem Router eine Ping-Anfrage

        <IgnoreWhenDebugging>
        <Description("routerhostpingansw")> routerhostpingansw = 105 'Router sendet bei Empfang einer Ping-Anfrage vom angeschlossenen Host eine Ping-Antwort

        <Description("redundanzrequest")> redundanzrequest = 106
        <Description("getnetworkinformation")> getnetworkinformation = 107
        <Description("nodkpush")> nodkpush = 108
        ''' <summary>
        ''' The spelling initalrequest appears in both the name and the Description, so peers must
        ''' send it exactly as written.
        ''' </summary>
        <Description("s7serviceinitalrequest")> s7service_initalrequest = 109
        <Description("realtimedk")> realtimedk = 110
        <Description("realtimedkbase64")> realtimedkbase64 = 111
        <Description("receivedk")> receivedk = 112
        <Description("registerpushtoken")> registerpushtoken = 113
        <Description("unregisterpushtoken")> unregisterpushtoken = 114
        <Description("sizetest")> sizetest = 115
        <Description("hostpunchthroughinformation")> hostpunchthroughinformation = 116
        <Description("tcppunch")> tcppunch = 117

        ''' <summary>
        ''' From 118 onward every member carries WebsocketVersionAttribute, while none before 118
        ''' does. Values 118 to 129 share 5, 6, 0, 0, and 130 to 132 share 5, 7, 14, 0.
        ''' </summary>
        <WebsocketVersionAttribute(5, 6, 0, 0)>
        <Description("requestmoduleinitcomp")> modulerequestinicomp = 118

        <WebsocketVersionAttribute(5, 6, 0, 0)>
        <Description("modulelogin")> modulelogin = 119

        <WebsocketVersionAttribute(5, 6, 0, 0)>
        <Description("modulelogging")> modulelogging = 120

        <WebsocketVersionAttribute(5, 6, 0, 0)>
        <Description("moduleinforequest")> moduleinforequest = 121

        <WebsocketVersionAttribute(5, 6, 0, 0)>
        <Description("moduleinfo")> moduleinfo = 122

        <WebsocketVersionAttribute(5, 6, 0, 0)>
        <Description("moduleinfosummaryrequest")> moduleinfosummaryrequest = 123

        <WebsocketVersionAttribute(5, 6, 0, 0)>
        <Description("modulecommandrequest")> modulecommandrequest = 124

        <WebsocketVersionAttribute(5, 6, 0, 0)>
        <Description("moduledatarequest")> moduledatarequest = 125

        <WebsocketVersionAttribute(5, 6, 0, 0)>
        <Description("modulecommand")> modulecommand = 126

        <WebsocketVersionAttribute(5, 6, 0, 0)>
        <Description("setmodulepushlogflag")> setmodulepushlogflag = 127

        <WebsocketVersionAttribute(5, 6, 0, 0)>
        <Description("hostclientrequest")> hostclientrequest = 128

        <WebsocketVersionAttribute(5, 6, 0, 0)>
        <Description("hostclientrequestanswer")> hostclientrequestanswer = 129

        ''' <summary>
        ''' router_networkclient_connected and router_networkclient_disconnected at 130 and 131 use
        ''' identical member names and wire text.
        ''' </summary>
        <WebsocketVersionAttribute(5, 7, 14, 0)>
        <Description("router_networkclient_connected")> router_networkclient_connected = 130
        <WebsocketVersionAttribute(5, 7, 14, 0)>
        <Description("router_networkclient_disconnected")> router_networkclient_disconnected = 131

        ''' <summary>
        ''' hostlogin holds the highest value, so the next free number is 133.
        ''' </summary>
        <WebsocketVersionAttribute(5, 7, 14, 0)>
        <Description("hostlogin")> hostlogin = 132 'Die Erste Nachricht vom Client zum Server nach erfolgreichem Verbindungsaufbau, um die Authentifizierung aus dem Weg zu räumen

    End Enum

End Class

''' <summary>
''' Object for accessing cache collections
''' </summary>
Public Class CacheCollectionInfo

    ''' <summary>
    ''' The element type is held separately because Collection is typed only as IEnumerable(Of
    ''' IDevOpsChangeable).
    ''' </summary>
    Public Property CollectionElementType As Type

    ''' <summary>
    ''' This is the DevOpsSaveType of the collection's items, such as DevOpsSaveType.ApiKey for
    ''' clsApiKey entries.
    ''' </summary>
    Public Property DevOpsSaveType As DevOpsSaveType

    ''' <summary>
    ''' Items are exposed through IDevOpsChangeable, so callers can use identifier and ShallowEquals
    ''' members without knowing the concrete class.
    ''' </summary>
    Public Property Collection As IEnumerable(Of IDevOpsChangeable)

    ''' <summary>
    ''' ItemCount is set independently of Collection, and nothing in this class keeps the two in
    ''' step.
    ''' </summary>
    Public Property ItemCount As Integer

    ''' <summary>
    ''' This is the cache instance that owns the collection.
    ''' </summary>
    Public Property Cache As clsCacheBase

End Class
