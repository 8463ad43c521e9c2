Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports Simon_MobileAppWebsocketVBHandler

''' <summary>
''' A module program's side of the host's module messages: logs in with an API key (clsModuleLogin),
''' then answers moduleinforequest with its commands and requests, takes modulecommand and answers
''' hostclientrequest (hostclientrequestanswer under the request's c_id).
''' </summary>
Public Class ExampleModule
    ''' <summary>
    ''' Info is what a moduleinforequest gets back, serialised and compressed, so the one command
    ''' and one request added in New are all the host learns about; ModuleName is also the name
    ''' Login sends.
    ''' </summary>
    Public ReadOnly Info As New ModuleConnectionData With {.ModuleName = "Example module"}
    Public ReadOnly Socket As clsWSClient
    Public Event CommandReceived(command As ModuleCommandRequestForHost)

    Public Sub New(hostIP As String, hostPort As Integer)
        ' Both entries are added before the socket exists, so Info is complete by the time any
        ' moduleinforequest can arrive.
        Info.Commands.Add(New HostModuleCommand With {.Command = "hello", .Description = "Says hello"})
        Info.Requests.Add(New HostModuleRequest With {.Request = "status", .Description = "The module's status"})
        Socket = New clsWSClient(New clsWSInitInfo With {.targetIP = hostIP, .targetPort = hostPort})
        ' The handler is attached here, before Login opens the connection, so the first host
        ' message is not missed.
        AddHandler Socket.JObjectReceived, AddressOf Answer
    End Sub

    Public Function Login(apiKey As String) As clsHostLoginResultArgs
        Socket.InitConnection()
        ' The result of the wait is not checked: after at most 10000 ms the login call runs
        ' whether or not the connection became usable.
        Threading.SpinWait.SpinUntil(Function() Socket.ConnectionUsable, 10000)
        Return New clsModuleLogin(Socket).SendAndWaitForLoginRequest(Info.ModuleName, apiKey, HostAuthenticationType.ApiKey)
    End Function

    Public Sub Log(text As String)
        ' An empty callback id is passed, so no answer is matched to a log line.
        Send("modulelogging", text, "")
    End Sub

    Private Sub Answer(sender As Object, message As JObject)
        ' A message whose "m" is none of the three names below is ignored.
        Select Case CStr(message("m"))
            Case "moduleinforequest"
                ' The answer goes back under the request's own c_id so the host can pair it with
                ' its request.
                Send("moduleinfo", modWebsocket.SerialiseAndCompress(Info), CStr(message("c_id")))
            Case "modulecommand"
                RaiseEvent CommandReceived(modWebsocket.DecompressAndDeserialize(Of ModuleCommandRequestForHost)(CStr(message("d"))))
            Case "hostclientrequest"
                Dim request = modWebsocket.DecompressAndDeserialize(Of ModuleDataRequestForHost)(CStr(message("d")))
                ' Only "status" has an answer; any other request name still gets a reply, the text
                ' "unknown request", so the host is not left waiting.
                Send("hostclientrequestanswer", If(request.Request = "status", "running", "unknown request"), CStr(message("c_id")))
        End Select
    End Sub

    Private Sub Send(method As String, value As String, callbackID As String)
        ' The message is addressed to the active client's service id, so Send needs a connection
        ' with an active client.
        Socket.SendWebSocket(SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(Socket.GetActiveClient().WebSocketServiceID, method, value, callbackID))
    End Sub
End Class
