Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports WebSockets.Client
Imports WebSockets.Common
Imports WebSockets.Events
Imports WebSockets.Server

''' <seealso cref="RequestHandlerBase" />
''' <seealso cref="IModuleLogin" />
Public Class clsModuleLogin
    Inherits RequestHandlerBase
    Implements IModuleLogin

    ''' <summary>
    ''' Compared with the lowercased "m" field of incoming messages, so it must stay lowercase
    ''' to match.
    ''' </summary>
    Private Const _LoginRequest As String = "modulelogin"

    ''' <summary>Websocket that sends the login request</summary>
    Private ReadOnly _Socket As IWebsocket

    ''' <summary>Signals if login was successful</summary>
    Private _LoginWasSuccessful As Boolean

    ''' <summary>Assigned by the host on a successful login; is used for the particular module instance for future data access requests</summary>
    ''' <remarks>This ID is unique for a module and its instance id (module and instance name must be unique!) and is used specifically for this module instance and the host. The host responds only to this ID</remarks>
    Private _ServiceID As String

    ''' <summary>Socket used for the most recent login request</summary>
    Private _LoginSocket As IWebsocket

    ''' <summary>
    ''' With no socket, the overload without a socket parameter returns SocketWasNull. With no
    ''' options, or options that do not allow cancellation, the login can only end by answer or
    ''' timeout.
    ''' </summary>
    Sub New(Optional socket As IWebsocket = Nothing, Optional timeoutInterval As Integer = 10000, Optional sendMessages As Boolean = False, Optional loggingSystem As String = "SiMonModuleLogin", Optional options As clsHostLoginOptions = Nothing)
        MyBase.New(timeoutInterval, sendMessages, loggingSystem)
        _Socket = socket
        SetCancellationToken(options)
    End Sub

    Public Function SendAndWaitForLoginRequest(serviceName As String, securityKey As String, authMethod As HostAuthenticationType) As clsHostLoginResultArgs Implements IModuleLogin.SendAndWaitForLoginRequest
        Return SendAndWaitForLoginRequest(_Socket, serviceName, securityKey, authMethod)
    End Function

    ''' <summary>Blocks until timeout or received login response</summary>
    ''' <param name="socket">Socket for which the answer should be waited</param>
    ''' <param name="serviceName">service name to be used for the login</param>
    ''' <param name="securityKey">the security key to be used for the login</param>
    ''' <param name="authMethod">host authentication method to be used for the login</param>
    ''' <remarks>The answer can either be an error out of the call, a timeout, cancellation or the login response message that indicates if the login to the host was successful</remarks>
    ''' <returns>clsHostLoginResultArgs</returns>
    Public Function SendAndWaitForLoginRequest(socket As IWebsocket, serviceName As String, securityKey As String, authMethod As HostAuthenticationType) As clsHostLoginResultArgs Implements IModuleLogin.SendAndWaitForLoginRequest
        ' A socket that exists but is not usable is also reported as SocketWasNull.
        If socket Is Nothing OrElse socket.ConnectionUsable = False Then
            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.SocketWasNull, UnsuccessfulHostRequestReason.Unknown)
        End If

        ' Checked before any handler is attached, so this early return needs no cleanup.
        If WasOperationCancelled() Then
            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.Cancelled, UnsuccessfulHostRequestReason.Unknown)
        End If
        _LoginSocket = socket
        Try
            SendMessage("Trying to login, waiting for either timeout, cancellation or connection response")
            ' Handlers are attached and the timer is started before the request is sent, so a
            ' fast answer or an immediate timeout is not missed.
            AddHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            AddHandler socket.TextReceived, AddressOf WebsocketReceivedHandler
            RestartTimer(_TimeoutTimer, _TimeoutInterval)
            _CurrentCallback = SendLoginRequest(socket, serviceName, securityKey, authMethod)
            ' No wait limit of its own: only the timeout timer, a matching answer or the token
            ' ends it. A cancelled token throws OperationCanceledException, which is logged
            ' below; EvaluateResults then reports Cancelled.
            _ResetEvent.Wait(_CancellationToken)
        Catch ct As Exception
            LogError(ct)
        Finally
            ' The timer is stopped before its handler is removed. Both handlers are always
            ' detached, so repeated calls on one instance or socket do not stack handlers.
            _TimeoutTimer.Stop()
            RemoveHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            RemoveHandler socket.TextReceived, AddressOf WebsocketReceivedHandler
        End Try

        Return EvaluateResults()
    End Function

    ''' <summary>Evaluates the results after the login-process stopped (timeout, cancellation, answer)</summary>
    ''' <returns>clsHostLoginResultArgs</returns>
    Private Function EvaluateResults() As clsHostLoginResultArgs
        ' Cancellation is checked first, then timeout, then answer. A cancellation wins even
        ' if an answer or timeout was recorded at the same time.
        If WasOperationCancelled() Then
            SendMessage("Cancelled")
            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotLogin, UnsuccessfulHostRequestReason.Cancelled)
        End If

        If _TimeoutHasHappened Then
            SendMessage("Timeout")
            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotLogin, UnsuccessfulHostRequestReason.Timeout)
        End If

        If _WebsocketAnswerWasReceived = False Then
            SendMessage("No answer received")
            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotLogin, UnsuccessfulHostRequestReason.NoPayload)
        End If

        If _LoginWasSuccessful = True Then
            SendMessage("Login successful")
            Return clsHostLoginResultArgs.ServiceLoginSuccess(_LoginSocket, _ServiceID)
        End If

        ' An answer was received but the host reported Success = False.
        Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotLogin, UnsuccessfulHostRequestReason.Unknown)
    End Function

    ''' <summary>
    ''' Returns the callback GUID, or Nothing if building or sending fails. With Nothing no
    ''' answer can match, so the wait ends only by timeout or cancellation.
    ''' </summary>
    Private Function SendLoginRequest(socket As IWebsocket, serviceName As String, securityKey As String, authMethod As HostAuthenticationType) As String
        Try
            Dim value As JObject = New JObject
            Dim callBackGuid = Guid.NewGuid.ToString()
            Dim wsAppObject = New HostModuleLoginRequest With {.ModuleName = serviceName, .ModuleKey = securityKey, .AuthType = authMethod}

            Dim wsAppObjectString = modWebsocket.SerialiseAndCompress(wsAppObject)
            'We create the container object for the respective websocket type (server or client) by providing the 
            'base information for it. For the server type, we need the client ID that was issued previously - otherwise
            'the server does not know where to send the message. For the client, we need the callback ID for this message,
            'otherwise we can't process it on the client or the returning answers. 
            value = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(socket.GetActiveClient.WebSocketServiceID, _LoginRequest, wsAppObjectString, callBackGuid, "d", Nothing, socket.GetWSBase(), False, False)
            socket.SendWebSocket(value)
            Return callBackGuid
        Catch ex As Exception
            LogError(ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Runs on the socket's receive thread. Messages whose "c_id" does not match the current
    ''' callback (ignoring case) belong to other requests and are ignored.
    ''' </summary>
    Private Sub WebsocketReceivedHandler(sender As Object, e As TextFrameEventArgs)
        If WasOperationCancelled() Then
            Return
        End If

        Dim message = e.Text
        Dim jsonmessage = DirectCast(JsonConvert.DeserializeObject(message), JObject)
        Dim requestType = jsonmessage.GetValue("m")
        Dim callBackToken As JToken = jsonmessage.GetValue("c_id")

        If callBackToken Is Nothing OrElse String.Equals(_CurrentCallback, callBackToken.ToString, StringComparison.InvariantCultureIgnoreCase) = False Then
            Return
        End If
        Try
            ' Shares the semaphore with the timeout handler, so an answer and a timeout cannot
            ' both be recorded.
            _RequestSemaphore.Wait()
            Select Case requestType.ToString.ToLower()
                Case _LoginRequest
                    HandleServiceLoginResponse(jsonmessage)
                Case Else

            End Select
        Finally
            _RequestSemaphore.Release()
        End Try
    End Sub

    Private Sub HandleServiceLoginResponse(message As JObject)
        ' The timeout already ended the wait; a late answer is dropped.
        If _TimeoutHasHappened Then
            Return
        End If
        Dim response As HostModuleLoginResult = Nothing
        ' If the payload cannot be read, nothing is recorded and the wait continues until
        ' timeout or cancellation.
        If TryReadDataDecompressAndDeserialize(message, "d", response) = True Then
            _TimeoutTimer.Stop()
            _LoginWasSuccessful = response.Success
            _WebsocketAnswerWasReceived = True
            _ServiceID = response.ServiceID
            _ResetEvent.Set()
        End If
    End Sub

    Protected Overrides Sub ResetStatusVariables()
        MyBase.ResetStatusVariables()
        _LoginWasSuccessful = Nothing
    End Sub

    ''' <summary>Sends the login request on a background task and waits for the result</summary>
    ''' <param name="serviceName">service name to be used for the login</param>
    ''' <param name="securityKey">the security key to be used for the login</param>
    ''' <param name="authMethod">host authentication method to be used for the login</param>
    ''' <returns>clsHostLoginResultArgs</returns>
    Public Async Function SendAndWaitForLoginRequestAsync(serviceName As String, securityKey As String, authMethod As HostAuthenticationType) As Task(Of clsHostLoginResultArgs) Implements IModuleLogin.SendAndWaitForLoginRequestAsync
        ' Task.Run keeps the blocking wait off the caller's thread.
        Return Await Task.Run(Function() SendAndWaitForLoginRequest(_Socket, serviceName, securityKey, authMethod)).ConfigureAwait(False)
    End Function

    ''' <summary>Sends the login request on a background task and waits for the result</summary>
    ''' <param name="socket">Socket for which the answer should be waited</param>
    ''' <param name="serviceName">service name to be used for the login</param>
    ''' <param name="securityKey">the security key to be used for the login</param>
    ''' <param name="authMethod">host authentication method to be used for the login</param>
    ''' <returns>clsHostLoginResultArgs</returns>
    Public Async Function SendAndWaitForLoginRequestAsync(socket As IWebsocket, serviceName As String, securityKey As String, authMethod As HostAuthenticationType) As Task(Of clsHostLoginResultArgs) Implements IModuleLogin.SendAndWaitForLoginRequestAsync
        Return Await Task.Run(Function() SendAndWaitForLoginRequest(socket, serviceName, securityKey, authMethod)).ConfigureAwait(False)
    End Function

End Class
