' Logs a user or a service into a host over a websocket, either straight to a hostname or IP and
' the host port, or for remote connections through the router endpoint given at construction. Each
' synchronous login builds a client socket in GetConnection, connects it in TryConnect, which
' blocks on the inherited reset event until a connection-state event, the timeout timer or
' cancellation releases it, and then passes the connected socket to a login helper that sends the
' credentials and waits for the answer. The status flags, timer, semaphore and reset event
' inherited from RequestHandlerBase are instance state that every call and event handler on the
' object reads and writes, and they are reset before connecting and again before the login
' request. The Async variants run the synchronous methods on the thread pool.
Imports System.ComponentModel
Imports System.Net
Imports System.Security
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports WebSockets.Client
Imports WebSockets.Common
Imports WebSockets.Events
Imports WebSockets.Server

Public Class clsHostLogin
  Inherits RequestHandlerBase
  Implements IHostLogin

#Region "Properties"

  ''' <summary>
  ''' Used only for remote connections; the router URL becomes the socket target and the hostname
  ''' becomes the network name.
  ''' </summary>
  Private ReadOnly _RouterURL As String
  ''' <summary>
  ''' _HostPort is the target port for every hostname and IP overload; _RouterPort is used only when
  ''' the connection is remote.
  ''' </summary>
  Private ReadOnly _RouterPort, _HostPort As Integer

#End Region
#Region "Constructor and destructor"

  ''' <summary>
  ''' The timeout is in milliseconds and defaults to 20000. It is passed to the base class first,
  ''' followed by the message flag and the logging-system name.
  ''' </summary>
  Public Sub New(routerURL As String, routerPort As Integer, hostPort As Integer, Optional sendMessages As Boolean = False, Optional timeoutInterval As Integer = 20000, Optional loggingSystem As String = "GarroDorLogin")
    MyBase.New(timeoutInterval, sendMessages, loggingSystem)
    _RouterURL = routerURL
    _RouterPort = routerPort
    _HostPort = hostPort
  End Sub

#End Region
#Region "Class functions"

  ''' <summary>
  ''' If GetConnection yields Nothing, this overload returns Nothing rather than a result object,
  ''' unlike the socket overloads, which report SocketWasNull.
  ''' </summary>
  Public Function TryLogin(hostname As String, isRemote As Boolean, username As String, password As SecureString, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryLogin
    Dim socket = GetConnection(isRemote, hostname, _HostPort, options)
    If socket Is Nothing Then Return Nothing
    Return TryLogin(socket, username, password, options)
  End Function
  Public Function TryLogin(hostname As String, isRemote As Boolean, username As String, password As String, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryLogin
    Dim socket = GetConnection(isRemote, hostname, _HostPort, options)
    If socket Is Nothing Then Return Nothing
    Return TryLogin(socket, username, password, options)
  End Function
  ''' <summary>
  ''' IP overloads always connect directly (isRemote False), using the address's string form as the
  ''' target and _HostPort as the port.
  ''' </summary>
  Public Function TryLogin(ip As IPAddress, username As String, password As SecureString, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryLogin
    Dim socket = GetConnection(False, ip.ToString, _HostPort, options)
    If socket Is Nothing Then Return Nothing
    Return TryLogin(socket, username, password, options)
  End Function
  Public Function TryLogin(ip As IPAddress, username As String, password As String, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryLogin
    Dim socket = GetConnection(False, ip.ToString, _HostPort, options)
    If socket Is Nothing Then Return Nothing
    Return TryLogin(socket, username, password, options)
  End Function
  ''' <summary>
  ''' The first reason slot of each early result carries the failure and the second stays Unknown.
  ''' When the connection fails, the socket is closed before returning, and the result is Cancelled
  ''' if the token fired, otherwise CouldNotConnectSocket.
  ''' </summary>
  Public Function TryLogin(socket As IWebsocket, username As String, password As SecureString, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryLogin
    If socket Is Nothing Then Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.SocketWasNull, UnsuccessfulHostRequestReason.Unknown)

    ResetStatusVariables()

    SetCancellationToken(options)

    If Not TryConnect(socket) Then
      socket.ManuallyClose
      If WasOperationCancelled() Then Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.Cancelled, UnsuccessfulHostRequestReason.Unknown)
      Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotConnectSocket, UnsuccessfulHostRequestReason.Unknown)
    End If

    ' Clears the flags left by the connect phase, such as the answer-received flag, before the
    ' login phase begins.
    ResetStatusVariables()

    ' The helper gets the same timeout, message setting and options, under its own logging name.
    ' Its result is returned unchanged, after the socket is closed when the failure reason is
    ' CouldNotLogin.
    Dim login As New clsLogin(socket, _TimeoutInterval, _SendMessages, "SiMonLogin", options)
    Dim result = login.SendAndWaitForLoginRequest(socket, username, password)
    HandleWebsocketForUnsuccessfulLogin(result, socket)
    Return result
  End Function
  Public Function TryLogin(socket As IWebsocket, username As String, password As String, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryLogin
    If socket Is Nothing Then Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.SocketWasNull, UnsuccessfulHostRequestReason.Unknown)

    ResetStatusVariables()

    SetCancellationToken(options)

    If Not TryConnect(socket) Then
      socket.ManuallyClose
      If WasOperationCancelled() Then Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.Cancelled, UnsuccessfulHostRequestReason.Unknown)
      Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotConnectSocket, UnsuccessfulHostRequestReason.Unknown)
    End If

    ResetStatusVariables()

    Dim login As New clsLogin(socket, _TimeoutInterval, _SendMessages, "SiMonLogin", options)
    Dim result = login.SendAndWaitForLoginRequest(socket, username, password)
    HandleWebsocketForUnsuccessfulLogin(result, socket)
    Return result
  End Function

  ''' <summary>
  ''' The profile decides the route. For example, an Online profile connects through the router with
  ''' HostIdentifier as the network name, and any other type connects directly to HostIdentifier.
  ''' LoginName is used as the username.
  ''' </summary>
  Public Async Function TryLoginAsync(profile As clsUserProfile, password As String, Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryLoginAsync
    Return Await TryLoginAsync(profile.HostIdentifier, profile.ProfileType = UserProfileType.Online, profile.LoginName, password, options)
  End Function

  Public Async Function TryLoginAsync(profile As clsUserProfile, password As SecureString, Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryLoginAsync
    Return Await TryLoginAsync(profile.HostIdentifier, profile.ProfileType = UserProfileType.Online, profile.LoginName, password, options)
  End Function

  ''' <summary>
  ''' Task.Run moves the blocking connect and login waits off the caller's thread.
  ''' ConfigureAwait(False) means the continuation does not return to the caller's synchronization
  ''' context.
  ''' </summary>
  Public Async Function TryLoginAsync(hostname As String, isRemote As Boolean, username As String, password As SecureString, Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryLoginAsync
    Return Await Task.Run(Function() TryLogin(hostname, isRemote, username, password, options)).ConfigureAwait(False)
  End Function

  Public Async Function TryLoginAsync(hostname As String, isRemote As Boolean, username As String, password As String, Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryLoginAsync
    Return Await Task.Run(Function() TryLogin(hostname, isRemote, username, password, options)).ConfigureAwait(False)
  End Function

  Public Function TryServiceLogin(hostname As String, isRemote As Boolean, serviceName As String, securityKey As String, authMethod As HostAuthenticationType, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryServiceLogin
    Dim socket = GetConnection(isRemote, hostname, _HostPort, options)
    If socket Is Nothing Then Return Nothing
    Return TryServiceLogin(socket, serviceName, securityKey, authMethod, options)
  End Function

  Public Async Function TryServiceLoginAsync(hostname As String, isRemote As Boolean, serviceName As String, securityKey As String, authMethod As HostAuthenticationType, Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryServiceLoginAsync
    Return Await Task.Run(Function() TryServiceLogin(hostname, isRemote, serviceName, securityKey, authMethod, options)).ConfigureAwait(False)
  End Function

  Public Async Function TryServiceLoginAsync(socket As IWebsocket, serviceName As String, securityKey As String, authMethod As HostAuthenticationType, Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryServiceLoginAsync
    Return Await Task.Run(Function() TryServiceLogin(socket, serviceName, securityKey, authMethod, options)).ConfigureAwait(False)
  End Function

  ''' <summary>
  ''' Unlike the user login, connecting is optional here. With options Nothing or ConnectWebsocket
  ''' unset, GetValueOrDefault(True) yields True and the socket is connected; with False, an already
  ''' connected socket is used as it is.
  ''' </summary>
  Public Function TryServiceLogin(socket As IWebsocket, serviceName As String, securityKey As String, authMethod As HostAuthenticationType, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryServiceLogin
    If socket Is Nothing Then Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.SocketWasNull, UnsuccessfulHostRequestReason.Unknown)

    ResetStatusVariables()

    SetCancellationToken(options)

    If (options?.ConnectWebsocket).GetValueOrDefault(True) Then
      If Not TryConnect(socket) Then
        socket.ManuallyClose
        If WasOperationCancelled() Then Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.Cancelled, UnsuccessfulHostRequestReason.Unknown)
        Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotConnectSocket, UnsuccessfulHostRequestReason.Unknown)
      End If
    End If

    ResetStatusVariables()

    ' The service name, security key and authentication method go to the module login helper in
    ' place of user credentials.
    Dim login As New clsModuleLogin(socket, _TimeoutInterval, _SendMessages, "SiMonModuleLogin", options)
    Dim result = login.SendAndWaitForLoginRequest(socket, serviceName, securityKey, authMethod)
    HandleWebsocketForUnsuccessfulLogin(result, socket)
    Return result
  End Function

#End Region
#Region "Helper functions"

  Private Function GetConnection(isRemote As Boolean, hostname As String, Optional hostport As Integer = DefaultHostPort, Optional options As clsHostLoginOptions = Nothing) As IWebsocket
    Dim forceRouter As Boolean = False
    If options IsNot Nothing Then forceRouter = options.ForceRouter
    Dim logMessageToSend As String = $"Init connection: [remote: {isRemote}]{If(Not isRemote, "", ", [router-url: " & _RouterURL & "], [router-port: " & CStr(_RouterPort) & "], [force-router: " & CStr(forceRouter) & "]")}, [hostname: {hostname}], [port: {hostport}]"
    Trace.TraceWarning(logMessageToSend)
    SendMessage(logMessageToSend, MessagePriority.Default)

    Dim wsInitInfo As clsWSInitInfo

    ' The remote route targets the router on channel "router" and takes its secure-connection flag
    ' from options, defaulting to False. The direct route targets the hostname and port and never
    ' uses a secure connection.
    If isRemote Then
      wsInitInfo = New clsWSInitInfo With {
        .isHost = False,
        .isRemoteConnection = True,
        .targetIP = _RouterURL,
        .targetPort = _RouterPort,
        .targetChannel = "router",
        .networkname = hostname,
        .forceRouterConnection = forceRouter,
        .UseSecureConnection = If(options?.IsSecureConnection, False)
        }
    Else
      wsInitInfo = New clsWSInitInfo With {
        .isHost = False,
        .isRemoteConnection = False,
        .targetIP = hostname,
        .targetPort = hostport,
        .UseSecureConnection = False
        }
    End If

    Dim ws As New clsWSClient(wsInitInfo)
    Return ws
  End Function

  ''' <summary>
  ''' The handlers are attached and the timer is started before InitConnection, so a state change
  ''' raised during connection setup is not missed. The Finally block stops the timer and detaches
  ''' both handlers, so later socket or timer events no longer reach this instance.
  ''' </summary>
  Private Function TryConnect(socket As IWebsocket) As Boolean
    Try
      AddHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
      AddHandler socket.ConnectionStateChanged, AddressOf SocketConnectionStateChangedHandler
      Const waitingText As String = "Trying to connect, waiting for either timeout ({0}ms), cancellation or connection response"
      Dim message As String = String.Format(waitingText, _TimeoutInterval)
      SendMessage(message, MessagePriority.Default)
      Trace.TraceWarning(message)
      RestartTimer(_TimeoutTimer, _TimeoutInterval)

      socket.InitConnection()
      ' Waiting with the token throws OperationCanceledException on cancellation. That exception
      ' is caught and logged here, and EvaluateConnectionResult then reports the cancellation.
      _ResetEvent.Wait(_CancellationToken)
    Catch ex As Exception
      LogError(ex)
    Finally
      _TimeoutTimer.Stop()
      RemoveHandler socket.ConnectionStateChanged, AddressOf SocketConnectionStateChangedHandler
      RemoveHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
    End Try
    Return EvaluateConnectionResult()
  End Function
  ''' <summary>
  ''' Follows the same wait pattern as TryConnect, but it listens for text frames instead of
  ''' connection-state changes. It stores the request's call id in _CurrentCallback.
  ''' </summary>
  Private Function SendAndWaitForHostInfoRequest(socket As IWebsocket, hostname As String) As Boolean
    Try
      SendMessage("Trying to fetch host information, waiting for either timeout or connection response", MessagePriority.Default)
      AddHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
      AddHandler socket.TextReceived, AddressOf WebsocketReceivedHandler
      RestartTimer(_TimeoutTimer, _TimeoutInterval)

      _CurrentCallback = SendHostInfoRequest(socket, hostname)
      _ResetEvent.Wait(_CancellationToken)
    Catch ex As Exception
      LogError(ex)
    Finally
      _TimeoutTimer.Stop()
      RemoveHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
      RemoveHandler socket.TextReceived, AddressOf WebsocketReceivedHandler
    End Try
    Return EvaluateConnectionResult()
  End Function

  ''' <summary>
  ''' Sends a "gethostendpointinformation" request for the hostname, tagged with a fresh GUID. The
  ''' GUID is returned so a reply can be matched to it, and Nothing is returned if building or
  ''' sending the request throws.
  ''' </summary>
  Private Function SendHostInfoRequest(socket As IWebsocket, hostname As String) As String
    Try
      Dim jsonData = New JObject()
      Dim call_guid = Guid.NewGuid().ToString
      jsonData = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(socket.GetActiveClient.WebSocketServiceID, "gethostendpointinformation", hostname, call_guid, "d", Nothing, socket.GetWSBase, False, False)
      socket.SendWebSocket(jsonData)
      Return call_guid
    Catch ex As Exception
      LogError(ex)
    End Try

    Return Nothing
  End Function

  ''' <summary>
  ''' The semaphore serializes this handler with the other handlers that touch the shared flags, and
  ''' the Finally block releases it even on the early Exit Sub paths. Events arriving after a
  ''' timeout are ignored. The property name is compared without regard to case.
  ''' </summary>
  Private Sub SocketPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
    Try
      _RequestSemaphore.Wait()

      If _TimeoutHasHappened Then Exit Sub

      If Not TypeOf sender Is IWebsocket Then Exit Sub
      Dim socket = CType(sender, IWebsocket)
      If String.Equals(e.PropertyName, "ConnectionUsable", StringComparison.InvariantCultureIgnoreCase) Then
        If socket.ConnectionUsable Then
          _TimeoutTimer?.Stop()
          _WebsocketAnswerWasReceived = True
          _ResetEvent.Set()
        End If
      End If
    Finally
      _RequestSemaphore.Release()
    End Try
  End Sub

  ''' <summary>
  ''' Both isConnected and ConnectionUsable must be true before the waiting thread is released. A
  ''' connected but unusable socket keeps the wait running until the timeout or cancellation ends
  ''' it.
  ''' </summary>
  Private Sub SocketConnectionStateChangedHandler(sender As Object, isConnected As Boolean)
    Try
      _RequestSemaphore.Wait()

      If _TimeoutHasHappened Then Exit Sub

      If Not TypeOf sender Is IWebsocket Then Exit Sub
      Dim socket = CType(sender, IWebsocket)
      If isConnected AndAlso socket.ConnectionUsable Then
        _TimeoutTimer?.Stop()
        _WebsocketAnswerWasReceived = True
        _ResetEvent.Set()
      End If
    Finally
      _RequestSemaphore.Release()
    End Try
  End Sub

  ''' <summary>
  ''' Parses the frame as a JSON object and reads the message type "m", lower-cased, and the call id
  ''' "c_id".
  ''' </summary>
  Private Sub WebsocketReceivedHandler(sender As Object, e As TextFrameEventArgs)
    Dim json As String = e.Text
    Dim o = CType(JsonConvert.DeserializeObject(json), JObject)
    Dim message_type_token As JToken = o.GetValue("m")
    Dim call_guid_token As JToken = o.GetValue("c_id")

    Dim message_type_string = message_type_token.ToString().ToLower()

  End Sub

  Protected Overrides Sub ResetStatusVariables()
    MyBase.ResetStatusVariables()

  End Sub

  ''' <summary>
  ''' Only a CouldNotLogin failure closes the socket here. Successful logins and other failure
  ''' reasons leave it open for the caller.
  ''' </summary>
  Private Sub HandleWebsocketForUnsuccessfulLogin(loginResult As clsHostLoginResultArgs, socket As IWebsocket)
    If loginResult.WasSuccessful Then Exit Sub
    If Not loginResult.UnsuccessfulReason = UnsuccessfulHostRequestReason.CouldNotLogin Then Exit Sub

    _LogWrapper.LogInfo("Closing websocket connection after unsuccessful login")
    socket.ManuallyClose
  End Sub

  ''' <summary>
  ''' The checks run in order, so cancellation takes precedence over a timeout, and a timeout takes
  ''' precedence over a received answer. The method returns True only when an answer arrived and
  ''' neither of the other two happened.
  ''' </summary>
  Private Function EvaluateConnectionResult() As Boolean
    If WasOperationCancelled() Then
      SendMessage("Cancelled", MessagePriority.Default)
      Return False
    ElseIf _TimeoutHasHappened Then
      SendMessage("Timeout", MessagePriority.Default)
      Return False
    ElseIf Not _WebsocketAnswerWasReceived Then
      SendMessage("No answer received", MessagePriority.Default)
      Return False
    Else
      SendMessage("Connection response received", MessagePriority.Default)
      Return True
    End If
  End Function

#End Region

End Class
