' Receives JSON text frames from a websocket, reads the message type from "m" and an optional
' callback id from "c_id", and dispatches each frame to the synchronous and asynchronous handlers
' registered for that type. Derived classes supply the handler maps through GetRequestHandler and
' GetAsyncRequestHandler, and create the sender through the protected InitWebsocketSender(cache).
' The public InitWebsocketSender fills the maps and creates the sender once, under a semaphore.
' Shared handlers convert real-time values into cached data configurations and merge incoming
' configuration lists into the cache dictionary. CleanUp detaches the socket events, closes the
' socket and detaches from the sender.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Text.Json
Imports System.Threading
Imports CommunityToolkit.Mvvm.Messaging
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports SiMon_Classes.WebsocketDKParser
Imports SiMon_Classes.modCultureExtensions
Imports SiMon_Classes.modWebsocket
Imports SiMon_Languages.Language
Imports WebSockets.Common
Imports WebSockets.Events

Public MustInherit Class clsWebsocketHandlerBase
    Implements IWebsocketHandler

    Public Delegate Sub WebsocketRequestHandler(args As clsWebsocketRequestArgs)
    Public Delegate Function WebsocketAsyncRequestHandler(args As clsWebsocketRequestArgs) As Task

    ''' <summary>
    ''' Keys must be lower case, because Socket_TextReceived lowercases "m" before the lookup, so a
    ''' key with capitals never matches. Entries are assigned by index, so a repeated key keeps the
    ''' last handler.
    ''' </summary>
    protected ReadOnly _AvailableHandler As New Dictionary(Of String, WebsocketRequestHandler)
    ''' <summary>
    ''' A message type may have entries here and in _AvailableHandler; both then run, the
    ''' synchronous one first.
    ''' </summary>
    protected ReadOnly _AvailableAsyncHandler As New Dictionary(Of String, WebsocketAsyncRequestHandler)
    protected ReadOnly _Cache As clsCacheBase
    protected ReadOnly _Socket As IWebsocket
    protected ReadOnly _Messenger As IMessenger
    protected ReadOnly _Logger As ILogger
    protected ReadOnly _Debug As Boolean

    ''' <summary>
    ''' The one-slot semaphore and _SenderIsInitialised form a double-checked guard. The flag is
    ''' read once without the lock as a fast path and once inside it.
    ''' </summary>
    Protected _SenderInitialiseSemaphore As New SemaphoreSlim(1, 1)
    Protected _SenderIsInitialised As Boolean

    ''' <summary>
    ''' Called once per successful initialisation, after both handler maps are filled and
    ''' BeforeWebsocketSenderInit has run.
    ''' </summary>
    Protected MustOverride Function InitWebsocketSender(cache As clsCacheBase) As IWebsocketSender
    ''' <summary>
    ''' May be called more than once, from the constructor when ensureHandlers is set and again
    ''' during initialisation. Repeated results overwrite the same keys instead of throwing.
    ''' </summary>
    Protected MustOverride Function GetRequestHandler() As Dictionary(Of String, WebsocketRequestHandler)
    ''' <summary>
    ''' Runs once, on the first InitRequestDone from a clsWebsocketSenderBase sender, because
    ''' Sender_InitRequestDone unsubscribes itself before calling it.
    ''' </summary>
    Protected MustOverride Sub OnInitRequestDone(sender As Object, e As clsWebsocketRequestArgs)

    Public ReadOnly Property Socket As IWebsocket Implements IWebsocketHandler.Socket
        Get
            Return _Socket
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing until InitWebsocketSender finishes, which is why CleanUp checks it.
    ''' </summary>
    Public Property Sender As IWebsocketSender Implements IWebsocketHandler.Sender

    Public Sub New(ByVal cache As clsCacheBase, ByVal socket As IWebsocket, ByVal messenger As IMessenger,
                   Optional logger As ILogger = Nothing, Optional debug As Boolean = False, Optional initSender As Boolean = True,
                   Optional ensureHandlers As Boolean = False)
        _Cache = cache
        _Socket = socket
        _Messenger = messenger
        _Logger = logger
        _Debug = debug
        ' Events are subscribed before any handler is registered. Frames that arrive before
        ' initialisation are parsed, find no entry and are dropped.
        AddHandler _Socket.TextReceived, AddressOf Socket_TextReceived
        AddHandler _Socket.ConnectionStateChanged, AddressOf OnWebsocketConnectionStateChanged
        AddHandler _Socket.ConnectionInformationAsEnumChanged, AddressOf OnConnectionInformationAsEnumChanged
        ' With initSender False, the sender is never created here. ensureHandlers True fills only
        ' the synchronous map; ensureHandlers False leaves both maps empty until
        ' InitWebsocketSender is called.
        If Not initSender Then
            If ensureHandlers Then
                AddAllRequestHandler()
            End If
            Return
        End If
        InitWebsocketSender()
    End Sub

    Public Sub InitWebsocketSender() Implements IWebsocketHandler.InitWebsocketSender
        If _SenderIsInitialised Then Return

        Try
            _SenderInitialiseSemaphore.Wait()
            ' A caller that waited while another thread initialised returns here without creating
            ' a second sender.
            If _SenderIsInitialised Then Return

            AddAllRequestHandler()
            Dim handlerDic = GetAsyncRequestHandler()
            For Each kvp In handlerDic
                _AvailableAsyncHandler(kvp.Key) = kvp.Value
            Next
            BeforeWebsocketSenderInit()
            Sender = InitWebsocketSender(_Cache)
            AddHandler Sender.InitRequestDone, AddressOf Sender_InitRequestDone
            ' The flag is set only after every step succeeds. If a step throws, a later call
            ' retries, and handler entries that were already added are overwritten on the retry.
            _SenderIsInitialised = True
        Finally
            _SenderInitialiseSemaphore.Release()
        End Try
    End Sub


    ''' <summary>
    ''' This maps the GetRequestHandler() to the _AvailableHandler. KeysValues of need to already be available
    ''' when GetRequestHandler wants to return them. Since this method, at first, references keys of child attributes
    ''' that might not be initialized at the time of _AvailableHander reference, then GetRequestHandler needs to be
    ''' overridden and return the target Dictionary in this overriden VB.
    ''' </summary>
    Public Sub AddAllRequestHandler()
        ' Entries are merged into the existing map, so keys missing from GetRequestHandler keep
        ' their earlier handlers.
        For Each kvp In GetRequestHandler()
            _AvailableHandler(kvp.Key) = kvp.Value
        Next
    End Sub

    ''' <summary>
    ''' _SenderIsInitialised is not reset here, so a later InitWebsocketSender call returns without
    ''' creating a new sender.
    ''' </summary>
    Public Sub CleanUp() Implements IWebsocketHandler.CleanUp
        If _Socket IsNot Nothing Then
            RemoveHandler _Socket.TextReceived, AddressOf Socket_TextReceived
            RemoveHandler _Socket.ConnectionStateChanged, AddressOf OnWebsocketConnectionStateChanged
            RemoveHandler _Socket.ConnectionInformationAsEnumChanged, AddressOf OnConnectionInformationAsEnumChanged
            _Socket.ManuallyClose()
        End If
        If Sender Is Nothing Then Return
        RemoveHandler Sender.InitRequestDone, AddressOf Sender_InitRequestDone
    End Sub

#Region "Overridable init"
    ''' <summary>
    ''' The default is empty, so a subclass that does not override this has only synchronous
    ''' handlers.
    ''' </summary>
    Protected Overridable Function GetAsyncRequestHandler() As Dictionary(Of String, WebsocketAsyncRequestHandler)
        Return New Dictionary(Of String, WebsocketAsyncRequestHandler)
    End Function

    Protected Overridable Sub BeforeWebsocketSenderInit()

    End Sub

    Protected Overridable Sub OnWebsocketConnectionStateChanged(sender As Object, isConnected As Boolean)

    End Sub

    Protected Overridable Sub OnConnectionInformationAsEnumChanged(sender As Object, e As enumConnectionInformation)

    End Sub

    ''' <summary>
    ''' Runs for every frame that has an "m" value, before either handler. It receives the same args
    ''' instance the handlers get, so changes made here are visible to them.
    ''' </summary>
    Protected Overridable Sub BeforeSendingRequestMethod(args As clsWebsocketRequestArgs)

    End Sub
#End Region


    ''' <summary>
    ''' An Async Sub is used because this is an event handler. The Try also covers the awaited async
    ''' handler, so its exceptions are logged instead of escaping the event.
    ''' </summary>
    Private Async Sub Socket_TextReceived(sender As Object, e As TextFrameEventArgs)
        Try
            Dim content As String = e.Text
            ' Text that is not a JSON object fails here. An array fails the cast and "null" fails
            ' at GetValue. Both end in the Catch and are logged.
            Dim myJObject As JObject = CType(Newtonsoft.Json.JsonConvert.
                    DeserializeObject(content), JObject)

            Dim callBackID As JToken = myJObject.GetValue("c_id")

            Dim myType As JToken = myJObject.GetValue("m")

            ' dataItem carries only "c_id", when present, into GenerateRequestArgs.
            Dim dataItem As New JObject

            ' Frames without "m" are dropped without logging.
            If myType Is Nothing Then Return
            If callBackID IsNot Nothing Then dataItem.Add("c_id", callBackID.ToString)

            ' For example "m":"RealTimeDK" becomes the lookup key "realtimedk".
            Dim dataItemType As String = myType.ToString.ToLower
            Dim args As clsWebsocketRequestArgs = clsWebsocketRequestArgs.GenerateRequestArgs(_Cache, _Socket, myJObject, content, dataItem)

            Dim mappedHandler As WebsocketRequestHandler = Nothing
            Dim mappedAsyncHandler As WebsocketAsyncRequestHandler = Nothing
            BeforeSendingRequestMethod(args)

            If _AvailableHandler.TryGetValue(dataItemType, mappedHandler) Then
                mappedHandler.Invoke(args)
            End If

            If _AvailableAsyncHandler.TryGetValue(dataItemType, mappedAsyncHandler) Then
                Await mappedAsyncHandler.Invoke(args)
            End If
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' A sender of another type is ignored and stays subscribed, so OnInitRequestDone is not called
    ''' for it.
    ''' </summary>
    Private Sub Sender_InitRequestDone(sender As Object, e As clsWebsocketRequestArgs)
        If TypeOf sender IsNot clsWebsocketSenderBase Then Return
        Dim senderBase As clsWebsocketSenderBase = CType(sender, clsWebsocketSenderBase)

        RemoveHandler senderBase.InitRequestDone, AddressOf Sender_InitRequestDone

        OnInitRequestDone(sender, e)
    End Sub

    Protected Sub LogError(ex As Exception)
        ' With no logger, errors are dropped silently.
        _Logger?.LogError(ex)
    End Sub

#Region "Handler Methods"
    ''' <summary>
    ''' Handler form that discards the parsed result and the success flag.
    ''' </summary>
    Protected Shared Sub RealTimeDK(args As clsWebsocketRequestArgs)
        TryHandleRealTimeDK(args, Nothing)
    End Sub

    ''' <summary>
    ''' ParseRealTimeDK splits "d" into the configuration, its value text and its time. False means
    ''' that split failed, and result stays Nothing. Once it succeeds, the value is converted by
    ''' valuetyp. Conversion errors and the _nix or unknown types throw instead of returning False.
    ''' </summary>
    Protected Shared Function TryHandleRealTimeDK(args As clsWebsocketRequestArgs,
                                                  ByRef result As RealTimeDKResult) As Boolean

        Dim d As String = TryReadData(args.DataItem, "d")
        result = Nothing

        Dim dk As clsDataKonfig = Nothing
        Dim dataValueString As String = Nothing
        Dim dataTime As DateTime
        Dim lastValueArr As String() = Nothing

        If ParseRealTimeDK(d, args.Cache, dk, dataValueString, dataTime, lastValueArr) = False Then
            Return False
        End If

        Dim parsedValue As Object

        Select Case dk.valuetyp
            Case clsDataKonfig.DataKonfigTyp._Bool
                ' Booleans arrive as integer text: "1" gives 1. Text such as "true" throws a
                ' FormatException.
                Dim intValue = Integer.Parse(dataValueString)
                dk.lastvaluebool(False) = intValue
                parsedValue = intValue
            Case clsDataKonfig.DataKonfigTyp._Integer
                Dim intValue = Integer.Parse(dataValueString)
                dk.lastvalueint(False) = intValue
                parsedValue = intValue
            Case clsDataKonfig.DataKonfigTyp._Numeric
                ' Parsed with _WebsocketCulture instead of the device culture, so the decimal
                ' separator does not depend on the device's settings.
                Dim doubleValue = Double.Parse(dataValueString, _WebsocketCulture)
                dk.lastvaluenumeric(False) = doubleValue
                parsedValue = doubleValue
            Case clsDataKonfig.DataKonfigTyp._String,
                 clsDataKonfig.DataKonfigTyp._String
                dk.lastvaluetext(False) = dataValueString
                parsedValue = dataValueString
            Case clsDataKonfig.DataKonfigTyp._DateTime
                Dim datetimeValue = DateTime.Parse(dataValueString, _WebsocketCulture)
                dk.lastvaluedatetime(False) = datetimeValue
                parsedValue = datetimeValue
            Case clsDataKonfig.DataKonfigTyp._nix
                Throw New InvalidOperationException($"Dk with type: {dk.valuetyp}")
            Case Else
                Throw New InvalidOperationException($"Dk with unknown type: {dk.valuetyp}")
        End Select

        ' Each branch parses before it assigns, so an exception leaves dk unchanged. The timestamp
        ' is written only after the value is stored.
        dk.lastvalueupdate = dataTime
        result = New RealTimeDKResult(dk, parsedValue, dataTime)

        Return True
    End Function

    Protected Shared Sub RealTimeDKBase64(args As clsWebsocketRequestArgs)
        TryHandleRealTimeDKBase64(args, Nothing)
    End Sub

    ''' <summary>
    ''' Same conversion as TryHandleRealTimeDK, but the value in "d" is Base64-decoded and the
    ''' configuration is named in "dk". It returns False when "dk" is missing or not in
    ''' NewDKCacheDictionary.
    ''' </summary>
    Protected Shared Function TryHandleRealTimeDKBase64(args As clsWebsocketRequestArgs, ByRef result As RealTimeDKResult) As Boolean
        Dim stringValue As String = TryReadData(args.DataItem, "d")
        result = Nothing
        stringValue = FromBase64(stringValue)

        Dim dk As clsDataKonfig = Nothing
        Dim dataTime As DateTime = Date.Now

        If Not args.DataItem.ContainsKey("dk") Then Return False
        Dim dkName As String = args.DataItem("dk").ToString

        If Not args.Cache.NewDKCacheDictionary.TryGetValue(dkName, dk) Then Return False
        If args.DataItem.ContainsKey("dt") Then
            ' An unparsable "dt" falls back to the current time instead of failing the update.
            If Not Date.TryParse(args.DataItem("dt").ToString, dataTime) Then dataTime = Date.Now
        End If

        Dim parsedValue As Object

        Select Case dk.valuetyp
            Case clsDataKonfig.DataKonfigTyp._Bool
                Dim intValue = Integer.Parse(stringValue)
                dk.lastvaluebool(False) = intValue
                parsedValue = intValue
            Case clsDataKonfig.DataKonfigTyp._Integer
                Dim intValue = Integer.Parse(stringValue)
                dk.lastvalueint(False) = intValue
                parsedValue = intValue
            Case clsDataKonfig.DataKonfigTyp._Numeric
                Dim doubleValue = Double.Parse(stringValue, _WebsocketCulture)
                dk.lastvaluenumeric(False) = doubleValue
                parsedValue = doubleValue
            Case clsDataKonfig.DataKonfigTyp._String,
                 clsDataKonfig.DataKonfigTyp._String
                dk.lastvaluetext(False) = stringValue
                parsedValue = stringValue
            Case clsDataKonfig.DataKonfigTyp._DateTime
                Dim datetimeValue = DateTime.Parse(stringValue, _WebsocketCulture)
                dk.lastvaluedatetime(False) = datetimeValue
                parsedValue = datetimeValue
            Case clsDataKonfig.DataKonfigTyp._nix
                Throw New InvalidOperationException($"Dk with type: {dk.valuetyp}")
            Case Else
                Throw New InvalidOperationException($"Dk with unknown type: {dk.valuetyp}")
        End Select

        dk.lastvalueupdate = dataTime
        result = New RealTimeDKResult(dk, parsedValue, dataTime)

        Return True
    End Function

    ''' <summary>
    ''' Merges the incoming configurations. Then, if the frame carried a callback id that is
    ''' registered in CachedCallBacks, it sets that callback's ReturnValue. Unknown ids are ignored.
    ''' </summary>
    Protected Shared Sub HandleRequestDKsComp(args As clsWebsocketRequestArgs)
        HandleRequestDKsCompRequestReturnCreatedDKs(args)

        If args.CallBackID Is Nothing Then Return

        Dim callBackHandler As New clsCallBackHandler
        If Not args.Cache.CachedCallBacks.TryGetValue(args.CallBackID.ToString, callBackHandler) Then Return

        callBackHandler.ReturnValue = "123"
    End Sub

    ''' <summary>
    ''' Returns only the configurations that were new to the cache. The list is empty when
    ''' "datenpunkte" is missing, empty or cannot be read. Names already cached are updated in
    ''' place, so existing references stay valid.
    ''' </summary>
    Protected Shared Function HandleRequestDKsCompRequestReturnCreatedDKs(args As clsWebsocketRequestArgs) As List(Of clsDataKonfig)
        Dim dataItem As JObject = args.DataItem
        Dim cache As clsCacheBase = args.Cache
        Dim createdDKs As New List(Of clsDataKonfig)

        '----------------------------------
        'Neue Datenkonfigurationen anlegen
        '----------------------------------
        Dim collection As ObservableCollection(Of clsDataKonfig) = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of clsDataKonfig))(dataItem, "datenpunkte")

        If collection Is Nothing OrElse collection.Count = 0 Then Return createdDKs

        For Each dk In collection
            '-- Suchen ob 
            '-- dpname bereits enthalten
            Dim fnddk As clsDataKonfig = Nothing

            If Not cache.NewDKCacheDictionary.TryGetValue(dk.sName, fnddk) Then
                '-- nein, also hinzufügen
                cache.NewDKCacheDictionary.TryAdd(dk.sName, dk)
                createdDKs.Add(dk)
                Continue For
            End If

            '-- ja, also nur aktualisieren
            fnddk.valuetyp = dk.valuetyp
            Select Case fnddk.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    fnddk.lastvaluebool = dk.lastvaluebool
                Case clsDataKonfig.DataKonfigTyp._Integer
                    fnddk.lastvalueint = dk.lastvalueint
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    fnddk.lastvaluenumeric = dk.lastvaluenumeric
                Case clsDataKonfig.DataKonfigTyp._String
                    fnddk.lastvaluetext = dk.LastValue
                Case clsDataKonfig.DataKonfigTyp._String
                    fnddk.lastvaluetext = dk.LastValue
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    fnddk.lastvaluedatetime = dk.lastvaluedatetime
                Case clsDataKonfig.DataKonfigTyp._nix
                    '-- nix
            End Select
            ' The update time is copied for every type, including _nix.
            fnddk.lastvalueupdate = dk.lastvalueupdate

            '-- methode nutzen um lokale speicherung zu ermöglichen
            cache.OverrideDKProperties(fnddk, dk)
        Next

        Return createdDKs
    End Function

    ''' <summary>
    ''' Uses the third element as the update time when there are at least three parts and
    ''' FromWebsocketToDateTime returns a value. For example, {name, "12"} has only two parts, so
    ''' the current time is used.
    ''' </summary>
    Friend Shared Sub SetLastValueUpdate(outDK As clsDataKonfig, splittedValues() As String)
        Dim hasUpdateTime As Boolean = splittedValues IsNot Nothing AndAlso Not splittedValues.Length < 3
        Dim hasParsedUpdateTime As Boolean = False
        Dim updateTime As DateTime?

        If hasUpdateTime Then
            Dim updateTimeString As String = splittedValues(2)
            updateTime = FromWebsocketToDateTime(updateTimeString)
            If updateTime.HasValue Then hasParsedUpdateTime = True
        End If

        If Not hasUpdateTime OrElse Not hasParsedUpdateTime Then updateTime = Date.Now
        outDK.lastvalueupdate = If(updateTime, Date.Now)
    End Sub

    ''' <summary>
    ''' Sets the partner version on the active client from "d". A missing args, socket, client or
    ''' "d" returns without change, and a non-numeric "d" throws in CDbl.
    ''' </summary>
    Protected Shared Sub ChangeWebsocketVersion(args As clsWebsocketRequestArgs)
        Dim socket As WebSocketBase = args?.Socket?.GetActiveClient()
        Dim dataObject As JToken = args?.DataItem?.GetValue("d")
        If socket Is Nothing OrElse dataObject Is Nothing Then Return

        Dim websocketVersion As Double = CDbl(dataObject)
        socket.PartnerWebsocketVersion = websocketVersion
    End Sub
#End Region



    ''' <summary>
    ''' These overloads forward to modWebsocket unchanged, so subclasses can call them without
    ''' qualifying the module.
    ''' </summary>
    Protected Shared Sub UpdateCollectionIfKeyExists(Of T)(targetCollection As ObservableCollection(Of T),
                                                          dataObject As JObject,
                                                          dataIdentifier As String,
                                                          Optional logger As ILogger = Nothing)
        modWebsocket.UpdateCollectionIfKeyExists(Of T)(targetCollection,
                                                          dataObject,
                                                          dataIdentifier,
                                                          logger)
    End Sub

    Protected Shared Sub UpdateCollectionIfKeyExists(Of T)(targetCollection As ObservableCollection(Of T),
                                                          dataObject As JObject,
                                                          dataIdentifier As String,
                                                          loggingAction As Action(Of String))
        modWebsocket.UpdateCollectionIfKeyExists(Of T)(targetCollection,
                                                       dataObject,
                                                       dataIdentifier,
                                                       loggingAction)
    End Sub

    Protected Shared Sub UpdateCollectionIfKeyExists(targetCollection As ConcurrentDictionary(Of String, clsDataKonfig),
                                                          dataObject As JObject,
                                                          dataIdentifier As String,
                                                          Optional logger As ILogger = Nothing, Optional isSecondDictionary As Boolean = False)
        modWebsocket.UpdateCollectionIfKeyExists(targetCollection,
                                                          dataObject,
                                                          dataIdentifier,
                                                          logger,
                                                          isSecondDictionary)
    End Sub

    Protected Shared Sub UpdateCollectionIfKeyExists(targetCollection As ConcurrentDictionary(Of String, clsDataKonfig),
                                                          dataObject As JObject,
                                                          dataIdentifier As String,
                                                          loggingAction As Action(Of String))
        modWebsocket.UpdateCollectionIfKeyExists(targetCollection,
                                                          dataObject,
                                                          dataIdentifier,
                                                          loggingAction)
    End Sub

    Protected Shared Sub UpdateCollectionsIfKeyExists(datakonfigCollections As List(Of DatakonfigCollection), dataObject As JObject, dataIdentifier As String, Optional logger As ILogger = Nothing)
        modWebsocket.UpdateCollectionsIfKeyExists(datakonfigCollections, dataObject, dataIdentifier, logger)
    End Sub

    Protected Shared Sub UpdateMyCollection(Of T)(myTargetCollection As BlockingCollection(Of T), mySourceCollection As ObservableCollection(Of T))
        modWebsocket.UpdateMyCollection(Of T)(myTargetCollection, mySourceCollection)
    End Sub

    Protected Shared Sub UpdateMyCollection(myTargetCollection As ConcurrentDictionary(Of String, clsDataKonfig), mySourceCollection As ObservableCollection(Of clsDataKonfig), Optional isSecondDictionary As Boolean = False)
        modWebsocket.UpdateMyCollection(myTargetCollection, mySourceCollection, isSecondDictionary)
    End Sub

    ''' <summary>
    ''' Forwards to modWebsocket with the same type argument.
    ''' HandleRequestDKsCompRequestReturnCreatedDKs treats a Nothing result as no data.
    ''' </summary>
    Protected Shared Function TryReadDataDecompressAndDeserialize(Of TOut)(dataItem As JObject, dataIdentifier As String) As TOut
        Return modWebsocket.TryReadDataDecompressAndDeserialize(Of TOut)(dataItem, dataIdentifier)
    End Function
End Class

''' <summary>
''' Immutable snapshot returned by the TryHandleRealTimeDK methods. UpdatedValue holds an Integer
''' (also used for booleans), a Double, a String or a DateTime, chosen by the configuration's
''' valuetyp.
''' </summary>
Public Class RealTimeDKResult
    Public Sub New(datakonfig As clsDataKonfig, updatedValue As Object, updatedDate As Date)
        _Datakonfig = datakonfig
        _UpdatedValue = updatedValue
        _UpdatedDate = updatedDate
    End Sub

    Public ReadOnly Property Datakonfig As clsDataKonfig
    Public ReadOnly Property UpdatedValue As Object
    Public ReadOnly Property UpdatedDate As Date
End Class
