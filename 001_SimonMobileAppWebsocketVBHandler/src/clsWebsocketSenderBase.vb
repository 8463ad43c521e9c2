' Builds JSON requests for the active websocket client and either sends them at once or blocks the
' calling thread until an answer arrives. Every blocking method follows one pattern: attach an
' answer listener, send the request, start a one-second timer that checks the token and a
' deadline, and wait on a ManualResetEventSlim that either side sets; a Finally block then stops
' the timer and detaches everything. Most of them also register a clsCallBackHandler in the
' cache's CachedCallBacks under its CallBackID for the length of the call. Posted values are
' routed through the cache's dictionary: viewer variables are written onto the object locally, and
' all others go out as a viewerpostdk message. Init requests are delegated to clsInitRequest, with
' subclasses supplying the message type and version, and a successful answer is published through
' InitRequestDone.
Imports System.Threading
Imports System.ComponentModel
Imports System.Collections.Concurrent
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports SiMon_Languages
Imports CommunityToolkit.Mvvm.Messaging


''' <summary>
''' Subclasses must supply GetInitRequest and may override GetInitRequestVersion and both
''' SendInitRequest hooks; all other sending logic is shared here.
''' </summary>
Public MustInherit Class clsWebsocketSenderBase
    Implements IWebsocketSender

    ''' <summary>
    ''' Provides CachedCallBacks (pending handlers keyed by callback ID), NewDKCacheDictionary
    ''' (lookup by name) and xNetDKOnStartUp, which the reload wait watches.
    ''' </summary>
    Protected ReadOnly _Cache As clsCacheBase
    ''' <summary>
    ''' Optional and possibly Nothing; every use goes through the null-conditional operator.
    ''' </summary>
    Protected ReadOnly _Logger As ILogger
    ''' <summary>
    ''' Gates the informational log lines in RequestDiagramDataAndWaitForResult; errors are logged
    ''' regardless.
    ''' </summary>
    Protected ReadOnly _Debug As Boolean
    ''' <summary>
    ''' Used only by SendSaveRequestAndWaitForAnswer to listen for IncreaseImportCountMessage as its
    ''' answer signal.
    ''' </summary>
    Protected ReadOnly _Messenger As IMessenger
    ''' <summary>
    ''' Each outgoing message takes its service ID from GetActiveClient and its base from GetWSBase
    ''' at send time, so the active client must already be set when any sender is called.
    ''' </summary>
    Protected ReadOnly _Socket As IWebsocket

    ''' <summary>
    ''' The message type for the init request, read once per SendInitRequestAndWaitForAnswerAsync
    ''' call and handed to clsInitRequest.
    ''' </summary>
    Protected MustOverride Function GetInitRequest() As clsCacheBase.WebsocketMessageType

    Public ReadOnly Property Socket As IWebsocket Implements IWebsocketSender.Socket
        Get
            Return _Socket
        End Get
    End Property

    Public Sub New(cache As clsCacheBase,
                   socket As IWebsocket,
                   websocketMessenger As IMessenger,
                   Optional logger As ILogger = Nothing,
                   Optional debug As Boolean = False)

        _Logger = logger
        _Cache = cache
        _Socket = socket
        _Debug = debug
        _Messenger = websocketMessenger

    End Sub

    ''' <summary>
    ''' Version number handed to clsInitRequest with the init command; subclasses override it when
    ''' their host expects another version.
    ''' </summary>
    Protected Overridable Function GetInitRequestVersion() As Integer

        Return 1

    End Function

    ''' <summary>
    ''' Turns the enum into its description string; if that string is blank, nothing is sent and no
    ''' error is raised. Unlike the string overload, it discards the callback ID.
    ''' </summary>
    Public Sub SendWebsocketRequest(request As clsCacheBase.WebsocketMessageType,
                                    Optional value As String = "",
                                    Optional callBackID As String = "",
                                    Optional nameForValue As String = "value",
                                    Optional paramKeyValues As Dictionary(Of String, String) = Nothing) _
                                    Implements IWebsocketSender.SendWebsocketRequest

        Dim Method As String = request.GetEnumDescription

        If String.IsNullOrWhiteSpace(Method) Then Exit Sub

        SendWebsocketRequest(Method, value, callBackID, nameForValue, paramKeyValues)

    End Sub

    ''' <summary>
    ''' The last generator flag is true only when the whole method name, lowered, equals "postdk" or
    ''' "realtimedk": "PostDK" gives True, while any longer name containing those letters gives
    ''' False. The callback ID is returned unchanged, so it is "" when the caller gave none.
    ''' </summary>
    Public Function SendWebsocketRequest(method As String,
                                         Optional value As String = "",
                                         Optional callbackid As String = "",
                                         Optional nameforvalue As String = "value",
                                         Optional paramKeyValues As Dictionary(Of String, String) = Nothing) _
                                         As String _
                                         Implements IWebsocketSender.SendWebsocketRequest

        Dim request As JObject =
            SiMonWebSocketJObjectHelpers _
            .GenerateJObjectForSiMonWebsocket(
              _Socket.GetActiveClient.WebSocketServiceID,
              method,
              value,
              callbackid,
              nameforvalue,
              paramKeyValues,
              _Socket.GetWSBase,
              False,
              method.ToLower = "postdk" OrElse method.ToLower = "realtimedk")

        ' Sent without waiting; any answer is handled by whoever listens for the callback ID.
        _Socket.SendWebSocket(request)

        Return callbackid

    End Function

    ''' <summary>
    ''' Blocks until an IncreaseImportCountMessage arrives, the deadline passes or the token is
    ''' cancelled, and returns True only in the first case. A waitingInterval of 0 or less sets no
    ''' deadline, so only cancellation can end the wait.
    ''' </summary>
    Public Function SendSaveRequestAndWaitForAnswer(messageType As clsCacheBase.WebsocketMessageType,
                                                    data As String,
                                                    token As CancellationToken,
                                                    Optional waitingInterval As Integer = 10,
                                                    Optional progress As IProgress(Of String) = Nothing,
                                                    Optional valueIdentifier As String = "value") As Boolean _
                                                    Implements IWebsocketSender.SendSaveRequestAndWaitForAnswer

        Dim Result As Boolean

        'create handler for when answer arrives
        Dim xCallBackHandler As New clsCallBackHandler

        ' The handler is parked in CachedCallBacks for this call's duration, but the request below
        ' goes out with an empty callback ID; the answer is recognised only through the messenger.
        Dim xCallBackID As String = xCallBackHandler.CallBackID
        _Cache.CachedCallBacks.TryAdd(xCallBackID, xCallBackHandler)

        ' Set by whichever comes first: the messenger answer, a cancellation seen by the timer, or
        ' the timeout.
        Dim xAllData As ManualResetEventSlim = New ManualResetEventSlim
        Dim xCancelledByTimeout As Boolean = False

        ' Ticks every 1000 ms, so timeout and cancellation are noticed only at the next tick, up
        ' to about a second late.
        Dim xTimer As New Timers.Timer(1000)

        ' Example: waitingInterval 10 puts the deadline ten seconds after this line; since the
        ' request is sent afterwards, the wire time before timeout is slightly shorter.
        Dim xTimeOut As DateTime = If(waitingInterval > 0, Date.Now.AddSeconds(waitingInterval), Date.MaxValue)

        ' A fresh receiver object per call, so Unregister in Finally removes only this call's
        ' registration and not other callers' listeners.
        Dim receiver As New Object

        ' Any IncreaseImportCountMessage counts as the answer; nothing in it is matched against
        ' this request.
        Dim IncreaseImportCountMessageHandler As MessageHandler(Of Object, IncreaseImportCountMessage) =
            Sub(sender, args)

                ' After a timeout, late answers are ignored so Result cannot flip to True once the
                ' timer has ended the wait.
                If xCancelledByTimeout Then Exit Sub

                ' When cancelled, the event is left unset on purpose; Wait(token) itself throws
                ' OperationCanceledException, which the Catch below turns into the cancellation
                ' report.
                If token.IsCancellationRequested Then
                    progress?.Report("Received answer, but operation was cancelled")
                Else
                    progress?.Report("Received answer")
                    Result = True
                    xAllData.Set()
                End If

            End Sub

        ' Stops acting once Result is True. xCancelledByTimeout is set before the event, so the
        ' check after Wait can tell a timeout from a cancellation.
        Dim OntimedeventHandler As Timers.ElapsedEventHandler =
             Sub(sender, e)

                 If Result Then Exit Sub

                 If token.IsCancellationRequested Then
                     progress?.Report("Operation has been cancelled")
                     xAllData.Set()
                 ElseIf e.SignalTime >= xTimeOut Then
                     xCancelledByTimeout = True
                     progress?.Report("Operation timed out")
                     xAllData.Set()
                 End If
             End Sub

        Try

            ' Both listeners are attached before sending so an answer arriving immediately is not
            ' missed.
            AddHandler xTimer.Elapsed, OntimedeventHandler
            _Messenger.Register(Of IncreaseImportCountMessage)(receiver, IncreaseImportCountMessageHandler)

            Dim Method As String = messageType.GetEnumDescription

            Dim Request As JObject = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(
                _Socket.GetActiveClient.WebSocketServiceID,
                Method,
                data,
                "",
                valueIdentifier,
                Nothing,
                _Socket.GetWSBase,
                False,
                False)

            _Socket.SendWebSocket(Request)

            xTimer.Start()

            ' Throws OperationCanceledException if the token is or becomes cancelled; the Catch
            ' below swallows it, so Result stays False.
            xAllData.Wait(token)

            ' Released without timeout and without answer means the timer saw the cancellation
            ' first.
            If Not xCancelledByTimeout AndAlso
               Not Result Then

                progress?.Report("Operation has been cancelled")

            End If

        Catch ex As Exception

            ' Any exception, including a failure while building or sending the request, ends the
            ' call with False instead of propagating.
            progress?.Report("Operation has been cancelled")

        Finally

            ' Runs on every path, so no timer, messenger registration or cached callback outlives
            ' the call.
            xTimer.Stop()
            RemoveHandler xTimer.Elapsed, OntimedeventHandler
            _Messenger.Unregister(Of IncreaseImportCountMessage)(receiver)

            Dim xHandler As clsCallBackHandler = Nothing
            _Cache.CachedCallBacks.TryRemove(xCallBackID, xHandler)

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Blank username or password returns False without contacting the host. Waiting is bounded
    ''' only by the timeout handed to clsLogin, converted from seconds to milliseconds (10 becomes
    ''' 10000); the token plays no part.
    ''' </summary>
    Public Function CheckLoginDataAndWaitForAnswer(username As String,
                                                   password As String,
                                                   token As CancellationToken,
                                                   Optional waitingInterval As Integer = 10) As Boolean _
                                                   Implements IWebsocketSender.CheckLoginDataAndWaitForAnswer

        If String.IsNullOrWhiteSpace(username) Then
            Return False
        ElseIf String.IsNullOrWhiteSpace(password) Then
            Return False
        End If

        Dim xLoginHandler As ILogin = New clsLogin(_Socket,
                                                   waitingInterval * 1000,
                                                   False,
                                                   "ViewerLogin",
                                                   Nothing)

        ' The outcome is reduced to WasSuccessful; other details of the login result are dropped.
        Dim Result As clsHostLoginResultArgs = xLoginHandler.SendAndWaitForLoginRequest(username, password)
        Return Result.WasSuccessful

    End Function

    ''' <summary>
    ''' Copies each returned Binary onto the caller's own clsBilder objects, matched by ID, and
    ''' returns True whenever an answer arrived, even if nothing matched. A Nothing or empty list
    ''' returns False without sending. There is no "0 means endless" rule here: waitingInterval 0
    ''' times out on the first tick.
    ''' </summary>
    Function RequestImageBinariesAndWaitForAnswer(images As List(Of clsBilder),
                                                  token As CancellationToken,
                                                  Optional waitingInterval As Integer = 120,
                                                  Optional progress As IProgress(Of String) = Nothing) As Boolean _
                                                  Implements IWebsocketSender.RequestImageBinariesAndWaitForAnswer

        If images Is Nothing OrElse
           images.Count = 0 Then

            Return False

        End If

        Dim xCallBackHandler As New clsCallBackHandler

        Dim xCallBackID As String = xCallBackHandler.CallBackID
        _Cache.CachedCallBacks.TryAdd(xCallBackID, xCallBackHandler)

        Dim xAllData As ManualResetEventSlim = New ManualResetEventSlim
        Dim xCancelledByTimeout As Boolean = False

        Dim xTimer As New Timers.Timer(1000)

        Dim xTimeOut As DateTime = Date.Now.AddSeconds(waitingInterval)

        '######################

        Dim xGotAnswer As Boolean

        ' Only a ReturnValue change counts. A Nothing property name makes the null-conditional
        ' comparison yield Nothing, which If treats as not true, so it is handled like
        ' ReturnValue.
        Dim xOnPropertyChanged As New PropertyChangedEventHandler(
            Sub(sender, args)

                If xCancelledByTimeout Then Exit Sub

                Dim xPropName As String = args.PropertyName

                If xPropName?.Equals("ReturnValue") = False Then Exit Sub

                ' On cancellation this handler sets the event itself, unlike the save method, but
                ' Wait(token) will already have thrown if the token was cancelled while waiting.
                If token.IsCancellationRequested Then
                    progress?.Report("Received answer, but operation was cancelled")
                    xAllData.Set()
                Else

                    progress?.Report("Received answer")

                    ' Set before the list is processed, so the timer stops acting even if copying
                    ' the binaries throws.
                    xGotAnswer = True

                    Try

                        Dim xReturnValue As Object = xCallBackHandler.ReturnValue

                        ' Only a List(Of clsBilder) is applied; any other return value leaves the
                        ' images untouched but still counts as an answer.
                        If TypeOf xReturnValue Is List(Of clsBilder) Then

                            Dim xImageList As List(Of clsBilder) = DirectCast(xReturnValue, List(Of clsBilder))

                            For Each relevantImage In xImageList

                                Dim im As clsBilder = relevantImage

                                ' Find returns the first image with that ID, so if the caller's
                                ' list holds the same ID twice, only the first copy gets the
                                ' binary; returned items with no match are skipped.
                                Dim img As clsBilder = images.Find(Function(x) x.ID = im.ID)

                                If img Is Nothing Then

                                    'not found, do nothing
                                    Continue For

                                Else

                                    img.Binary = im.Binary

                                End If

                            Next

                        End If

                    Finally

                        ' In Finally so the waiting thread is released even when applying the
                        ' result throws.
                        xAllData.Set()

                    End Try


                End If

            End Sub)

        Dim Ontimedevent As Timers.ElapsedEventHandler =
             Sub(sender, e)

                 ' Once an answer has arrived, later ticks do nothing, so a slow list copy cannot
                 ' be turned into a timeout.
                 If xGotAnswer Then Exit Sub

                 If token.IsCancellationRequested Then
                     progress?.Report("Operation has been cancelled")
                     xAllData.Set()
                 ElseIf e.SignalTime >= xTimeOut Then
                     xCancelledByTimeout = True
                     progress?.Report("Operation timed out")
                     xAllData.Set()
                 End If

             End Sub

        Try

            ' Attached before the request is sent; the callback handler raises PropertyChanged
            ' when its ReturnValue is filled.
            AddHandler xTimer.Elapsed, Ontimedevent
            AddHandler xCallBackHandler.PropertyChanged, xOnPropertyChanged

            ' IDs joined with "|": images with IDs 4, 7 and 9 give "4|7|9".
            Dim RequestID As String = String.Join("|", images.Select(Function(x) x.ID))

            ' Carries the callback ID under which the handler was registered in CachedCallBacks,
            ' tying the answer to this call.
            SendWebsocketRequest(request:=clsCacheBase.WebsocketMessageType.viewerrequestimagebinaries,
                                 value:=RequestID,
                                 callBackID:=xCallBackID,
                                 paramKeyValues:=Nothing)

            xTimer.Start()

            ' There is no Catch here, so a cancellation surfaces to the caller as
            ' OperationCanceledException after the Finally cleanup.
            xAllData.Wait(token)

            If Not xCancelledByTimeout AndAlso Not xGotAnswer Then

                progress?.Report("Operation has been cancelled")

            End If

        Finally

            ' Detaching from the callback handler matters because it may still raise events after
            ' this call has ended.
            xTimer.Stop()
            RemoveHandler xTimer.Elapsed, Ontimedevent
            RemoveHandler xCallBackHandler.PropertyChanged, xOnPropertyChanged

            Dim xHandler As clsCallBackHandler = Nothing
            _Cache.CachedCallBacks.TryRemove(xCallBackID, xHandler)

        End Try

        Return xGotAnswer

    End Function

    ''' <summary>
    ''' Only reports whether any ReturnValue change arrived in time; the returned data is not read
    ''' here, and progress is never reported to. Cancellation while waiting throws
    ''' OperationCanceledException to the caller.
    ''' </summary>
    Public Function RequestDKsAndWaitForAnswer(token As CancellationToken,
                                               Optional waitingInterval As Integer = 120,
                                               Optional progress As IProgress(Of String) = Nothing) _
                                               As Boolean _
                                               Implements IWebsocketSender.RequestDKsAndWaitForAnswer

        Dim xCallBackHandler As New clsCallBackHandler

        Dim xCallBackID As String = xCallBackHandler.CallBackID
        _Cache.CachedCallBacks.TryAdd(xCallBackID, xCallBackHandler)

        Dim xAllData As ManualResetEventSlim = New ManualResetEventSlim
        Dim xCancelledByTimeout As Boolean = False

        Dim xTimer As New Timers.Timer(1000)

        Dim xTimeOut As DateTime = Date.Now.AddSeconds(waitingInterval)

        '######################

        Dim xGotAnswer As Boolean

        ' The same answer and timeout rules as the image request, without applying a result.
        Dim xOnPropertyChanged As New PropertyChangedEventHandler(
            Sub(sender, args)

                If xCancelledByTimeout Then Exit Sub

                Dim xPropName As String = args.PropertyName

                If xPropName?.Equals("ReturnValue") = False Then Exit Sub

                If token.IsCancellationRequested Then
                    xAllData.Set()
                Else

                    xGotAnswer = True

                    xAllData.Set()

                End If

            End Sub)

        Dim Ontimedevent As Timers.ElapsedEventHandler =
             Sub(sender, e)

                 If xGotAnswer Then Exit Sub

                 If token.IsCancellationRequested Then
                     xAllData.Set()
                 ElseIf e.SignalTime >= xTimeOut Then
                     xCancelledByTimeout = True
                     xAllData.Set()
                 End If

             End Sub

        Try

            AddHandler xTimer.Elapsed, Ontimedevent
            AddHandler xCallBackHandler.PropertyChanged, xOnPropertyChanged

            ' No value and no parameters; the request is identified by its message type and
            ' callback ID alone.
            SendWebsocketRequest(request:=clsCacheBase.WebsocketMessageType.viewerrequestdkscomp,
                                 value:=Nothing,
                                 callBackID:=xCallBackID,
                                 paramKeyValues:=Nothing)

            xTimer.Start()

            xAllData.Wait(token)

        Finally

            xTimer.Stop()
            RemoveHandler xTimer.Elapsed, Ontimedevent
            RemoveHandler xCallBackHandler.PropertyChanged, xOnPropertyChanged

            Dim xHandler As clsCallBackHandler = Nothing
            _Cache.CachedCallBacks.TryRemove(xCallBackID, xHandler)

        End Try

        Return xGotAnswer

    End Function

    ''' <summary>
    ''' Success is judged by watching _Cache.xNetDKOnStartUp: its value is reset to "0", the reload
    ''' is sent, and the first ValueChanged decides the result. No callback entry is used. A
    ''' waitingInterval of 0 or less sets no deadline.
    ''' </summary>
    Public Function SendReloadHostRequestAndWaitUntilFinished(token As CancellationToken,
                                                              Optional waitingInterval As Integer = 30,
                                                              Optional progress As IProgress(Of String) = Nothing) As Boolean _
                                                              Implements IWebsocketSender.SendReloadHostRequestAndWaitUntilFinished

        Dim xReloadDK As clsDataKonfig = _Cache.xNetDKOnStartUp


        ' Without that object there is nothing to observe, so no reload is sent.
        If xReloadDK Is Nothing Then

            progress?.Report("Reload: OnStartUp-dk was null")
            Return False

        End If


        Dim xAllData As ManualResetEventSlim = New ManualResetEventSlim
        Dim xSuccessFull As Boolean = False
        Dim xCancelledByTimeout As Boolean = False

        Dim xTimer As New Timers.Timer(1000)

        Dim xTimeOut As DateTime = If(waitingInterval > 0, Date.Now.AddSeconds(waitingInterval), Date.MaxValue)

        ' Reports every change before any other check, so the progress log shows changes that
        ' arrive even after a timeout.
        Dim OnPropertyChangeEventHandler As New PropertyChangedEventHandler(
            Sub(sender, args)

                progress?.Report($"@OnStartUp-DK value change, property name: {args.PropertyName}")

                If xCancelledByTimeout Then Exit Sub

                If token.IsCancellationRequested Then
                    progress?.Report("Reload: Received answer, but operation was cancelled")
                    xAllData.Set()
                Else

                    ' Example: the host writes 1, giving success; a change to any other value
                    ' still releases the wait and returns False.
                    If xReloadDK.lastvalueint = 1 Then

                        progress?.Report("Reload: Received answer")
                        xSuccessFull = True

                    End If

                    xAllData.Set()
                End If

            End Sub)

        ' On cancellation this timer only reports; the wait ends through Wait(token) throwing,
        ' which the inner Catch absorbs.
        Dim OntimedeventHandler As Timers.ElapsedEventHandler =
             Sub(sender, e)

                 If xSuccessFull Then Exit Sub

                 If token.IsCancellationRequested Then
                     progress?.Report("Reload: Operation has been cancelled")
                 ElseIf e.SignalTime >= xTimeOut Then
                     xCancelledByTimeout = True
                     progress?.Report("Reload: Operation timed out")
                     xAllData.Set()
                 End If
             End Sub

        Try


            ' Runs before the handler is attached, so a change event raised by this reset cannot
            ' be taken as the answer, and only a fresh 1 from the host can set success.
            xReloadDK.LastValue = 0.ToString 'set lastvalue to zero for later

            AddHandler xTimer.Elapsed, OntimedeventHandler
            AddHandler xReloadDK.ValueChanged, OnPropertyChangeEventHandler

            ' Sent only after both listeners are attached, so a fast host reply is still seen.
            Call SendReloadHostRequest()

            xTimer.Start()

            ' Cancellation is swallowed here and other exceptions are logged, so the method always
            ' falls through to the report and returns a Boolean.
            Try

                xAllData.Wait(token)

            Catch ex As OperationCanceledException

                'nothing todo

            Catch ex As Exception

                _Logger?.LogError(ex)

            End Try

            ' Released without timeout or success covers cancellation, a change to a value other
            ' than 1, and a logged error.
            If Not xCancelledByTimeout AndAlso Not xSuccessFull Then

                progress?.Report("Reload: Operation has been cancelled")

            End If

        Finally

            xTimer.Stop()
            RemoveHandler xTimer.Elapsed, OntimedeventHandler
            RemoveHandler xReloadDK.ValueChanged, OnPropertyChangeEventHandler

        End Try

        Return xSuccessFull

    End Function

    ''' <summary>
    ''' Fire-and-forget reload with empty value and no callback ID; the wrapper above is the variant
    ''' that waits.
    ''' </summary>
    Public Sub SendReloadHostRequest() _
        Implements IWebsocketSender.SendReloadHostRequest

        Dim Method As String = clsCacheBase.WebsocketMessageType.configreloadhost.GetEnumDescription

        Dim Request As JObject = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(
                _Socket.GetActiveClient.WebSocketServiceID,
                Method,
                "",
                "",
                "value",
                Nothing,
                _Socket.GetWSBase,
                False,
                False)

        _Socket.SendWebSocket(Request)

    End Sub

    ''' <summary>
    ''' If TrySerialize fails, nothing is sent and the host receives no answer.
    ''' </summary>
    Public Sub AnswerHostRequest(Of TValue)(requestId As String, value As TValue) _
        Implements IWebsocketSender.AnswerHostRequest

        Dim xSerializedValue As String = String.Empty
        If Not TrySerialize(Of TValue)(value, xSerializedValue) Then Exit Sub

        AnswerHostRequest(requestId, xSerializedValue)

    End Sub

    ''' <summary>
    ''' The host's request ID goes into the callback ID slot and the answer text is sent under the
    ''' name "d", pairing this answer with the host's pending request.
    ''' </summary>
    Public Sub AnswerHostRequest(requestId As String, answerValue As String) _
        Implements IWebsocketSender.AnswerHostRequest

        Dim Client As String = _Socket.GetActiveClient.WebSocketServiceID
        Dim Method As String = clsCacheBase.WebsocketMessageType.hostclientrequestanswer.GetEnumDescription

        Dim Request As JObject = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(
                Client,
                Method,
                answerValue,
                requestId,
                "d",
                Nothing,
                _Socket.GetWSBase,
                False,
                False)

        _Socket.SendWebSocket(Request)

    End Sub

    ''' <summary>
    ''' Both Double overloads format the number with ToWebsocketString and defer to the matching
    ''' String overload.
    ''' </summary>
    Public Sub PostDKToWebsocket(datakonfigSname As String,
                                 value As Double,
                                 Optional timestamp As String = "") _
                                 Implements IWebsocketSender.PostDKToWebsocket

        Dim xValue As String = value.ToWebsocketString
        PostDKToWebsocket(datakonfigSname, xValue, timestamp)

    End Sub

    Public Sub PostDKToWebsocket(dk As clsDataKonfig,
                                 value As Double,
                                 Optional timestamp As String = "") _
                                 Implements IWebsocketSender.PostDKToWebsocket

        Dim xValue As String = value.ToWebsocketString
        PostDKToWebsocket(dk, xValue, timestamp)

    End Sub

    ''' <summary>
    ''' A name found in NewDKCacheDictionary goes through the object overload, which may keep the
    ''' value local; an unknown name is sent straight to the host.
    ''' </summary>
    Public Sub PostDKToWebsocket(datakonfigSname As String,
                                 value As String,
                                 Optional timestamp As String = "") _
                                 Implements IWebsocketSender.PostDKToWebsocket

        Dim xDK As clsDataKonfig = Nothing

        If _Cache.NewDKCacheDictionary.TryGetValue(datakonfigSname, xDK) Then

            PostDKToWebsocket(xDK, value, timestamp)

        Else

            HandleDKSendWebsocket(datakonfigSname, value, timestamp)

        End If

    End Sub

    ''' <summary>
    ''' Nothing is silently ignored. A ViewerVariable is only stored locally and is never sent to
    ''' the host.
    ''' </summary>
    Public Sub PostDKToWebsocket(dk As clsDataKonfig,
                                 value As String,
                                 Optional timestamp As String = "") _
                                 Implements IWebsocketSender.PostDKToWebsocket

        If dk Is Nothing Then Exit Sub

        If dk.ViewerVariable Then

            HandleDKViewerVariable(dk, value, timestamp)

        Else

            HandleDKSendWebsocket(dk.sName, value, timestamp)

        End If

    End Sub

    ''' <summary>
    ''' Value format is "name|value" or "name|value|time"; for example "Pump1|3.5" plus the
    ''' ToWebsocketString form of a parsed timestamp. A blank or unparsable timestamp is simply
    ''' omitted.
    ''' </summary>
    Private Sub HandleDKSendWebsocket(dksname As String,
                                      value As String,
                                      Optional timestamp As String = "")

        Dim xValue As String = $"{dksname}|{value}"

        Dim xTime As Date = Nothing

        If Not String.IsNullOrWhiteSpace(timestamp) AndAlso
           Date.TryParse(timestamp, xTime) Then

            Dim xTimeStampString As String = xTime.ToWebsocketString
            xValue = $"{xValue}|{xTimeStampString}"

        End If

        ' Sent under the name "d" without a callback ID, so there is no confirmation.
        SendWebsocketRequest(request:=clsCacheBase.WebsocketMessageType.viewerpostdk,
                             value:=xValue,
                             nameForValue:="d",
                             paramKeyValues:=Nothing)

        Dim xMessage As String = $"Sending {clsCacheBase.WebsocketMessageType.viewerpostdk}: {xValue}"

        ' Traces the full value string, including the name and timestamp.
        Trace.TraceInformation(xMessage)

    End Sub

    ''' <summary>
    ''' A blank or unparsable timestamp falls back to the local current time.
    ''' </summary>
    Private Sub HandleDKViewerVariable(dk As clsDataKonfig,
                                       value As String,
                                       Optional timestamp As String = "")

        Dim xTime As Date = Nothing

        If String.IsNullOrWhiteSpace(timestamp) OrElse
           Not Date.TryParse(timestamp, xTime) Then

            xTime = Date.Now

        End If

        ' The time is written before LastValue, so it is already in place when the value
        ' assignment takes effect.
        dk.lastvalueupdate(False, 1) = xTime
        dk.LastValue = value

    End Sub

    ''' <summary>
    ''' Returns the points as a list, which is empty on timeout, on a return value of another type
    ''' or on an empty queue. The token is watched only by the timer because Wait is called without
    ''' it, so cancellation is noticed at the next one-second tick. waitingInterval is in seconds
    ''' and may be fractional.
    ''' </summary>
    Public Function RequestDiagramDataAndWaitForResult(seriesDK As String,
                                                       usedVonDate As Date,
                                                       usedBisDate As Date,
                                                       token As CancellationToken,
                                                       Optional waitingInterval As Double = 60) As List(Of clsValueDate) _
                                                       Implements IWebsocketSender.RequestDiagramDataAndWaitForResult

        Dim xReturn As List(Of clsValueDate) = New List(Of clsValueDate)

        ' Info and the two dates travel with the handler, so whoever fills ReturnValue can see
        ' which series and range were asked for.
        Dim xCallBackHandler As New clsCallBackHandler With {
            .Info = seriesDK,
            .UsedVonDate = usedVonDate,
            .UsedBisDate = usedBisDate
        }

        Dim xCallBackID As String = xCallBackHandler.CallBackID
        _Cache.CachedCallBacks.TryAdd(xCallBackHandler.CallBackID, xCallBackHandler)

        Dim xAllData As ManualResetEventSlim = New ManualResetEventSlim
        Dim xSuccessFull As Boolean = False
        Dim xCancelledByTimeout As Boolean = False

        Dim xTimeOut As DateTime = Date.Now.AddSeconds(waitingInterval)

        '######################

        Dim xOnPropertyChanged As New PropertyChangedEventHandler(
            Sub(sender, args)

                ' Any property change ends the wait because the event is set in Finally; only a
                ' ReturnValue change can also fill the result.
                If xCancelledByTimeout Then Exit Sub

                Try

                    If args.PropertyName.Equals("ReturnValue") Then

                        xSuccessFull = True

                        ' The handler detaches itself and drops its cache entry on the first
                        ' answer; the Finally below repeats both, and the repeated TryRemove just
                        ' returns False.
                        RemoveHandler xCallBackHandler.PropertyChanged, xOnPropertyChanged

                        'remove callbackhandler if no longer needed
                        Dim xRemoveHandler As clsCallBackHandler = Nothing
                        _Cache.CachedCallBacks.TryRemove(xCallBackID, xRemoveHandler)

                        Dim xInfo As String = xCallBackHandler.Info

                        ' A blank Info returns an empty list even though xSuccessFull is already
                        ' True.
                        If String.IsNullOrWhiteSpace(xInfo) Then

                            Exit Sub

                        End If

                        Dim xMessage As String = Resources.received_answer_for_request

                        'Do not add sensitive data
                        Dim xLogMessage As String = String.Format(xMessage, seriesDK, xCallBackHandler.CallBackID)
                        If _Debug Then _Logger?.LogInfo(xLogMessage)


                        Dim xReturnValue As Object = xCallBackHandler.ReturnValue

                        ' Nothing also fails this TypeOf test, so a null ReturnValue returns an
                        ' empty list.
                        If TypeOf xReturnValue IsNot ConcurrentQueue(Of clsValueDate) Then

                            Exit Sub

                        Else

                            Dim xResultQueue As ConcurrentQueue(Of clsValueDate) = DirectCast(xCallBackHandler.ReturnValue, ConcurrentQueue(Of clsValueDate))

                            ' An empty queue is logged only in debug mode and yields an empty
                            ' list, not Nothing.
                            If xResultQueue Is Nothing OrElse
                               xResultQueue.IsEmpty Then

                                Dim xNoAnswerDuringTime As String = Resources.answer_for_request_of_dk

                                'Do not add sensitive data
                                Dim xNoAnswerMessage As String = String.Format(xNoAnswerDuringTime, seriesDK)
                                If _Debug Then _Logger?.LogInfo(xNoAnswerMessage)

                                Exit Sub

                            End If

                            ' Enumerating a ConcurrentQueue takes a snapshot, so items enqueued
                            ' after this point are not included.
                            xReturn.AddRange(xResultQueue)

                        End If

                    End If

                Finally

                    xAllData.Set()

                End Try

            End Sub)

        Dim Ontimedevent As Timers.ElapsedEventHandler =
             Sub(sender, e)

                 ' After an answer, ticks do nothing, so a successful result is never relabelled
                 ' as a timeout.
                 If xSuccessFull Then Exit Sub

                 If token.IsCancellationRequested Then

                     xAllData.Set()

                 ElseIf e.SignalTime >= xTimeOut Then

                     xCancelledByTimeout = True

                     xAllData.Set()

                 End If

             End Sub

        Dim xTimer As New Timers.Timer(1000)

        Try

            AddHandler xTimer.Elapsed, Ontimedevent
            AddHandler xCallBackHandler.PropertyChanged, xOnPropertyChanged

            Dim usableVonDate As String = usedVonDate.ToWebsocketString
            Dim usableBisDate As String = usedBisDate.ToWebsocketString

            ' Example: seriesDK "Flow" with both dates formatted by ToWebsocketString gives
            ' "Flow|<from>|<to>".
            Dim requestString As String = $"{seriesDK}|{usableVonDate}|{usableBisDate}"

            Dim xMessage As String = Resources.request_value_for_datakonfig
            'Check for sensitive data
            Dim xLogMessage As String = String.Format(xMessage, seriesDK, requestString)
            If _Debug Then _Logger?.LogInfo(xLogMessage)

            SendWebsocketRequest(request:=clsCacheBase.WebsocketMessageType.viewerrequestdiagramm,
                                 value:=requestString,
                                 callBackID:=xCallBackHandler.CallBackID,
                                 paramKeyValues:=Nothing)

            xTimer.Start()

            ' Ends only when the event is set by the answer or by the timer; cancellation
            ' therefore never throws here.
            xAllData.Wait()


            ' The timeout is logged only in debug mode; the caller sees just an empty list.
            If xCancelledByTimeout AndAlso _Debug Then

                Dim xMessageTimeOut As String = Resources.request_value_for_datakonfig_timed_out
                'Check for sensitive data
                Dim xTimeOutMessage As String = String.Format(xMessageTimeOut, seriesDK, requestString)
                _Logger?.LogInfo(xTimeOutMessage)

            End If

        Finally

            ' The cache removal here covers the timeout and exception paths, where the handler
            ' never removed itself.
            xTimer.Stop()
            RemoveHandler xTimer.Elapsed, Ontimedevent
            RemoveHandler xCallBackHandler.PropertyChanged, xOnPropertyChanged

            Dim xHandler As clsCallBackHandler = Nothing
            _Cache.CachedCallBacks.TryRemove(xCallBackID, xHandler)

        End Try

        ' xReturn is the list the answer handler filled; it is never Nothing.
        Return xReturn

    End Function

    ''' <summary>
    ''' Raised only after a successful init answer, on whatever thread resumes after the await.
    ''' </summary>
    Public Event InitRequestDone As EventHandler(Of clsWebsocketRequestArgs) Implements IWebsocketSender.InitRequestDone

    ''' <summary>
    ''' Protected so subclasses can publish an init result obtained another way.
    ''' </summary>
    Protected Sub OnInitRequestDone(args As clsWebsocketRequestArgs)

        RaiseEvent InitRequestDone(Me, args)

    End Sub

    ''' <summary>
    ''' Sends the init request without extra parameters; waitingTimeInSeconds is converted to
    ''' milliseconds (100 becomes 100000). A missing or unsuccessful result returns False without
    ''' raising InitRequestDone.
    ''' </summary>
    Public Async Function SendInitRequestAndWaitForAnswerAsync(token As CancellationToken,
                                                               Optional waitingTimeInSeconds As Integer = 100,
                                                               Optional progress As IProgress(Of ProgressArgs) = Nothing) _
                                                               As Task(Of Boolean) _
                                                               Implements IWebsocketSender.SendInitRequestAndWaitForAnswerAsync

        Dim xRequestedCommand As clsCacheBase.WebsocketMessageType = GetInitRequest()
        Dim xVersion As Integer = GetInitRequestVersion()


        Dim xRequestHandler As New clsInitRequest(
            _Socket,
            xRequestedCommand,
            xVersion,
            token,
            progress,
            waitingTimeInSeconds * 1000)

        Trace.TraceInformation("Sending init-request and waiting {0}s for answer", waitingTimeInSeconds)

        Dim xInitHandlerResult As clsInitRequestResultArgs = Await SendInitRequest(xRequestHandler)

        If xInitHandlerResult Is Nothing Then

            Trace.TraceInformation("Did not receive an answer")
            Return False

        ElseIf xInitHandlerResult.WasSuccessful Then

            Trace.TraceInformation("Received successful response")

            Dim xResult As JObject = xInitHandlerResult.AnswerItem
            Dim xValue As String = xInitHandlerResult.AnswerText

            ' The answer's JObject and text are wrapped with the cache and socket, so subscribers
            ' to InitRequestDone receive a complete context.
            Dim xRequestArgs As clsWebsocketRequestArgs = clsWebsocketRequestArgs.GenerateRequestArgs(_Cache, _Socket, xResult, xValue, Nothing)

            ' Raised before returning True, so subscribers have handled the answer by the time the
            ' awaiting caller continues.
            OnInitRequestDone(xRequestArgs)

            Return True

        Else

            Return False

        End If
    End Function

    ''' <summary>
    ''' Like the parameterless overload, but adds clientInfo if it isn't blank and clientVersion
    ''' taken from this assembly's file version; either key is left out when its value is blank, so
    ''' the dictionary may be empty.
    ''' </summary>
    Public Async Function SendInitRequestAndWaitForAnswerAsync(clientInfo As String,
                                                               token As CancellationToken,
                                                               Optional waitingTimeInSeconds As Integer = 100,
                                                               Optional progress As IProgress(Of ProgressArgs) = Nothing) _
                                                               As Task(Of Boolean) _
                                                               Implements IWebsocketSender.SendInitRequestAndWaitForAnswerAsync

        Dim xRequestedCommand As clsCacheBase.WebsocketMessageType = GetInitRequest()
        Dim xVersion As Integer = GetInitRequestVersion()

        Dim xRequestHandler As New clsInitRequest(
            _Socket,
            xRequestedCommand,
            xVersion,
            token,
            progress,
            waitingTimeInSeconds * 1000)

        Trace.TraceInformation("Sending init-request and waiting {0}s for answer", waitingTimeInSeconds)

        Dim requestParameter As Dictionary(Of String, String) = New Dictionary(Of String, String)

        If Not String.IsNullOrWhiteSpace(clientInfo) Then
            requestParameter.Add("clientInfo", clientInfo)
        End If

        Try
            ' GetExecutingAssembly returns the assembly holding this class, so the version
            ' reported is this library's file version, not necessarily the host application's.
            Dim Assembly = Reflection.Assembly.GetExecutingAssembly
            Dim FileVersion As FileVersionInfo = FileVersionInfo.GetVersionInfo(Assembly.Location)
            Dim Version As String = FileVersion.FileVersion?.ToString

            If Not String.IsNullOrWhiteSpace(Version) Then
                requestParameter.Add("clientVersion", Version)
            End If
        Catch ex As Exception
            Trace.TraceError("Error while evaluating version: {0}", ex)
        End Try

        Dim xInitHandlerResult As clsInitRequestResultArgs =
            Await SendInitRequest(initRequestHandler:=xRequestHandler,
                                  requestParameter:=requestParameter)

        If xInitHandlerResult Is Nothing Then

            Trace.TraceInformation("Did not receive an answer")

            Return False

        ElseIf xInitHandlerResult.WasSuccessful Then

            Trace.TraceInformation("Received successful response")

            Dim xResult As JObject = xInitHandlerResult.AnswerItem
            Dim xValue As String = xInitHandlerResult.AnswerText

            Dim xRequestArgs As clsWebsocketRequestArgs = clsWebsocketRequestArgs.GenerateRequestArgs(_Cache, _Socket, xResult, xValue, Nothing)

            OnInitRequestDone(xRequestArgs)

            Return True

        Else

            Return False

        End If
    End Function

    ''' <summary>
    ''' The same as the clientInfo overload, except that the caller supplies clientVersion and no
    ''' assembly lookup is made.
    ''' </summary>
    Public Async Function SendInitRequestAndWaitForAnswerAsync(clientInfo As String,
                                                               clientVersion As String,
                                                               token As CancellationToken,
                                                               Optional waitingTimeInSeconds As Integer = 100,
                                                               Optional progress As IProgress(Of ProgressArgs) = Nothing) _
                                                               As Task(Of Boolean) _
                                                               Implements IWebsocketSender.SendInitRequestAndWaitForAnswerAsync

        Dim xRequestedCommand As clsCacheBase.WebsocketMessageType = GetInitRequest()
        Dim xVersion As Integer = GetInitRequestVersion()

        Dim xRequestHandler As New clsInitRequest(
            _Socket,
            xRequestedCommand,
            xVersion,
            token,
            progress,
            waitingTimeInSeconds * 1000)

        Trace.TraceInformation("Sending init-request and waiting {0}s for answer", waitingTimeInSeconds)

        Dim requestParameter As Dictionary(Of String, String) = New Dictionary(Of String, String)

        If Not String.IsNullOrWhiteSpace(clientInfo) Then
            requestParameter.Add("clientInfo", clientInfo)
        End If

        If Not String.IsNullOrWhiteSpace(clientVersion) Then
            requestParameter.Add("clientVersion", clientVersion)
        End If

        Dim xInitHandlerResult As clsInitRequestResultArgs =
            Await SendInitRequest(initRequestHandler:=xRequestHandler,
                                  requestParameter:=requestParameter)

        If xInitHandlerResult Is Nothing Then

            Trace.TraceInformation("Did not receive an answer")

            Return False

        ElseIf xInitHandlerResult.WasSuccessful Then

            Trace.TraceInformation("Received successful response")

            Dim xResult As JObject = xInitHandlerResult.AnswerItem
            Dim xValue As String = xInitHandlerResult.AnswerText

            Dim xRequestArgs As clsWebsocketRequestArgs = clsWebsocketRequestArgs.GenerateRequestArgs(_Cache, _Socket, xResult, xValue, Nothing)

            OnInitRequestDone(xRequestArgs)

            Return True

        Else

            Return False

        End If
    End Function

    ''' <summary>
    ''' Overridable hook that lets subclasses change how the prepared clsInitRequest is sent and
    ''' awaited; Nothing from it is treated by callers as "no answer".
    ''' </summary>
    Protected Overridable Async Function SendInitRequest(initRequestHandler As clsInitRequest) As Task(Of clsInitRequestResultArgs)

        Dim xInitHandlerResult As clsInitRequestResultArgs =
            Await initRequestHandler.SendAndWaitForInitRequestAsync()

        Return xInitHandlerResult

    End Function

    ''' <summary>
    ''' Overload used when request parameters exist; the dictionary is passed through as given, even
    ''' when empty.
    ''' </summary>
    Protected Overridable Async Function SendInitRequest(initRequestHandler As clsInitRequest, requestParameter As Dictionary(Of String, String)) As Task(Of clsInitRequestResultArgs)

        Dim xInitHandlerResult As clsInitRequestResultArgs =
            Await initRequestHandler.SendAndWaitForInitRequestAsync(requestParameter)

        Return xInitHandlerResult

    End Function


End Class
