' Fans data-point values and other JSON messages out from this host over several kinds of
' websocket connection. These are webserver clients, punch-through clients, configured websocket
' connectors, redundancy hosts and a router client, all of which are taken from the shared
' websocket cache at send time. SendDKToWebsocket is the main path: it checks the debug level and
' the push toggle, builds the client, host and router message variants once, then visits each
' connection kind in turn. Per-connection failures are swallowed so one broken socket does not
' stop the rest, while the public methods report overall success or failure as a
' WebsocketSendingResult. Several module and request/answer methods only log and return a "Not
' supported" failure.
Imports System.Threading
Imports System.Collections.ObjectModel
Imports SiMon_Classes
Imports System.Runtime.CompilerServices
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Common.Interfaces
Imports WebSockets.Common
Imports WebSockets.Server
Imports Newtonsoft.Json.Linq

Public Class HostWebsocketSender
    Implements IHostWebsocketSender
    ''' <summary>
    ''' Data cache supplying the push-toggle and debug-level data points, plus the dk dictionary
    ''' used for full pushes.
    ''' </summary>
    Private ReadOnly _DataCache As clsCacheBase
    ''' <summary>
    ''' Source of every connection this class writes to: webserver, punch-through clients,
    ''' connectors and router information, fetched fresh on each send.
    ''' </summary>
    Private ReadOnly _WebsocketCache As IHostWebsocketCache
    ''' <summary>
    ''' Decides, from a dk name and the host debug level, whether that dk is pushed at all.
    ''' </summary>
    Private ReadOnly _DkNameService As IDataKonfigNameService
    ''' <summary>
    ''' Replaced in the constructor by the cache's NewDKCacheDictionary, which is the collection
    ''' PushAllDKToClients serialises.
    ''' </summary>
    Private ReadOnly _DKs As New clsObservableConcurrentDictionary(Of String, clsDataKonfig)

    Private Shared ReadOnly _WebsocketMethodsToNotTrace As New HashSet(Of String) From
    {
            "configlog"
    }

    Private Shared Function ShouldTraceWebsocketSender(websocketMethod As String) As Boolean
        Return False
    End Function

    Private Sub TraceWebsocketSender(Optional parameterInfo As String = "",
                                     Optional elapsedTime As Long = 0,
                                     <CallerMemberName> Optional caller As String = "")
    End Sub

    ''' <summary>
    ''' Returns the first six characters of a new GUID string, which are six hexadecimal digits;
    ''' this is a short tag and is not guaranteed to be unique.
    ''' </summary>
    Private Function GetWebsocketGuid() As String
        Return Guid.NewGuid.ToString.Substring(0, 6)
    End Function

    Public Sub New(dataCache As clsCacheBase,
                   websocketCache As IHostWebsocketCache,
                   dkNameService As IDataKonfigNameService)
        _DataCache = dataCache
        _WebsocketCache = websocketCache
        _DkNameService = dkNameService
        _DKs = dataCache.NewDKCacheDictionary
    End Sub

    ''' <summary>
    ''' Global push switch: the last value of the toggle data point, converted with CBool, so
    ''' "1"/"True" enable and "0"/"False" disable; a value CBool cannot convert throws.
    ''' </summary>
    Public Function IsWebsocketSendingAllowed() As Boolean Implements IHostWebsocketSender.IsWebsocketSendingAllowed
        Return CBool(_DataCache.xNetDKToggleWebsocketPush.LastValue)
    End Function
    ''' <summary>
    ''' Per-dk gate used by SendDKToWebsocket. The toggle dk itself is always allowed through, so
    ''' clients can see it change even while pushing is off.
    ''' </summary>
    Public Function IsWebsocketSendingAllowed(dkSname As String, dkValue As String) As Boolean Implements IHostWebsocketSender.IsWebsocketSendingAllowed
        If dkSname = "@ToggleWebsocketPush" Then
            ' Switching pushing on sends the complete dk set first, so clients that missed updates
            ' while it was off resynchronise before the live stream resumes.
            If dkValue = "1" Then
                PushAllDKToClients()
            End If
            Return True
        Else
            ' Data points whose names start with "Simulation" bypass the toggle and are always
            ' sent.
            If dkSname.StartsWith("Simulation") Then Return True
            Return CBool(_DataCache.xNetDKToggleWebsocketPush.LastValue)
        End If
    End Function
    ''' <summary>
    ''' Sends one JObject to every open webserver connection whose client type is Host, and to no
    ''' other client.
    ''' </summary>
    Public Function SendToRedundanzHosts(stringToSend As JObject) As WebsocketSendingResult Implements IHostWebsocketSender.SendToRedundanzHosts
        Dim ws = _WebsocketCache.GetWebserver
        If ws Is Nothing Then
            Return WebsocketSendingResult.AsFailure("Webserver not initialised")
        End If
        Dim sendError As Exception = Nothing
        Try
            ' An exception from one host is stored and logged, and the loop continues; only the
            ' last stored error is reported after all hosts were tried.
            For Each client As SimonWebSocketService In ws.OpenConnections
                If client.SimonClientType <> enumSimonTyp.Host Then Continue For
                Try
                    LogError(New Exception($"Trying to send to redundanzhost: {stringToSend}"), pushToClients:=False)
                    client.SendJObjectAfterEncryption(stringToSend)
                Catch ex As Exception
                    sendError = ex
                    LogError(ex, pushToClients:=False)
                End Try
                TraceWebsocketSender()
            Next
        Catch ex As Exception
            LogError(ex, pushToClients:=False)
            Return WebsocketSendingResult.AsFailure($"Error while sending to redundancy host", ex)
        End Try
        If sendError IsNot Nothing Then
            Return WebsocketSendingResult.AsFailure($"Error while sending to redundancy host", sendError)
        End If
        Return WebsocketSendingResult.AsSuccess()
    End Function

    ''' <summary>
    ''' Builds one message and sends it to webserver clients, punch-through clients and the router,
    ''' in that order; per-connection failures inside the first two helpers do not make this return
    ''' a failure.
    ''' </summary>
    Public Function SendMessageToAllClients(websocketMethod As String,
                                   value As String,
                                   Optional idForValue As String = "d",
                                   Optional callbackID As String = "",
                                   Optional skipServiceClients As Boolean = False) As WebsocketSendingResult Implements IHostWebsocketSender.SendMessageToAllClients
        Try
            Dim sw As Stopwatch = New Stopwatch
            sw.Start()
            ' Uses the shared JObject helper with an empty first argument; the resulting object is
            ' reused by all three destinations below.
            Dim preparedData = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(String.Empty, websocketMethod, value, callbackID, idForValue)

            SendMessageToOpenWebserverConnections(preparedData)
            SendMessageToActivePunchThroughConnections(preparedData)
            ' The router result is ignored here, and because isCrossNetworkMessage is left False,
            ' the router only receives it if a viewer ping arrived within the last five minutes.
            SendMessageToRouter(preparedData)
            sw.Stop()
            If ShouldTraceWebsocketSender(websocketMethod) Then TraceWebsocketSender($"{websocketMethod}, {idForValue}: {value}", sw.ElapsedMilliseconds)
        Catch ex As Exception
            LogError(ex, pushToClients:=False)
            Return WebsocketSendingResult.AsFailure($"Error while sending to all", ex)
        End Try
        Return WebsocketSendingResult.AsSuccess()
    End Function

    ''' <summary>
    ''' Host-type connections are skipped here because redundancy hosts have their own path in
    ''' SendToRedundanzHosts.
    ''' </summary>
    Private Sub SendMessageToOpenWebserverConnections(data As JObject)
        Dim ws = _WebsocketCache.GetWebserver
        If ws Is Nothing Then Exit Sub

        For Each client As SimonWebSocketService In ws.OpenConnections
            Try
                If client.SimonClientType = enumSimonTyp.Host Then
                    'Redundancy host is trying to push dk or postdk, so we ignore it
                    Continue For
                End If
                ' Each client gets the message with its own WebSocketServiceID inserted or swapped
                ' in by the helper before encryption.
                Dim preparedData = SiMonWebSocketJObjectHelpers.AddOrSwapJObjectInfoForSiMonWebsocket(data, client.WebSocketServiceID)

                client.SendJObjectAfterEncryption(preparedData)
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Sends to each punch-through client whose connection is usable, tagging the message with that
    ''' client's websocket base instead of a service ID.
    ''' </summary>
    Private Sub SendMessageToActivePunchThroughConnections(data As JObject)

        Dim activePunchThroughs = _WebsocketCache.GetPunchThroughClients()
        If Not activePunchThroughs.Any Then Exit Sub

        For Each punch In activePunchThroughs
            Try
                Dim client = punch.PunchClient
                ' Punch-throughs without a client or with an unusable connection are skipped
                ' rather than attempted.
                If client Is Nothing OrElse Not client.ConnectionUsable Then Continue For

                Dim preparedData = SiMonWebSocketJObjectHelpers.AddOrSwapJObjectInfoForSiMonWebsocket(data, String.Empty, client.GetWSBase)

                client.SendWebSocket(preparedData)
            Catch ex As Exception
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Sends a JObject over the router client; a missing client is a failure, but a message skipped
    ''' by the viewer-ping rule still returns success.
    ''' </summary>
    Public Function SendMessageToRouter(input As JObject,
                                        Optional isCrossNetworkMessage As Boolean = False) As WebsocketSendingResult Implements IHostWebsocketSender.SendMessageToRouter

        Dim routerInfo As RouterInformation = _WebsocketCache.RouterInfo
        Dim client As clsWSClientHostRouter = routerInfo.Client
        If client Is Nothing Then
            Return WebsocketSendingResult.AsFailure("Router client was null")
        End If

        Try
            'Only push real-time dks if viewer was reachable in the last 5 minutes
            Dim lastReceivedViewerPing As Double = routerInfo.LastReceivedViewerPing
            ' Current local time is expressed as total minutes since DateTime ticks began, so
            ' LastReceivedViewerPing must be stored in the same unit; e.g. now 1,000,000.0 and
            ' last ping 999,997.5 gives 2.5 minutes, under 5, so the message is sent.
            Dim timeDifferenceMinutes As Double = TimeSpan.FromTicks(DateTime.Now.Ticks).TotalMinutes - lastReceivedViewerPing
            ' Cross-network messages skip the viewer check entirely, so they are sent even when no
            ' viewer ping arrived.
            If isCrossNetworkMessage OrElse (timeDifferenceMinutes < 5) Then
                client.SendWebSocket(input)
            End If
        Catch ex As Exception
            LogError(ex, pushToClients:=False)
            Return WebsocketSendingResult.AsFailure($"Error while sending to router connection", ex)
        End Try
        Return WebsocketSendingResult.AsSuccess()

    End Function

    ''' <summary>
    ''' Sends one message straight to a given socket without the shared JObject helper; Host-type
    ''' sockets are refused, so redundancy hosts cannot be reached this way.
    ''' </summary>
    Public Function SendMessageToSingleClient(socket As WebSocketBase,
                                              websocketMethod As String,
                                              value As String,
                                              Optional idForValue As String = "d",
                                              Optional callbackID As String = "0") As WebsocketSendingResult Implements IHostWebsocketSender.SendMessageToSingleClient

        Dim webServer = _WebsocketCache.GetWebserver()
        If webServer Is Nothing Then
            Return WebsocketSendingResult.AsFailure("Webserver was null")
        End If
        If socket Is Nothing Then
            Return WebsocketSendingResult.AsFailure("Socket was null")
        End If
        If socket.SimonClientType = enumSimonTyp.Host Then
            Return WebsocketSendingResult.AsFailure("Tried to send message to host")
        End If
        Try
            LogInfo("SendWebsocketToSingle: Method: " & websocketMethod)
            ' The value goes under the key named by idForValue, "d" by default; e.g. method "x",
            ' value "5" gives {"m":"x","d":"5"} before the callback id is added.
            Dim message As New JObject From {
                {"m", websocketMethod},
                {idForValue, value}
            }
            ' A blank callback id or the default "0" is replaced by a random non-negative integer,
            ' so every message sent here carries a "c_id".
            If String.IsNullOrWhiteSpace(callbackID) OrElse callbackID = "0" Then
                callbackID = New Random().Next.ToString
            End If
            message.Add("c_id", callbackID)


            socket.SendJObjectAfterEncryption(message)

            TraceWebsocketSender($"{websocketMethod}, {idForValue}: {value}")
        Catch ex As Exception
            LogError(ex, pushToClients:=False)
            Return WebsocketSendingResult.AsFailure($"Error while sending websocket to single", ex)
        End Try
        Return WebsocketSendingResult.AsSuccess()

    End Function

    ''' <summary>
    ''' Queues SendDKToWebsocket on the thread pool and returns at once; the resulting task, and any
    ''' failure it reports, is not observed by this caller.
    ''' </summary>
    Private Sub SendDK2WebsocketAsync(dksName As String,
                                        dkValue As String,
                                        dkDate As String,
                                        Optional dk As clsDataKonfig = Nothing,
                                        Optional wasReceived As Boolean = False,
                                        Optional websocketsToIgnore As List(Of WebSocketBase) = Nothing)

        'Offload sending to thread-pool, so we don't block the databus
        ThreadPool.QueueUserWorkItem(Sub(unused) SendDKToWebsocket(dksName, dkValue, dkDate, dk, wasReceived, websocketsToIgnore))

        TraceWebsocketSender($"{dksName}, {dkValue}, {dkDate}")
    End Sub

    ''' <summary>
    ''' Sends one dk message to one connection, picking the host variant (which includes the date)
    ''' for Host-type clients and the client variant otherwise.
    ''' </summary>
    Public Function WebsocketSendDKFunction(myClient As WebSocketBase,
                                            wasReceived As Boolean,
                                            dkname As String,
                                            messageForHosts As JObject,
                                            messageForClients As JObject) As WebsocketSendingResult Implements IHostWebsocketSender.WebsocketSendDKFunction
        Try
            Dim message As JObject = If(myClient.SimonClientType = enumSimonTyp.Host, messageForHosts, messageForClients)
            Dim isRedundancyHost As Boolean = enumSimonTyp.Host = myClient.SimonClientType
            ' An echo to a redundancy host counts as success even though nothing is sent, while a
            ' skipped system dk counts as failure; callers checking the result see the difference.
            If wasReceived AndAlso isRedundancyHost Then
                'Datapoints send from this host should not be sent back
                Return WebsocketSendingResult.AsSuccess("Message was received")
            ElseIf dkname.StartsWith("@"c) AndAlso isRedundancyHost Then
                'System-dks should not be synched between hosts
                Return WebsocketSendingResult.AsFailure("System-dk")
            Else
                myClient.SendJObjectAfterEncryption(message)
            End If
        Catch ex As Exception
            Return WebsocketSendingResult.AsFailure("Error while sending", ex)
        End Try
        Return WebsocketSendingResult.AsSuccess()
    End Function

    ''' <summary>
    ''' Client payload is "name|value"; e.g. dk "Temp" with value "21" gives "Temp|21" under method
    ''' "RealTimeDK".
    ''' </summary>
    Private Shared Function CreateRealTimeDKMessageForClients(dksName As String,
                                                              dkValue As String,
                                                              checkSwapper As Boolean) As JObject

        Return SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(String.Empty, "RealTimeDK", dksName & "|" & dkValue,
                                                               checkSwapper:=checkSwapper)
    End Function

    ''' <summary>
    ''' Host payload appends the date as a third field, e.g. "Temp|21|&lt;dkDate&gt;", so redundancy
    ''' hosts receive the timestamp as well as the value.
    ''' </summary>
    Private Shared Function CreateRealTimeDKMessageForHosts(dksName As String,
                                                            dkValue As String,
                                                            dkDate As String,
                                                            checkSwapper As Boolean) As JObject
        Return SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(String.Empty, "RealTimeDK", dksName & "|" & dkValue & "|" & dkDate,
                                                               checkSwapper:=checkSwapper)
    End Function


    ''' <summary>
    ''' Router payload prefixes this host's own network, taken from the router information, and
    ''' names the destination in "tn"; e.g. own network "N1", dk "Temp", value "21", target "N2"
    ''' gives "N1.Temp|21" with tn "N2".
    ''' </summary>
    Private Function CreateRealTimeDKMessageForRouter(dksName As String,
                                                      dkValue As String,
                                                      targetNetwork As String,
                                                      checkSwapper As Boolean) As JObject

        Dim ownNetwork As String = _WebsocketCache.RouterInfo.TargetNetwork

        Return SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(String.Empty, "RealTimeDK", ownNetwork & "." & dksName & "|" & dkValue,
                                                               additionalParameters:=New Dictionary(Of String, String) From {
                                                                                                        {"tn", targetNetwork}
                                                                                                    },
                                                               checkSwapper:=checkSwapper)
    End Function

    ''' <summary>
    ''' Builds a "PostDK" message with a "name|value" payload; websocket connectors receive this
    ''' instead of "RealTimeDK".
    ''' </summary>
    Private Shared Function CreatePostDKMessageForHosts(dksName As String,
                                                        dkValue As String,
                                                        checkSwapper As Boolean) As JObject
        Return SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(String.Empty, "PostDK", dksName & "|" & dkValue,
                                                               checkSwapper:=checkSwapper)
    End Function


    ''' <summary>
    ''' Sends one router message per target network listed on the dk; received values, a missing
    ''' router client and a missing dk all send nothing.
    ''' </summary>
    Private Sub SendDKToRouterConnection(
                                         ByRef dk As clsDataKonfig,
                                         dksName As String,
                                         dkValue As String,
                                         wasReceived As Boolean,
                                         checkSwapper As Boolean)

        'Try sending dk to router connection
        Dim routerClient = _WebsocketCache.GetRouterClient()
        If routerClient Is Nothing Then Exit Sub
        If wasReceived Then Exit Sub
        If dk Is Nothing Then Exit Sub

        Dim allTargetNetworks As List(Of String) = dk.ListOfTargetNetworks
        If allTargetNetworks Is Nothing OrElse allTargetNetworks.Count = 0 Then Exit Sub
        For Each network As String In allTargetNetworks
            ' Empty network names are skipped, and a failure for one network does not stop the
            ' others.
            If String.IsNullOrEmpty(network) Then Continue For
            Try
                Dim routerMessage As JObject = CreateRealTimeDKMessageForRouter(dksName, dkValue, network, checkSwapper)
                ' Passing True marks the message as cross-network, so it bypasses the five-minute
                ' viewer-ping check in SendMessageToRouter.
                SendMessageToRouter(routerMessage, True)
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Matches by WebSocketServiceID rather than by reference, so a different object for the same
    ''' connection is still ignored; a Nothing list ignores no one.
    ''' </summary>
    Private Function ShouldIgnoreClient(client As WebSocketBase, websocketsToIgnore As List(Of WebSocketBase)) As Boolean
        If websocketsToIgnore Is Nothing Then Return False
        Return websocketsToIgnore.Exists(Function(x) x.WebSocketServiceID = client.WebSocketServiceID)
    End Function

    ''' <summary>
    ''' Wraps the single dk in a collection, serialises and compresses it, and broadcasts it as
    ''' "requestdkscomp" under the "datenpunkte" key, which is the same format the multi-dk pushes
    ''' use.
    ''' </summary>
    Public Function PushSingleDKToClients(input As clsDataKonfig) As WebsocketSendingResult Implements IHostWebsocketSender.PushSingleDKToClients
        Try
            Dim cacheData = New ObservableCollection(Of clsDataKonfig) From {
                input
                }
            Dim jsonString As String = modSerialization.Serialize(cacheData)
            Dim compressed As String = modWebsocket.CompressString(jsonString)
            SendMessageToAllClients("requestdkscomp", compressed, "datenpunkte", skipServiceClients:=False)
            ' Falls back to "unknown dk" for the trace when input is Nothing; serialisation of a
            ' collection holding Nothing has already run by then.
            Dim sIdent As String = If(input?.sName, "unknown dk")
            TraceWebsocketSender(sIdent)
        Catch ex As Exception
            LogError(ex, pushToClients:=False)
            Return WebsocketSendingResult.AsFailure($"Error while pushing dk to clients", ex)
        End Try
        Return WebsocketSendingResult.AsSuccess()
    End Function


    ''' <summary>
    ''' Same compressed "requestdkscomp" broadcast as the single-dk push, for the given list of dks.
    ''' </summary>
    Public Function PushSomeDKToClients(input As List(Of clsDataKonfig)) As WebsocketSendingResult Implements IHostWebsocketSender.PushSomeDKToClients
        Try
            'Make copy of dks, because it can happen that dks are
            'deleted while we are putting this into the websocket and that gives errors

            Dim cacheData As New ObservableCollection(Of clsDataKonfig)(input)
            Dim jsonString As String = modSerialization.Serialize(cacheData)
            Dim compressed As String = modWebsocket.CompressString(jsonString)
            SendMessageToAllClients("requestdkscomp", compressed, "datenpunkte", skipServiceClients:=False)
            ' The names are read from the original input list, not from the copy that was
            ' serialised.
            Dim sIdent As String = String.Join(", ", input.Select(Function(x) x.sName))
            TraceWebsocketSender(sIdent)
        Catch ex As Exception
            LogError(ex, pushToClients:=False)
            Return WebsocketSendingResult.AsFailure($"Error while pushing some dks to clients", ex)
        End Try
        Return WebsocketSendingResult.AsSuccess()
    End Function

    ''' <summary>
    ''' Sends every known dk to all clients, for example right after pushing has been switched on.
    ''' </summary>
    Public Function PushAllDKToClients() As WebsocketSendingResult Implements IHostWebsocketSender.PushAllDKToClients
        Try
            'Make copy of dks, because it can happen that dks are
            'deleted while we are putting this into the websocket and that gives errors

            Dim cacheData As New ObservableCollection(Of clsDataKonfig)
            ' If the stored dictionary is missing or empty, the cache's NewDKCacheDictionary is
            ' read again, so a dictionary populated after construction is still pushed.
            If _DKs Is Nothing OrElse _DKs.Count <= 0 Then
                cacheData = New ObservableCollection(Of clsDataKonfig)(_DataCache.NewDKCacheDictionary.Values)
            Else
                cacheData = New ObservableCollection(Of clsDataKonfig)(_DKs.Values)
            End If
            Dim jsonString As String = modSerialization.Serialize(cacheData)
            Dim compressed As String = modWebsocket.CompressString(jsonString)
            SendMessageToAllClients("requestdkscomp", compressed, "datenpunkte", skipServiceClients:=False)
            TraceWebsocketSender()
        Catch ex As Exception
            LogError(ex, pushToClients:=False)
            Return WebsocketSendingResult.AsFailure($"Error while pushing all dk to clients", ex)
        End Try
        Return WebsocketSendingResult.AsSuccess()
    End Function

    ''' <summary>
    ''' Returns True when no debug-level data point exists, otherwise the name service's verdict for
    ''' the host level; any exception is logged and gives False, so the dk is not pushed.
    ''' </summary>
    Protected Function VerifyDebugLevelForPush(dksname As String) As Boolean
        Try
            Dim dkDebugLevel = _DataCache.xNetDebugLevel
            If dkDebugLevel Is Nothing Then Return True
            ' The debug level is read as an integer and passed to the name service, which decides
            ' per dk name whether it is pushed at that level.
            Dim hostDebugLevel = dkDebugLevel.lastvalueint()
            Dim isOnCorrectDebugLevel = _DkNameService.ShouldDataKonfigBePushed(dksname, CInt(hostDebugLevel))
            Return isOnCorrectDebugLevel
        Catch ex As Exception
            LogError(ex, pushToClients:=False)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Module messaging is not available on this host; this and the following module or
    ''' request/answer methods log the attempt and return a "Not supported" failure.
    ''' </summary>
    Public Function SendMessageToAllModules(websocketMethod As String, value As String, Optional idForValue As String = "d", Optional callbackID As String = "0") As WebsocketSendingResult Implements IHostWebsocketSender.SendMessageToAllModules
        LogInfo("Tried to send websocket message to services, but host version does not support host-services")
        Return WebsocketSendingResult.AsFailure("Not supported")
    End Function

    Public Function SendMessageToSomeModules(moduleIDs As IEnumerable(Of Guid), websocketMethod As String, value As String, Optional idForValue As String = "d", Optional callbackID As String = "0") As WebsocketSendingResult Implements IHostWebsocketSender.SendMessageToSomeModules
        LogInfo("Tried to send websocket message to services, but host version does not support host-services")
        Return WebsocketSendingResult.AsFailure("Not supported")
    End Function

    Public Function SendMessageToModule(moduleID As Guid, websocketMethod As String, value As String, Optional idForValue As String = "d", Optional callbackID As String = "0") As WebsocketSendingResult Implements IHostWebsocketSender.SendMessageToModule
        LogInfo("Tried to send websocket message to a service-instance, but host version does not support host-services")
        Return WebsocketSendingResult.AsFailure("Not supported")
    End Function


    Public Function SendMessageToSingleClientAndWaitForResult(socket As WebSocketBase,
                                                               requestMethod As WebsocketHostClientRequest,
                                                               Optional value As String = "",
                                                               Optional additionalParameters As Dictionary(Of String, Object) = Nothing) As WebsocketSendingResult Implements IHostWebsocketSender.SendMessageToSingleClientAndWaitForResult

        LogInfo("Tried to send websocket message to client expecting answer, but host version does not support this method")
        Return WebsocketSendingResult.AsFailure("Not supported")
    End Function

    Public Function SendMessageToModuleAndWaitForAnswer(moduleID As Guid,
                                                      serviceMethod As String, Optional value As String = "") As WebsocketSendingResult Implements IHostWebsocketSender.SendMessageToModuleAndWaitForAnswer
        LogInfo("Tried to send websocket message to module expecting answer, but host version does not support this method")
        Return WebsocketSendingResult.AsFailure("Not supported")
    End Function

    ''' <summary>
    ''' Async counterpart of WebsocketSendDKFunction with the same echo and system-dk rules; the
    ''' cancellation token bounds the encrypted send.
    ''' </summary>
    Public Async Function WebsocketSendDKFunctionAsync(myClient As WebSocketBase,
                                                       wasReceived As Boolean,
                                                       dkname As String,
                                                       messageForHosts As JObject,
                                                       messageForClients As JObject,
                                                       ct As CancellationToken) As Task(Of WebsocketSendingResult) Implements IHostWebsocketSender.WebsocketSendDKFunctionAsync
        Try
            Dim message As JObject = If(myClient.SimonClientType = enumSimonTyp.Host, messageForHosts, messageForClients)
            Dim isRedundancyHost As Boolean = enumSimonTyp.Host = myClient.SimonClientType
            If wasReceived AndAlso isRedundancyHost Then
                'Datapoints send from this host should not be sent back
                Return WebsocketSendingResult.AsSuccess("Message was received")
            ElseIf dkname.StartsWith("@"c) AndAlso isRedundancyHost Then
                'System-dks should not be synched between hosts
                Return WebsocketSendingResult.AsFailure("System-dk")
            Else
                Await myClient.SendJObjectAfterEncryptionAsync(message, ct)
            End If
        Catch ex As Exception
            Return WebsocketSendingResult.AsFailure("Error while sending", ex)
        End Try
        Return WebsocketSendingResult.AsSuccess()
    End Function

    Public Async Function SendDKToWebsocket(dksName As String,
                                            dkValue As String,
                                            dkDate As String,
                                            Optional dk As clsDataKonfig = Nothing,
                                            Optional wasReceived As Boolean = False,
                                            Optional connectionsToIgnore As List(Of WebSocketBase) = Nothing) As Task(Of WebsocketSendingResult) Implements IHostWebsocketSender.SendDKToWebsocket
        Dim sw As New Stopwatch
        sw.Start()
        Dim shouldBePushed As Boolean
        Try
            shouldBePushed = VerifyDebugLevelForPush(dksName)
            If Not shouldBePushed Then
                Return WebsocketSendingResult.AsFailure("Push disabled")
            End If
            If Not IsWebsocketSendingAllowed(dksName, dkValue) Then
                Return WebsocketSendingResult.AsFailure("Sending to websocket is not allowed")
            End If
            ' checkSwapper is True only when a dk object is supplied and its value type is
            ' numeric; the same flag is passed to every message builder below.
            Dim checkSwapper As Boolean = dk IsNot Nothing AndAlso (dk.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric OrElse dk.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric)
            Dim messageForClients As JObject = CreateRealTimeDKMessageForClients(dksName, dkValue, checkSwapper)
            Dim messageForHosts As JObject = CreateRealTimeDKMessageForHosts(dksName, dkValue, dkDate, checkSwapper)
            ' Webserver clients, punch-throughs and connectors are awaited one after another, so a
            ' slow connection delays the later groups.
            Await SendDKToOpenWebserverConnections(dksName, messageForHosts, messageForClients, wasReceived, connectionsToIgnore)
            Await SendDKToActivePunchThroughConnections(dksName, messageForHosts, messageForClients, wasReceived, connectionsToIgnore)
            Await SendDKToWebsocketConnectors(dksName, dkValue, wasReceived, checkSwapper, connectionsToIgnore)
            ' Locally originated values also go to the router in client format, where the
            ' viewer-ping rule applies; the per-network router messages follow in the next step.
            If Not wasReceived Then SendMessageToRouter(messageForClients)
            SendDKToRouterConnection(dk, dksName, dkValue, wasReceived, checkSwapper)
        Catch ex As Exception
            LogError(ex, pushToClients:=False)
            Return WebsocketSendingResult.AsFailure("Error while sending dk to websocket", ex)
        Finally
            sw.Stop()
            ' Tracing only happens when the debug-level check passed; an exception inside that
            ' check leaves shouldBePushed False.
            If shouldBePushed Then TraceWebsocketSender($"{dksName}, {dkValue}, {dkDate}", sw.ElapsedMilliseconds)
        End Try
        Return WebsocketSendingResult.AsSuccess()
    End Function

    ''' <summary>
    ''' Visits webserver connections that accept dks and are not in the ignore list, and sends the
    ''' dk to each through WebsocketSendDKFunctionAsync.
    ''' </summary>
    Private Async Function SendDKToOpenWebserverConnections(dksName As String,
                                                            messageForHosts As JObject,
                                                            messageForClients As JObject,
                                                            Optional wasReceived As Boolean = False,
                                                            Optional clientsToIgnore As List(Of WebSocketBase) = Nothing) As Task
        Dim ws = _WebsocketCache.GetWebserver
        If ws Is Nothing Then Exit Function

        For Each client As SimonWebSocketService In ws.OpenConnections
            Try
                If Not client.ReceiveDKs Then Continue For
                If ShouldIgnoreClient(client, clientsToIgnore) Then Continue For
                ' Each client gets its own 30-second cancellation so a stalled socket cannot hold
                ' the loop indefinitely; clients are still sent to one at a time.
                Dim cts As New CancellationTokenSource
                cts.CancelAfter(30000)
                Await WebsocketSendDKFunctionAsync(client, wasReceived, dksName, messageForHosts, messageForClients, cts.Token)
                cts.Dispose()
            Catch ex As Exception
            End Try
        Next
    End Function

    ''' <summary>
    ''' Same per-client rules as the webserver path, applied to the active client inside each
    ''' punch-through connection.
    ''' </summary>
    Private Async Function SendDKToActivePunchThroughConnections(dksName As String,
                                                                 messageForHosts As JObject,
                                                                 messageForClients As JObject,
                                                                 Optional wasReceived As Boolean = False,
                                                                 Optional clientsToIgnore As List(Of WebSocketBase) = Nothing) As Task
        Dim activePunchThroughs = _WebsocketCache.GetPunchThroughClients()

        For Each punch In activePunchThroughs
            Try
                Dim client = punch.PunchClient
                ' The null-conditional keeps a punch-through without a client from throwing before
                ' the skip checks run.
                Dim activeClient As WebSocketBase = client?.activeClient
                If activeClient Is Nothing Then Continue For
                If Not client.ConnectionUsable Then Continue For
                If Not activeClient.ReceiveDKs Then Continue For
                If ShouldIgnoreClient(activeClient, clientsToIgnore) Then Continue For
                Dim cts As New CancellationTokenSource
                cts.CancelAfter(30000)
                Await WebsocketSendDKFunctionAsync(activeClient, wasReceived, dksName, messageForHosts, messageForClients, cts.Token)
                cts.Dispose()
            Catch ex As Exception
            End Try
        Next
    End Function

    ''' <summary>
    ''' Sends PostDK messages through active connectors, either for every dk (write-all) or only for
    ''' dks with a matching active write entry.
    ''' </summary>
    Private Async Function SendDKToWebsocketConnectors(dksName As String,
                                                       dkValue As String,
                                                       wasReceived As Boolean,
                                                       checkSwapper As Boolean,
                                                       Optional connectionsToIgnore As List(Of WebSocketBase) = Nothing) As Task
        Dim connectors = _WebsocketCache.GetWebsocketConnectorClients()
        If connectors Is Nothing Then Exit Function

        For Each connector In connectors.Where(Function(x) x.Active)
            Dim activeClient As WebSocketBase = connector?.WebsocketClient?.activeClient
            If activeClient Is Nothing Then Continue For
            If ShouldIgnoreClient(activeClient, connectionsToIgnore) Then Continue For
            Dim targetDkName As String = dksName
            ' Only the first active write whose refDKSName equals the dk name is used; if it has a
            ' DKNewName, the target host receives the value under that name, e.g. "Temp" written
            ' as "RemoteTemp".
            Dim write As clsHostWebsocketWrite = connector.Writes.FirstOrDefault(Function(x) x.Active AndAlso x.refDKSName = dksName)
            If write Is Nothing AndAlso Not connector.IsWriteAll() Then Continue For
            If write IsNot Nothing AndAlso Not String.IsNullOrEmpty(write.DKNewName) Then targetDkName = write.DKNewName
            ' One message serves as both the host and the client variant, so the target gets the
            ' PostDK format whatever its client type.
            Dim message As JObject = CreatePostDKMessageForHosts(targetDkName, dkValue, checkSwapper)
            Dim cts As New CancellationTokenSource
            cts.CancelAfter(30000)
            ' The renamed dk name is passed on, so the system-dk "@" check applies to the target
            ' name rather than the original one.
            Await WebsocketSendDKFunctionAsync(connector.WebsocketClient.activeClient, wasReceived, targetDkName, message, message, cts.Token)
            cts.Dispose()
        Next
    End Function

    ''' <summary>
    ''' Async form of the unsupported request/answer method; awaiting a completed task lets it keep
    ''' the async signature without doing any work.
    ''' </summary>
    Public Async Function SendMessageToSingleClientAndWaitForResultAsync(socket As WebSocketBase,
                                                                         requestMethod As WebsocketHostClientRequest,
                                                                         Optional value As String = "",
                                                                         Optional additionalParameters As Dictionary(Of String, Object) = Nothing,
                                                                         Optional token As CancellationToken = Nothing) As Task(Of WebsocketSendingResult) Implements IHostWebsocketSender.SendMessageToSingleClientAndWaitForResultAsync
        LogInfo("Tried to send websocket message to client expecting answer, but host version does not support this method")
        Await Task.CompletedTask
        Return WebsocketSendingResult.AsFailure("Not supported")
    End Function
End Class
