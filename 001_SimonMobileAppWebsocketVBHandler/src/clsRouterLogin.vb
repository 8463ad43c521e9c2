' Opens a router websocket connection and blocks until it becomes usable, the timeout fires or
' cancellation is requested. The public async TryConnect builds a client socket from the stored
' address settings, clears the shared status flags of RequestHandlerBase, applies the token and
' optional timeout, then calls the private TryConnect. That overload wires the timer and
' connection-state handlers, starts the timer, starts the connection and waits on the reset event.
' Either handler can set the event, and the outcome is then read from the flags; a failed socket
' is closed.
Imports WebSockets.Client
Imports WebSockets.Common

''' <seealso cref="RequestHandlerBase" />
''' <seealso cref="IRouterLogin" />
Public Class clsRouterLogin
    Inherits RequestHandlerBase
    Implements IRouterLogin

    Private ReadOnly _URL As String
    Private ReadOnly _Port As Integer
    Private ReadOnly _Network As String
    Private ReadOnly _Channel As String

    Sub New(url As String, port As Integer, channel As String, network As String, Optional timeoutInterval As Integer = 10000, Optional sendMessages As Boolean = False, Optional loggingSystem As String = "RouterLogin")
        MyBase.New(timeoutInterval, sendMessages, loggingSystem)
        _URL = url
        _Port = port
        _Network = network
        _Channel = channel
    End Sub

    Private Function CreateRouterConnection() As IWebsocket
        Dim initInfo As clsWSInitInfo = New clsWSInitInfo With {
            .isHost = True,
            .isRemoteConnection = True,
            .targetIP = _URL,
            .targetPort = _Port,
            .targetChannel = _Channel,
            .networkname = _Network
        }
        Dim s As New clsWSClient(initInfo)
        Return s
    End Function

    ''' <summary>
    ''' Handlers are attached before InitConnection so an immediate state change is not missed, and
    ''' removed in Finally so a later attempt on the same timer gets no stale callbacks. If the
    ''' token fires, Wait throws; that is logged here and then reported as a cancellation by
    ''' EvaluateConnectionResult.
    ''' </summary>
    Private Function TryConnect(socket As IWebsocket) As Boolean
        Try
            AddHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            AddHandler socket.ConnectionStateChanged, AddressOf SocketConnectionStateChangedHandler
            SendMessage("Trying to connect, waiting for either timeout, cancellation or connection response")
            RestartTimer(_TimeoutTimer, _TimeoutInterval)
            socket.InitConnection()
            _ResetEvent.Wait(_CancellationToken)
        Catch ct As Exception
            LogError(ct)
        Finally
            _TimeoutTimer.Stop()
            RemoveHandler socket.ConnectionStateChanged, AddressOf SocketConnectionStateChangedHandler
            RemoveHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
        End Try

        Return EvaluateConnectionResult()
    End Function

    ''' <summary>
    ''' Shares the semaphore with the timeout handler, so only one of "connected" or "timed out" is
    ''' recorded. Once a timeout is set, later state changes are ignored, and a disconnected or
    ''' unusable state leaves the wait running.
    ''' </summary>
    Private Sub SocketConnectionStateChangedHandler(sender As Object, isConnected As Boolean)
        Try
            _RequestSemaphore.Wait()
            If _TimeoutHasHappened Then Return
            If TypeOf sender IsNot IWebsocket Then
                Return
            End If

            Dim sock As IWebsocket = sender
            If isConnected AndAlso sock.ConnectionUsable Then
                _TimeoutTimer?.Stop()
                _WebsocketAnswerWasReceived = True
                _ResetEvent.Set()

            End If
        Finally
            _RequestSemaphore.Release()
        End Try

    End Sub

    Private Function EvaluateConnectionResult() As Boolean
        ' Cancellation is checked first, so it wins over a timeout.
        If WasOperationCancelled() Then
            SendMessage("Cancelled")
            Return False
        End If

        If _TimeoutHasHappened Then
            SendMessage("Timeout")
            Return False
        End If
        If _WebsocketAnswerWasReceived = False Then
            SendMessage("No answer received")
            Return False
        End If
        SendMessage("Connection response received")
        Return True
    End Function


    ''' <summary>Connects to the router</summary>
    ''' <returns>clsRouterLoginResultArgs</returns>
    Public Async Function TryConnect(Optional token As Threading.CancellationToken = Nothing, Optional timeoutInterval As Integer = Integer.MinValue) As Task(Of clsRouterLoginResultArgs) Implements IRouterLogin.TryConnect
        Dim socket = CreateRouterConnection()
        If socket Is Nothing Then
            Return New clsRouterLoginResultArgs(False, Nothing)
        End If
        ResetStatusVariables()
        SetCancellationToken(token)
        ' Integer.MinValue means no value was given. A value of zero or less is ignored, so -5
        ' keeps the current interval, e.g. 10000. An accepted value stays in effect for later
        ' calls.
        If timeoutInterval <> Integer.MinValue Then
            If timeoutInterval > 0 Then
                _TimeoutInterval = timeoutInterval
            End If
        End If
        If Not TryConnect(socket) Then
            socket.ManuallyClose()
            Return New clsRouterLoginResultArgs(False, Nothing)
        End If
        ' Clears the flags again after success and drops this call's token, so the next call
        ' starts fresh.
        ResetStatusVariables()
        Await Task.CompletedTask
        Return New clsRouterLoginResultArgs(socket IsNot Nothing, socket)
    End Function

End Class
