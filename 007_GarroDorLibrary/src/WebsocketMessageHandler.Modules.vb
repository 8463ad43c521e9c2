Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports Simon_MobileAppWebsocketVBHandler
Imports WebSockets.Common

Partial Public MustInherit Class WebsocketMessageHandler
    Implements IWebsocketEventHandler

#Region "Module programs"

    ''' <summary>
    ''' The modules logged in on this host, by the id of their connection. Shared, so that the web
    ''' server's, the router's and the punch-through handlers all see the same list.
    ''' </summary>
    Private Shared ReadOnly _ConnectedModules As New ConcurrentDictionary(Of String, (Socket As WebSocketBase, Data As ModuleConnectionData))

    ''' <summary>
    ''' Data requests passed on to a module, by the c_id of their hostclientrequest: the asking
    ''' client's socket and its answer so far (c_id, clientID and m of the request).
    ''' </summary>
    Private Shared ReadOnly _PendingModuleRequests As New ConcurrentDictionary(Of String, (Socket As WebSocketBase, Answer As JObject))

    ''' <summary>
    ''' "d" holds the compressed HostModuleLoginRequest. The key must be a valid API key (TAPIKEYS);
    ''' the answer carries a HostModuleLoginResult under "d". A module logged in is asked for its
    ''' commands and requests (moduleinforequest).
    ''' </summary>
    Private Sub ModuleLogin(messageArgs As WebsocketMessageArgs)
        Dim request As HostModuleLoginRequest = DecompressAndDeserialize(Of HostModuleLoginRequest)(messageArgs.MyData.GetValue("d").ToString)
        Dim result As New HostModuleLoginResult
        Dim keyValue As Guid
        Dim key As clsApiKey = Nothing

        If Guid.TryParse(request.ModuleKey, keyValue) AndAlso _DB.ApiKeys.CheckApiKeyValid(keyValue, key) Then
            ' The host gives out the module's guid: submitted ones might not be unique.
            Dim moduleData As New ModuleConnectionData With {.ModuleName = request.ModuleName, .ModuleGuid = Guid.NewGuid,
                                                             .TimestampAdded = Date.Now, .TimestampRunning = Date.Now, .TimestampLastSignal = Date.Now}
            _ConnectedModules(messageArgs.MySocket.WebSocketServiceID) = (messageArgs.MySocket, moduleData)
            result.Success = True
            result.ServiceID = moduleData.ModuleGuid.ToString
            LogInfo("Modullogin erfolgreich für: " & request.ModuleName, False, False)
            _WebsocketSender.SendMessageToSingleClient(messageArgs.MySocket, "moduleinforequest", "", "d", "0")
        Else
            LogInfo("Modullogin nicht erfolgreich für: " & request.ModuleName, False, False)
        End If

        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
        messageArgs.MyAnswer.Add("d", SerialiseAndCompress(result))
    End Sub

    ''' <summary>
    ''' A logged-in module's answer to moduleinforequest: "d" holds a compressed ModuleConnectionData
    ''' whose Commands and Requests replace the module's. No answer.
    ''' </summary>
    Private Sub ModuleInfo(messageArgs As WebsocketMessageArgs)
        messageArgs.MyAnswer = Nothing
        Dim connected As (Socket As WebSocketBase, Data As ModuleConnectionData) = Nothing
        If Not _ConnectedModules.TryGetValue(messageArgs.MySocket.WebSocketServiceID, connected) Then Exit Sub

        Dim info As ModuleConnectionData = DecompressAndDeserialize(Of ModuleConnectionData)(messageArgs.MyData.GetValue("d").ToString)
        With connected.Data
            .Commands.Clear()
            .Commands.AddRange(info.Commands)
            .Requests.Clear()
            .Requests.AddRange(info.Requests)
            .TimestampLastSignal = Date.Now
        End With
    End Sub

    ''' <summary>
    ''' A logged-in module's log line ("d"), passed on to all clients unchanged while the module's
    ''' AllowPushLogs is set. No answer.
    ''' </summary>
    Private Sub ModuleLogging(messageArgs As WebsocketMessageArgs)
        messageArgs.MyAnswer = Nothing
        Dim connected As (Socket As WebSocketBase, Data As ModuleConnectionData) = Nothing
        If Not _ConnectedModules.TryGetValue(messageArgs.MySocket.WebSocketServiceID, connected) Then Exit Sub

        connected.Data.TimestampLastSignal = Date.Now
        If connected.Data.AllowPushLogs Then _WebsocketSender.SendMessageToAllClients(messageArgs.MyMethod, messageArgs.MyData.GetValue("d").ToString)
    End Sub

    ''' <summary>
    ''' "d" = "{module guid}|{1 or 0}": turns the passing on of the module's log lines on or off.
    ''' </summary>
    Private Sub SetModulePushLogFlag(messageArgs As WebsocketMessageArgs)
        Dim values As String() = messageArgs.MyData.GetValue("d").ToString.Split(_ValueSeparator, StringSplitOptions.None)
        For Each connected In _ConnectedModules.Values.Where(Function(x) x.Data.ModuleGuid.ToString = values(0))
            connected.Data.AllowPushLogs = values(1) = "1"
        Next
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub

    ''' <summary>
    ''' Answers with the list of logged-in modules (List(Of ModuleConnectionData)), compressed in "d".
    ''' </summary>
    Private Sub ModuleInfoSummaryRequest(messageArgs As WebsocketMessageArgs)
        Dim modules As List(Of ModuleConnectionData) = _ConnectedModules.Values.Select(Function(x) x.Data).ToList
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
        messageArgs.MyAnswer.Add("d", SerialiseAndCompress(modules))
    End Sub

    ''' <summary>
    ''' "d" holds a compressed ModuleCommandRequestForHost; it goes on unchanged as a modulecommand to
    ''' each receiver (to every module for the broadcast receiver). "r" answers with a
    ''' WebsocketSendingResult, one detail per receiver.
    ''' </summary>
    Private Sub ModuleCommandRequest(messageArgs As WebsocketMessageArgs)
        Dim value As String = messageArgs.MyData.GetValue("d").ToString
        Dim request As ModuleCommandRequestForHost = DecompressAndDeserialize(Of ModuleCommandRequestForHost)(value)
        Dim receivers As IEnumerable(Of Guid) = request.Receiver
        If receivers.Contains(ModuleCommandRequestForHost.BroadcastReceiver) Then receivers = _ConnectedModules.Values.Select(Function(x) x.Data.ModuleGuid).ToList

        Dim results = receivers.Select(Function(receiver) (receiver.ToString, SendMessageToModule(receiver, "modulecommand", value, "0"))).ToList
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
        messageArgs.MyAnswer.Add("r", SerialiseAndCompress(WebsocketSendingResult.AsMultiRequest("module", results)))
    End Sub

    ''' <summary>
    ''' "d" holds a compressed ModuleDataRequestForHost; it goes on unchanged as a hostclientrequest to
    ''' the receiving module. The answer goes out when the module's hostclientrequestanswer comes in,
    ''' or at once, with the failure in "r", if the module cannot be reached.
    ''' </summary>
    Private Sub ModuleDataRequest(messageArgs As WebsocketMessageArgs)
        Dim value As String = messageArgs.MyData.GetValue("d").ToString
        Dim request As ModuleDataRequestForHost = DecompressAndDeserialize(Of ModuleDataRequestForHost)(value)
        Dim requestID As String = Guid.NewGuid.ToString
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
        ' Kept before sending: the module may answer before this method returns.
        _PendingModuleRequests(requestID) = (messageArgs.MySocket, messageArgs.MyAnswer)

        Dim result As WebsocketSendingResult = SendMessageToModule(request.Receiver, "hostclientrequest", value, requestID)
        If result.Success Then
            messageArgs.MyAnswer = Nothing
        Else
            _PendingModuleRequests.TryRemove(requestID, Nothing)
            messageArgs.MyAnswer.Add("r", SerialiseAndCompress(result))
        End If
    End Sub

    ''' <summary>
    ''' A module's answer to a hostclientrequest (c_id = the request's id): its "d" goes back to the
    ''' asking client as the answer of a WebsocketSendingResult in "r". No answer to the module.
    ''' </summary>
    Private Sub HostClientRequestAnswer(messageArgs As WebsocketMessageArgs)
        messageArgs.MyAnswer = Nothing
        Dim pending As (Socket As WebSocketBase, Answer As JObject) = Nothing
        If Not _PendingModuleRequests.TryRemove(messageArgs.CallBackID.ToString, pending) Then Exit Sub

        pending.Answer.Add("r", SerialiseAndCompress(WebsocketSendingResult.AsSuccessWithAnswer(messageArgs.MyData.GetValue("d"))))
        pending.Socket.SendJObjectAfterEncryption(pending.Answer)
    End Sub

    Private Function SendMessageToModule(moduleGuid As Guid, websocketMethod As String, value As String, callbackID As String) As WebsocketSendingResult
        Dim connected = _ConnectedModules.Values.FirstOrDefault(Function(x) x.Data.ModuleGuid = moduleGuid)
        If connected.Socket Is Nothing Then Return WebsocketSendingResult.AsFailure($"Module {moduleGuid} is not connected")
        Return _WebsocketSender.SendMessageToSingleClient(connected.Socket, websocketMethod, value, "d", callbackID)
    End Function

    ''' <summary>
    ''' The web server's hook for a closed connection (sender: its socket): a module on it leaves the
    ''' list.
    ''' </summary>
    Protected Sub RemoveClosedModuleConnection(sender As Object, e As EventArgs)
        Dim socket As WebSocketBase = DirectCast(sender, WebSocketBase)
        _ConnectedModules.TryRemove(socket.WebSocketServiceID, Nothing)
    End Sub

#End Region

#Region "API keys"

    Private Sub SaveApiKeysComp(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim compKeys As ObservableCollection(Of clsApiKey) = modSerialization.Deserialize(Of ObservableCollection(Of clsApiKey))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        'Alle löschen
        _DB.Queries.DeleteAllFromTable("TAPIKEYS")
        'Neue speichern!
        For Each myKey As clsApiKey In compKeys
            _DB.ApiKeys.UpsertApiKeyReturningID(myKey)
        Next
        SendIncreaseImportCountMessage(messageArgs)
    End Sub

#End Region

End Class
