Imports System.Security
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports WebSockets.Events

''' <summary>
''' User login on a host: sends "userlogin" with username and passwort and waits for the host's answer
''' ("d" = "id|startupschema|userxamltag", or "False"), a timeout or cancellation.
''' </summary>
''' <seealso cref="clsModuleLogin" />
Public Class clsLogin
    Inherits RequestHandlerBase
    Implements ILogin

    ''' <summary>Compared with the lowercased "m" field of incoming messages</summary>
    Private Const _LoginRequest As String = "userlogin"

    ''' <summary>
    ''' Used by the overloads that take no socket; when it is Nothing those calls return
    ''' SocketWasNull.
    ''' </summary>
    Private ReadOnly _Socket As IWebsocket
    ''' <summary>
    ''' Written by WebsocketReceivedHandler while it holds _RequestSemaphore, and read by
    ''' EvaluateResults after the wait ends.
    ''' </summary>
    Private _LoginWasSuccessful As Boolean
    Private _StartupSchema As String
    Private _UserXamlTag As String

    ''' <summary>
    ''' timeoutInterval is in milliseconds and starts counting when the request is sent; options
    ''' only feeds the cancellation token.
    ''' </summary>
    Sub New(Optional socket As IWebsocket = Nothing, Optional timeoutInterval As Integer = 10000, Optional sendMessages As Boolean = False, Optional loggingSystem As String = "SiMonLogin", Optional options As clsHostLoginOptions = Nothing)
        MyBase.New(timeoutInterval, sendMessages, loggingSystem)
        _Socket = socket
        SetCancellationToken(options)
    End Sub

    Public Function SendAndWaitForLoginRequest(username As String, password As String) As clsHostLoginResultArgs Implements ILogin.SendAndWaitForLoginRequest
        Return SendAndWaitForLoginRequest(_Socket, username, password)
    End Function

    Public Function SendAndWaitForLoginRequest(username As String, password As SecureString) As clsHostLoginResultArgs Implements ILogin.SendAndWaitForLoginRequest
        Return SendAndWaitForLoginRequest(_Socket, username, password)
    End Function

    Public Function SendAndWaitForLoginRequest(socket As IWebsocket, username As String, password As SecureString) As clsHostLoginResultArgs Implements ILogin.SendAndWaitForLoginRequest
        ' The SecureString becomes a plain string here, because the request carries the password
        ' as a JSON parameter.
        Return SendAndWaitForLoginRequest(socket, username, SecureStrings.ConvertToUnsecureString(password))
    End Function

    ''' <summary>Blocks until the login answer, the timeout or cancellation</summary>
    Public Function SendAndWaitForLoginRequest(socket As IWebsocket, username As String, password As String) As clsHostLoginResultArgs Implements ILogin.SendAndWaitForLoginRequest
        ' A Nothing socket and an unusable connection give the same SocketWasNull result, before
        ' anything is sent or subscribed.
        If socket Is Nothing OrElse socket.ConnectionUsable = False Then
            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.SocketWasNull, UnsuccessfulHostRequestReason.Unknown)
        End If

        ' A token cancelled before sending gives Cancelled as the first reason; cancellation
        ' during the wait gives CouldNotLogin with Cancelled as the detail instead.
        If WasOperationCancelled() Then
            Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.Cancelled, UnsuccessfulHostRequestReason.Unknown)
        End If
        Try
            SendMessage("Trying to login, waiting for either timeout, cancellation or connection response")
            ' Both handlers are attached and the timer started before the request is sent, so an
            ' answer that arrives at once is still caught.
            AddHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            AddHandler socket.TextReceived, AddressOf WebsocketReceivedHandler
            RestartTimer(_TimeoutTimer, _TimeoutInterval)
            ' _CurrentCallback holds the request's guid; the receive handler accepts only an
            ' answer whose c_id equals it.
            _CurrentCallback = SendLoginRequest(socket, username, password)
            ' Returns when the receive handler sets _ResetEvent; cancelling the token ends the
            ' wait with an exception, which the Catch logs before EvaluateResults reports
            ' Cancelled.
            _ResetEvent.Wait(_CancellationToken)
        Catch ex As Exception
            LogError(ex)
        Finally
            ' Removing both handlers matters when the same instance logs in again, otherwise each
            ' call would add another receive handler.
            _TimeoutTimer.Stop()
            RemoveHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            RemoveHandler socket.TextReceived, AddressOf WebsocketReceivedHandler
        End Try

        ' The result is built after cleanup, so even a send or wait failure returns a result
        ' object rather than throwing.
        Return EvaluateResults(socket)
    End Function

    ''' <summary>
    ''' The checks run in priority order: cancellation wins over a timeout, a timeout over a missing
    ''' answer, and only a received answer can be a success or an invalid password.
    ''' </summary>
    Private Function EvaluateResults(socket As IWebsocket) As clsHostLoginResultArgs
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
            Return clsHostLoginResultArgs.UserLoginSuccess(socket, _StartupSchema, _UserXamlTag)
        End If

        ' The host answered "False": user unknown or wrong password.
        Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotLogin, UnsuccessfulHostRequestReason.InvalidPassword)
    End Function

    Private Function SendLoginRequest(socket As IWebsocket, username As String, password As String) As String
        Try
            Dim callBackGuid = Guid.NewGuid.ToString()
            Dim parameters As New Dictionary(Of String, String) From {{"username", username}, {"passwort", password}}
            ' Username and password become top-level keys through additionalParameters, while "d"
            ' stays empty.
            Dim value As JObject = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(socket.GetActiveClient.WebSocketServiceID, _LoginRequest, "", callBackGuid, "d", parameters, socket.GetWSBase(), False, False)
            socket.SendWebSocket(value)
            Return callBackGuid
        Catch ex As Exception
            LogError(ex)
        End Try

        ' With Nothing as callback, the handler only matches a userlogin message that carries no
        ' c_id.
        Return Nothing
    End Function

    Private Sub WebsocketReceivedHandler(sender As Object, e As TextFrameEventArgs)
        If WasOperationCancelled() Then Return

        ' Every text frame on the socket comes here while the login waits, so frames for other
        ' requests are dropped by the c_id and method checks below.
        Dim jsonmessage = DirectCast(JsonConvert.DeserializeObject(e.Text), JObject)
        Dim requestType = jsonmessage.GetValue("m")
        Dim callBackToken As JToken = jsonmessage.GetValue("c_id")

        ' Both comparisons ignore case.
        If Not String.Equals(_CurrentCallback, callBackToken?.ToString, StringComparison.InvariantCultureIgnoreCase) Then Return
        If Not String.Equals(requestType?.ToString, _LoginRequest, StringComparison.InvariantCultureIgnoreCase) Then Return
        Try
            ' The semaphore keeps this and the timeout handler from both deciding the outcome;
            ' once the timeout has happened, a late answer is dropped and the result stays
            ' Timeout.
            _RequestSemaphore.Wait()
            If _TimeoutHasHappened Then Return
            _TimeoutTimer.Stop()
            ' "id|startupschema|userxamltag" on success, "False" otherwise.
            Dim answer() As String = If(jsonmessage.GetValue("d")?.ToString, "False").Split("|"c)
            ' Three or more parts mean success: "7|main|admin" gives startup schema "main" and tag
            ' "admin", while "False" or a missing "d" gives one part and a refused login.
            _LoginWasSuccessful = answer.Length >= 3
            If _LoginWasSuccessful Then
                _StartupSchema = answer(1)
                _UserXamlTag = answer(2)
            End If
            _WebsocketAnswerWasReceived = True
            _ResetEvent.Set()
        Finally
            _RequestSemaphore.Release()
        End Try
    End Sub

    Protected Overrides Sub ResetStatusVariables()
        MyBase.ResetStatusVariables()
        ' Assigning Nothing to a Boolean sets it to False.
        _LoginWasSuccessful = Nothing
    End Sub

    Public Async Function SendAndWaitForLoginRequestAsync(username As String, password As String) As Task(Of clsHostLoginResultArgs) Implements ILogin.SendAndWaitForLoginRequestAsync
        ' Task.Run puts the blocking wait on a thread-pool thread, so the caller's thread is not
        ' held while waiting for the host.
        Return Await Task.Run(Function() SendAndWaitForLoginRequest(_Socket, username, password)).ConfigureAwait(False)
    End Function

    Public Async Function SendAndWaitForLoginRequestAsync(username As String, password As SecureString) As Task(Of clsHostLoginResultArgs) Implements ILogin.SendAndWaitForLoginRequestAsync
        Return Await Task.Run(Function() SendAndWaitForLoginRequest(_Socket, username, password)).ConfigureAwait(False)
    End Function

    Public Async Function SendAndWaitForLoginRequestAsync(socket As IWebsocket, username As String, password As String) As Task(Of clsHostLoginResultArgs) Implements ILogin.SendAndWaitForLoginRequestAsync
        Return Await Task.Run(Function() SendAndWaitForLoginRequest(socket, username, password)).ConfigureAwait(False)
    End Function

    Public Async Function SendAndWaitForLoginRequestAsync(socket As IWebsocket, username As String, password As SecureString) As Task(Of clsHostLoginResultArgs) Implements ILogin.SendAndWaitForLoginRequestAsync
        Return Await Task.Run(Function() SendAndWaitForLoginRequest(socket, username, password)).ConfigureAwait(False)
    End Function

End Class
