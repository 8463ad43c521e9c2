' Contract for every outgoing websocket path of a host: data-configuration (DK) pushes, direct
' client and module messages, request and answer exchanges, and router and redundancy forwarding.
' Every send returns a WebsocketSendingResult, either directly or through a Task. DK sends and
' client requests come in blocking and task-based pairs. Plain messages are described by a method
' name, a string value, an idForValue and a callbackID. Callers can use the
' IsWebsocketSendingAllowed overloads for a general check or a per-DK check before sending.
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports WebSockets.Common

Public Interface IHostWebsocketSender

#Region "DK Push"

    ''' <summary>
    ''' The three pushes cover all DKs, one given configuration or a supplied list, and each returns
    ''' one WebsocketSendingResult for the whole push.
    ''' </summary>
    Function PushAllDKToClients() As WebsocketSendingResult

    Function PushSingleDKToClients(input As clsDataKonfig) As WebsocketSendingResult
    Function PushSomeDKToClients(input As List(Of clsDataKonfig)) As WebsocketSendingResult

#End Region

    ''' <summary>
    ''' Separate JSON payloads for hosts and for clients let one call send differently shaped
    ''' messages to the two audiences. The async twin adds a cancellation token.
    ''' </summary>
    Function WebsocketSendDKFunction(myClient As WebSocketBase,
                                     wasReceived As Boolean,
                                     dkname As String,
                                     messageForHosts As JObject,
                                     messageForClients As JObject) As WebsocketSendingResult
    Function WebsocketSendDKFunctionAsync(myClient As WebSocketBase,
                                          wasReceived As Boolean,
                                          dkname As String,
                                          messageForHosts As JObject,
                                          messageForClients As JObject,
                                          ct As Threading.CancellationToken) As Task(Of WebsocketSendingResult)

    ''' <summary>
    ''' Unlike SendMessageToSingleClient, these take a typed WebsocketHostClientRequest and wait for
    ''' the client's result. Because value defaults to an empty string and additionalParameters to
    ''' Nothing, implementations must accept both.
    ''' </summary>
    Function SendMessageToSingleClientAndWaitForResult(socket As WebSocketBase,
                                                       requestMethod As WebsocketHostClientRequest,
                                                       Optional value As String = "",
                                                       Optional additionalParameters As Dictionary(Of String, Object) = Nothing) As WebsocketSendingResult
    Function SendMessageToSingleClientAndWaitForResultAsync(socket As WebSocketBase,
                                                            requestMethod As WebsocketHostClientRequest,
                                                            Optional value As String = "",
                                                            Optional additionalParameters As Dictionary(Of String, Object) = Nothing,
                                                            Optional token As Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of WebsocketSendingResult)

    ''' <summary>
    ''' Here and in the module sends, idForValue defaults to "d" and callbackID defaults to "0".
    ''' </summary>
    Function SendMessageToSingleClient(socket As WebSocketBase,
                                       websocketMethod As String,
                                       value As String,
                                       Optional idForValue As String = "d",
                                       Optional callbackID As String = "0") As WebsocketSendingResult

    ''' <summary>
    ''' This all-clients overload differs from the others: callbackID defaults to an empty string,
    ''' not "0". skipServiceClients lets a caller leave service clients out.
    ''' </summary>
    Function SendMessageToAllClients(websocketMethod As String,
                                     value As String,
                                     Optional idForValue As String = "d",
                                     Optional callbackID As String = "",
                                     Optional skipServiceClients As Boolean = False) As WebsocketSendingResult

    ''' <summary>
    ''' Module sends target all modules, a given set of Guids or a single Guid. Only
    ''' SendMessageToModuleAndWaitForAnswer waits for a reply, and it takes a serviceMethod instead
    ''' of idForValue and callbackID.
    ''' </summary>
    Function SendMessageToAllModules(websocketMethod As String,
                                     value As String,
                                     Optional idForValue As String = "d",
                                     Optional callbackID As String = "0") As WebsocketSendingResult

    Function SendMessageToSomeModules(moduleIDs As IEnumerable(Of Guid),
                                      websocketMethod As String,
                                      value As String,
                                      Optional idForValue As String = "d",
                                      Optional callbackID As String = "0") As WebsocketSendingResult
    Function SendMessageToModule(moduleID As Guid,
                                 websocketMethod As String,
                                 value As String,
                                 Optional idForValue As String = "d",
                                 Optional callbackID As String = "0") As WebsocketSendingResult

    Function SendMessageToModuleAndWaitForAnswer(moduleID As Guid,
                                                 serviceMethod As String,
                                                 Optional value As String = "") As WebsocketSendingResult

    ''' <summary>
    ''' This method returns a Task even though its name has no Async suffix, so callers must await
    ''' it. The clsDataKonfig is optional next to the raw name, value and date strings.
    ''' connectionsToIgnore lets a caller leave specific sockets out of the send.
    ''' </summary>
    Function SendDKToWebsocket(dksName As String,
                               dkValue As String,
                               dkDate As String,
                               Optional dk As clsDataKonfig = Nothing,
                               Optional wasReceived As Boolean = False,
                               Optional connectionsToIgnore As List(Of WebSocketBase) = Nothing) As Threading.Tasks.Task(Of WebsocketSendingResult)

    ''' <summary>
    ''' isCrossNetworkMessage defaults to False, so callers must opt in for cross-network router
    ''' messages.
    ''' </summary>
    Function SendMessageToRouter(input As JObject,
                                 Optional isCrossNetworkMessage As Boolean = False) As WebsocketSendingResult

    Function SendToRedundanzHosts(stringToSend As JObject) As WebsocketSendingResult

    ''' <summary>
    ''' The parameterless overload is a general check. The second overload also takes a DK name and
    ''' value, so the answer can depend on the specific value being sent.
    ''' </summary>
    Function IsWebsocketSendingAllowed() As Boolean
    Function IsWebsocketSendingAllowed(dkSname As String, dkValue As String) As Boolean

End Interface
