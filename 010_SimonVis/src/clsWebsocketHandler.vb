' Handles incoming WebSocket messages for a viewer. The base class matches each message's command
' name against the table from GetRequestHandler and calls the matching handler. Each handler gets
' the JSON data item, the shared cache and a callback id. The initial and reconnect handlers write
' received data into the cache and then set a "data received" flag. The callback handlers
' decompress or deserialize a payload and store it as ReturnValue on the handler registered under
' that id in cache.CachedCallBacks. Connection changes, the host version and changed schemas reach
' subscribers through the three events.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports SiMon_Classes
Imports SiMon_Languages
Imports CommunityToolkit.Mvvm.Messaging
Imports Newtonsoft.Json.Linq
Imports Simon_MobileAppWebsocketVBHandler
Imports Simon_MobileAppWebsocketVBHandler.clsWebsocketHandlerBase

''' <summary>
''' Lets consumers observe connection, version and schema changes, and read a connection text,
''' without depending on the concrete handler class.
''' </summary>
Public Interface IViewerWebsocketHandler
#Region "EventHandler"

    ''' <summary>
    ''' Raised when the WebSocket connection status changes (connected or disconnected).
    ''' </summary>
    Event WebsocketConnectionChanged As EventHandler(Of Boolean)

    ''' <summary>
    ''' Raised when the host version was received.
    ''' </summary>
    Event HostVersionReceived(sVersion As String)

    ''' <summary>
    ''' Raised when SchemaContent has changed.
    ''' </summary>
    Event SchemaContentChanged As EventHandler(Of List(Of clsSchemaXAML))

#End Region

    ''' <summary>
    ''' Text of the connection state of the socket.
    ''' </summary>
    Function GetConnectionInformation() As String

End Interface


Public Class clsWebsocketHandler
    Inherits clsWebsocketHandlerBase
    Implements IViewerWebsocketHandler

    ''' <summary>
    ''' Set only when the cache given to the constructor is a clsCache; otherwise it stays Nothing.
    ''' </summary>
    Private ReadOnly _ViewerCache As clsCache
    ''' <summary>
    ''' Gates HandleConfigLog: host log messages are stored only when this is True.
    ''' </summary>
    Private ReadOnly _DebugFlag As Boolean

    Public Sub New(cache As clsCacheBase,
                   socket As IWebsocket,
                   messenger As IMessenger,
                   Optional logger As ILogger = Nothing,
                   Optional debugFlag As Boolean = False,
                   Optional initSender As Boolean = True,
                   Optional ensureHandlers As Boolean = False)
        ' A fixed False goes to the base in the position after the logger, so the debugFlag
        ' argument reaches only _DebugFlag and is used by this class alone.
        MyBase.New(cache, socket, messenger, logger, False, initSender, ensureHandlers)
        If TypeOf cache Is clsCache Then
            _ViewerCache = CType(cache, clsCache)
        End If
        _DebugFlag = debugFlag
    End Sub

    ''' <summary>
    ''' The sender shares this handler's cache, the base socket and the logger; its fourth argument
    ''' is Nothing.
    ''' </summary>
    Protected Overrides Function InitWebsocketSender(cache As clsCacheBase) As IWebsocketSender
        Return New clsWebsocketSender(cache, MyBase._Socket, _Logger, Nothing)
    End Function

    ''' <summary>
    ''' Completion of the initial request goes through HandleRequestViewerIniComp, so the first full
    ''' load fills the cache and sets DataReceivedFromHost.
    ''' </summary>
    Protected Overrides Sub OnInitRequestDone(sender As Object, e As clsWebsocketRequestArgs)
        HandleRequestViewerIniComp(e)
    End Sub
    ''' <summary>
    ''' Keys are incoming command names and values are the handlers that receive the request args; a
    ''' new dictionary is built on each call.
    ''' </summary>
    Protected Overrides Function GetRequestHandler() As Dictionary(Of String, WebsocketRequestHandler)
        Return New Dictionary(Of String, WebsocketRequestHandler) From {
            {"changewebsocketversion", AddressOf ChangeWebsocketVersion},
            {"hostversion", AddressOf HandleHostVersion},
            {"hostpingansw", AddressOf HandleHostPingAnswer},
            {"requestdkscomp", AddressOf HandleRequestDKsComp},
            {"requestreconnectviewerinicomp", AddressOf HandleRequestReconnectViewerIniComp},
            {"exportrequestcomp", AddressOf HandleExportRequestComp},
            {"requestdiagrammcomp", AddressOf HandleRequestDiagrammComp},
            {"requestimagebinaries", AddressOf HandleRequestImageBinaries},
            {"pwchangelogin", AddressOf HandlePWChangeLogin},
            {"requestvaluelistcomp", AddressOf HandleRequestValueListComp},
            {"pushxamlscomp", AddressOf HandlePushXamlsComp},
            {"exportanswercomp", AddressOf HandleExportAnswerComp},
            {"requestdebugtest", AddressOf HandleRequestDebugTest},
            {"realtimedk", AddressOf RealTimeDK},
            {"realtimedkbase64", AddressOf RealTimeDKBase64},
            {"configlog", AddressOf HandleConfigLog}
        }
    End Function

    Protected Overrides Sub OnWebsocketConnectionStateChanged(sender As Object, isConnected As Boolean)
        ' The base handling runs first, so its connection-state work is finished before
        ' WebsocketConnectionChanged subscribers are notified.
        MyBase.OnWebsocketConnectionStateChanged(sender, isConnected)
        RaiseEvent WebsocketConnectionChanged(sender, isConnected)
    End Sub


#Region "ValueChanges"

    ''' <summary>
    ''' Erstellen eines Schalter mit allen Bits gesetzt, die von der Connection unterstützt werden
    ''' </summary>
    ''' <returns></returns>
    Public Function GetConnectionInformation() As String Implements IViewerWebsocketHandler.GetConnectionInformation
        'Get enabled connectionflags from the connection
        Dim sInf As String = ""
        ' The enum value's name is used as the resource key; if the resource is missing or empty,
        ' the raw enum name is returned. If anything throws, the error is logged and the text set
        ' so far (initially empty) is returned.
        Try
            Dim conInf As enumConnectionInformation = Socket.ConnectionInformationEnumValue
            sInf = Resources.ResourceManager.GetString(conInf.ToString)
            If String.IsNullOrEmpty(sInf) Then
                sInf = conInf.ToString
            End If
        Catch ex As Exception

            LogError(ex)
        End Try

        Return sInf
    End Function

    Private Sub HandleHostVersion(args As clsWebsocketRequestArgs)
        'Kommt nach erfolgreichen login und braucht nur bei versionen > x1 ausgewertet werden. bei kleineren kommt es nie an.
        'im viewer wird dieser event abgefangen, weil dler die connection wieder geschlossen wird. er offline arbeitet.

        Dim jData = args.DataItem
        ' The version text from property "d" goes to subscribers unparsed.
        Dim sVersion = jData.GetValue("d").ToString
        RaiseEvent HostVersionReceived(sVersion)

    End Sub

    Private Shared Sub HandleHostPingAnswer(args As clsWebsocketRequestArgs)
        'nichts zu tun, 
    End Sub

    ''' <summary>
    ''' Alle anderen Empfangenen Werte bearbeiten
    ''' </summary>
    Private Shared Sub HandleRequestViewerIniComp(args As clsWebsocketRequestArgs)
        ' Requires args.Cache to be a clsCache, because this cast does not check the type.
        Dim jData = args.DataItem
        Dim cache = CType(args.Cache, clsCache)

        'check if package is compressed
        Dim jToken As JToken = Nothing
        ' The presence of a "version" property selects the versioned branch, and its value is the
        ' format number.
        Dim bCompressed = jData.TryGetValue("version", jToken)

        'Prepare log function
        Dim log = Sub(message)
                      Logging.LogInfo(message)
                  End Sub

        If bCompressed Then
            ' Only format 1 is handled; with version 2, for example, the cache is left untouched
            ' and DataReceivedFromHost is not set.
            Select Case CInt(jToken)
                Case 1
                    UpdateCollectionIfKeyExists(cache.CachedSchemaXAML, jData, "schemaxaml", log)
                    UpdateCollectionIfKeyExists(cache.CachedUser, jData, "benutzer", log)
                    UpdateCollectionIfKeyExists(cache.CachedImages, jData, "bilder", log)
                    UpdateCollectionIfKeyExists(cache.NewDKCacheDictionary, jData, "datenpunkte", log)
                    UpdateCollectionIfKeyExists(cache.CachedXNSystem, jData, "ini", log)
                    ' Runs after the "ini" update, so it works on whatever that update left in
                    ' CachedXNSystem, and before the macro collections are updated.
                    cache.FillXNSystemVariables()
                    UpdateCollectionIfKeyExists(cache.CachedMacros, jData, "macros", log)
                    UpdateCollectionIfKeyExists(cache.CachedMacroVorlagen, jData, "macrovorlagen", log)
                    ' Set only after every collection update above has run.
                    cache.DataReceivedFromHost = True
                Case Else
                    'Unknown format
            End Select
        Else
            'uncompressed will be deprecated
            'old version will be deprecated
            UpdateCollectionIfKeyExists(cache.CachedSchemaXAML, jData, "schemaxaml", log)
            UpdateCollectionIfKeyExists(cache.CachedUser, jData, "benutzer", log)
            UpdateCollectionIfKeyExists(cache.CachedImages, jData, "bilder", log)
            UpdateCollectionIfKeyExists(cache.NewDKCacheDictionary, jData, "datenpunkte", log)
            UpdateCollectionIfKeyExists(cache.CachedXNSystem, jData, "ini", log)
            cache.FillXNSystemVariables()
            UpdateCollectionIfKeyExists(cache.CachedMacros, jData, "macros", log)
            UpdateCollectionIfKeyExists(cache.CachedMacroVorlagen, jData, "macrovorlagen", log)
            cache.DataReceivedFromHost = True
        End If
    End Sub

#End Region

#Region "ReConnect"

    Private Shared Sub HandleRequestReconnectViewerIniComp(args As clsWebsocketRequestArgs)
        Dim jData = args.DataItem
        Dim cache = args.Cache
        'Alle Datenpunkte updaten
        Dim dks = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of clsDataKonfig))(jData, "datenpunkte")
        If Not IsNothing(dks) AndAlso dks.Count > 0 Then
            'DKs wurden als komprimiertes Paket gesendet, De-Komprimieren und Deserialisieren
            For Each item In dks
                Dim newDK As clsDataKonfig = Nothing
                ' An unknown name is added to the dictionary; for a known name the existing object
                ' is kept and updated in place rather than replaced.
                If Not cache.NewDKCacheDictionary.TryGetValue(item.sName, newDK) Then
                    cache.NewDKCacheDictionary.TryAdd(item.sName, item)
                Else
                    ' The incoming type is copied first, so the Select stores LastValue in the
                    ' field for that type; for example, a _Numeric item sets lastvaluenumeric.
                    newDK.valuetyp = item.valuetyp
                    Select Case newDK.valuetyp
                        Case clsDataKonfig.DataKonfigTyp._Bool
                            newDK.lastvaluebool = item.LastValue
                        Case clsDataKonfig.DataKonfigTyp._Integer
                            newDK.lastvalueint = item.LastValue
                        Case clsDataKonfig.DataKonfigTyp._Numeric
                            newDK.lastvaluenumeric = item.LastValue
                        Case clsDataKonfig.DataKonfigTyp._String
                            newDK.lastvaluetext = item.LastValue
                        Case clsDataKonfig.DataKonfigTyp._Integer
                            newDK.lastvaluetext = item.LastValue
                        Case clsDataKonfig.DataKonfigTyp._DateTime
                            newDK.lastvaluedatetime = item.LastValue
                        ' For _nix no typed value is copied, but the timestamp and the property
                        ' override below still run.
                        Case clsDataKonfig.DataKonfigTyp._nix
                            'Nichts machen...
                    End Select
                    ' The timestamp is copied whatever the value type.
                    newDK.lastvalueupdate = item.lastvalueupdate

                    'Alle in clsDataKonfig definierbaren Werte
                    cache.OverrideDKProperties(newDK, item)
                End If
            Next

        End If

        'Flag setzen, dass Werte übertragen wurden, so dass im Viewer angezeigt wird
        'Bei einer Reconnect wird das Flag DataReceivedFromHostReconnect gesetzt
        If TypeOf cache Is clsCache Then
            ' Only a clsCache has the reconnect flag; other cache types skip this step.
            Dim CacheViewer As clsCache = CType(cache, clsCache)
            CacheViewer.DataReceivedFromHostReconnect = True
        End If
    End Sub

#End Region

#Region "CallBacks"
    ''' <summary>
    ''' Decompresses the "value" string and stores it unchanged, even if empty, as the callback's
    ''' result.
    ''' </summary>
    Private Shared Sub HandleExportRequestComp(args As clsWebsocketRequestArgs)
        Dim jData = args.DataItem
        Dim cache = args.Cache
        Dim callbackid = args.CallBackID
        Dim sDec = DecompressString(jData.GetValue("value").ToString)
        Dim hCBH As clsCallBackHandler = Nothing
        ' If no handler is registered under this callback id, or the entry is Nothing, the result
        ' is discarded; the other callback handlers follow the same pattern.
        If cache.CachedCallBacks.TryGetValue(callbackid, hCBH) Then
            If Not IsNothing(hCBH) Then
                hCBH.ReturnValue = sDec
            End If
        End If
    End Sub
    Private Shared Sub HandleRequestDiagrammComp(args As clsWebsocketRequestArgs)
        Dim jData = args.DataItem
        Dim cache = args.Cache
        Dim callbackid = args.CallBackID
        ' If deserialization yields Nothing, an empty collection is used, so the callback always
        ' receives a ConcurrentQueue and never Nothing.
        Dim ov = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of clsValueDate))(jData, "value")

        'Wird als ConcurrentQueue benötigt
        Dim cqData As New ConcurrentQueue(Of clsValueDate)(If(ov, New ObservableCollection(Of clsValueDate)))
        Dim hCBH As clsCallBackHandler = Nothing
        If cache.CachedCallBacks.TryGetValue(callbackid, hCBH) Then
            If Not IsNothing(hCBH) Then
                hCBH.ReturnValue = cqData
            End If
        End If
    End Sub
    Private Shared Sub HandleRequestImageBinaries(args As clsWebsocketRequestArgs)
        Dim jData = args.DataItem
        Dim cache = args.Cache
        Dim callbackid = args.CallBackID
        ' The deserialized image list is stored as is, so the callback may receive Nothing.
        Dim obs = TryReadDataDecompressAndDeserialize(Of List(Of clsBilder))(jData, "bilder")

        Dim hCBH As clsCallBackHandler = Nothing
        If cache.CachedCallBacks.TryGetValue(callbackid, hCBH) Then
            If Not IsNothing(hCBH) Then
                hCBH.ReturnValue = obs
            End If
        End If
    End Sub
    Private Shared Sub HandlePWChangeLogin(args As clsWebsocketRequestArgs)
        Dim jData = args.DataItem
        Dim cache = args.Cache
        Dim callbackid = args.CallBackID
        ' The raw "d" text confirming the password change is passed on without interpretation.
        Dim sR = jData.GetValue("d").ToString
        'übermittlung eines PW Wechsels bestätigen
        Dim hCBH As clsCallBackHandler = Nothing
        If cache.CachedCallBacks.TryGetValue(callbackid, hCBH) Then
            If Not IsNothing(hCBH) Then
                hCBH.ReturnValue = sR
            End If
        End If
    End Sub
    Private Shared Sub HandleRequestValueListComp(args As clsWebsocketRequestArgs)
        Dim jData = args.DataItem
        Dim cache = args.Cache
        Dim callbackid = args.CallBackID

        'Kann Leer sein wenn keine Daten vorhanden sind in der Datenbank
        Dim coll = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of clsWertMig))(jData, "value")

        Dim hCBH As clsCallBackHandler = Nothing
        If cache.CachedCallBacks.TryGetValue(callbackid, hCBH) Then
            If Not IsNothing(hCBH) Then
                hCBH.ReturnValue = coll
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' An instance method because it raises SchemaContentChanged; it merges pushed schemas into the
    ''' cache.
    ''' </summary>
    Private Sub HandlePushXamlsComp(args As clsWebsocketRequestArgs)
        Dim jData = args.DataItem
        Dim cache = args.Cache

        'Kann Leer sein wenn keine Daten vorhanden sind in der Datenbank
        Dim coll = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of clsSchemaXAML))(jData, "value")

        ' With no deserializable payload, no event is raised.
        If coll Is Nothing Then Exit Sub

        'Build a new xaml List from changed collection and return to classes to set filed in mnControl
        Dim NewXamls As New List(Of clsSchemaXAML)
        For Each hSch In coll
            ' Schemas are matched by an exact ordinal comparison of sName.
            Dim existingLocalSchema = cache.CachedSchemaXAML.FirstOrDefault(Function(x) String.Equals(x.sName, hSch.sName))
            ' For example, a known name with the same bXAML is skipped; a known name with
            ' different bXAML is updated and reported; an unknown name is added to the cache and
            ' reported.
            If existingLocalSchema IsNot Nothing Then
                If Not String.Equals(existingLocalSchema.bXAML, hSch.bXAML) Then
                    ' Only bXAML of the cached object changes; the list sent to subscribers holds
                    ' the incoming object, not the cached one.
                    existingLocalSchema.bXAML = hSch.bXAML
                Else
                    Continue For
                End If
            Else
                'Add new schema to list
                cache.CachedSchemaXAML.Add(hSch)
            End If
            NewXamls.Add(hSch)
        Next

        'send map with hSch das IDs? to receiving classes VM's
        RaiseEvent SchemaContentChanged(Me, NewXamls)
    End Sub

    Private Shared Sub HandleExportAnswerComp(args As clsWebsocketRequestArgs)
        'resolve callback
        Dim jData = args.DataItem
        Dim cache = args.Cache
        Dim callbackid = args.CallBackID
        ' Decompresses the export answer from "value".
        Dim sDec = DecompressString(jData.GetValue("value").ToString)
        ' An empty result is replaced with the literal "nothing", so this callback always receives
        ' a non-empty string.
        If String.IsNullOrEmpty(sDec) Then
            sDec = "nothing"
        End If
        Dim hCBH As clsCallBackHandler = Nothing
        If cache.CachedCallBacks.TryGetValue(callbackid, hCBH) Then
            If Not IsNothing(hCBH) Then
                hCBH.ReturnValue = sDec
            End If
        End If

    End Sub

    Private Shared Sub HandleRequestDebugTest(args As clsWebsocketRequestArgs)
        Dim jData = args.DataItem
        ' Writes the "d" text into the LastValue of the cache's xNetDKPush entry.
        Dim cache = args.Cache
        'Testpoint
        cache.xNetDKPush.LastValue = jData.GetValue("d").ToString
    End Sub


    Private Sub HandleConfigLog(args As clsWebsocketRequestArgs)
        ' When the debug flag is off, the host log message is ignored.
        If _DebugFlag Then
            Dim jData = args.DataItem
            'empfange Log-Message von der eigentliche Windowsanwendung
            Dim msg = jData.GetValue("d").ToString
            ' Requires _ViewerCache to be set, meaning the handler was constructed with a
            ' clsCache.
            _ViewerCache.AddHostLogMessage(msg)
        End If
    End Sub

#Region "EventHandler"

    ''' <summary>
    ''' Raised when the WebSocket connection status changes (connected or disconnected).
    ''' </summary>
    Public Event WebsocketConnectionChanged As EventHandler(Of Boolean) Implements IViewerWebsocketHandler.WebsocketConnectionChanged

    ''' <summary>
    ''' Raised by HandleHostVersion with the unparsed "d" text.
    ''' </summary>
    Public Event HostVersionReceived(sVersion As String) Implements IViewerWebsocketHandler.HostVersionReceived

    ''' <summary>
    ''' Raised when SchemaContent has changed.
    ''' </summary>
    Public Event SchemaContentChanged As EventHandler(Of List(Of clsSchemaXAML)) Implements IViewerWebsocketHandler.SchemaContentChanged

#End Region

End Class
