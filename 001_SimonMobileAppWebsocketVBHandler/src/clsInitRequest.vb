' Sends one named request over a websocket and blocks until a matching reply arrives, a timer
' fires, or the cancellation token is triggered, then turns the outcome into a result object.
' SendAndWaitForAnswer attaches a timer handler and a text-received handler, sends the request,
' and waits on a ManualResetEventSlim. Each handler records its outcome and signals the event
' under a shared lock, and each bails out if the other has already recorded one, so the first of
' reply or timeout decides. The Async overloads run the same blocking call on the thread pool, and
' status text goes to Trace and an optional progress sink.
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports WebSockets.Events

Public Class clsInitRequest
    Implements IInitRequest

    Public Event StatusMessage(ByVal sender As Object, ByVal message As String)

    Private ReadOnly _Socket As IWebsocket
    Private ReadOnly _RequestEnumValue As clsCacheBase.WebsocketMessageType
    Private ReadOnly _RequestVersion As Integer
    ''' <summary>
    ''' Enum description used both as the outgoing message name and to recognise the reply by its
    ''' "m" field.
    ''' </summary>
    Private ReadOnly _RequestString As String
    Private ReadOnly _Progress As IProgress(Of ProgressArgs)
    Private ReadOnly _AddTimestampToProgress As Boolean
    Private ReadOnly _Logger As ILogger
    Private ReadOnly _Token As CancellationToken
    ''' <summary>
    ''' Signalled by whichever handler decides the outcome; the sending thread blocks on it.
    ''' </summary>
    Private ReadOnly _ResetEvent As New ManualResetEventSlim
    Private ReadOnly _RequestLock As New Object

    Private _TimeoutTimer As New Timers.Timer()
    Private _TimeoutInterval As Integer
    ''' <summary>
    ''' These flags are written by the timer and socket handlers on other threads under _RequestLock
    ''' and read by the sender after the wait returns.
    ''' </summary>
    Private _TimeoutHasHappened As Boolean
    Private _WebsocketAnswerWasReceived As Boolean
    Private _WebsocketAnswerItem As JObject
    Private _WebsocketAnswerText As String

    Public Sub New(socket As IWebsocket,
                   initRequest As clsCacheBase.WebsocketMessageType,
                   requestVersion As Integer,
                   token As CancellationToken,
                   Optional progress As IProgress(Of ProgressArgs) = Nothing,
                   Optional timeoutIntervalInMS As Integer = 10000)
        _Token = token
        _Socket = socket
        _RequestEnumValue = initRequest
        _RequestVersion = requestVersion
        _RequestString = initRequest.GetEnumDescription()
        _Progress = progress
        ' A zero or negative interval becomes Integer.MaxValue milliseconds, roughly 24.8 days,
        ' which in practice turns the timeout off.
        If timeoutIntervalInMS <= 0 Then timeoutIntervalInMS = Integer.MaxValue
        _TimeoutInterval = timeoutIntervalInMS
        _Logger = New clsSimpleLogger("SiMonInitRequest", True, True, SiMon_Logging.clsMainLogger.LoggerPlatform.Windows, SiMon_Logging.SimonLogLevel.Debug)
    End Sub

    Public Function SendAndWaitForInitRequest() As clsInitRequestResultArgs Implements IInitRequest.SendAndWaitForInitRequest
        Return SendAndWaitForAnswer(New Dictionary(Of String, String))
    End Function

    Public Function SendAndWaitForAnswer(requestParameters As Dictionary(Of String, String)) As clsInitRequestResultArgs Implements IInitRequest.SendAndWaitForAnswer
        Try
            SendMessage("Trying to send init request and waiting for answer")
            ' Handlers are attached and the timer started before sending, so a fast reply is not
            ' missed and the timeout also covers the send itself.
            AddHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            AddHandler _Socket.TextReceived, AddressOf WebsocketReceivedHandler
            RestartTimer(_TimeoutTimer, _TimeoutInterval)
            Dim parameters As New Dictionary(Of String, String) From {
                    {"version", _RequestVersion.ToString()}
                }
            ' Caller parameters are copied after "version", so a caller-supplied "version" key
            ' overrides the constructor's request version.
            For Each sParameter As KeyValuePair(Of String, String) In requestParameters
                parameters(sParameter.Key) = sParameter.Value
            Next
            ' Send message
            Dim iJObject As JObject = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(_Socket.GetActiveClient().WebSocketServiceID, _RequestString, "", "", "value", parameters, _Socket.GetWSBase(), False, False)
            _Socket.SendWebSocket(iJObject)

            SendMessage("Request sent, waiting for answer")
            ' Wait throws OperationCanceledException when the token is cancelled, which the first
            ' Catch turns into a Cancelled result.
            _ResetEvent.Wait(_Token)
            SendMessage("Finished waiting")

            ' Checked in this order: cancellation wins over timeout, and timeout over a missing
            ' answer.
            If _Token.IsCancellationRequested Then
                SendMessage("Cancelled")
                Return New clsInitRequestResultArgs(UnsuccessfulRequestReason.Cancelled)
            End If

            If _TimeoutHasHappened Then
                SendMessage("Timeout")
                Return New clsInitRequestResultArgs(UnsuccessfulRequestReason.Timeout)
            End If

            If Not _WebsocketAnswerWasReceived Then
                SendMessage("No answer received")
                Return New clsInitRequestResultArgs(UnsuccessfulRequestReason.NoPayload)
            End If

            ' A received answer always has a parsed object here; if not, control falls through to
            ' the Unknown result at the end.
            If _WebsocketAnswerItem IsNot Nothing Then
                SendMessage("Init successful")
                Return New clsInitRequestResultArgs(_WebsocketAnswerText, _WebsocketAnswerItem)
            End If
        Catch ex As OperationCanceledException When _Token.IsCancellationRequested
            SendMessage("Cancelled")
            Return New clsInitRequestResultArgs(UnsuccessfulRequestReason.Cancelled)
        Catch ex As Exception
            ' Any other failure, for example while building or sending the message, is reported to
            ' the progress sink and ends in an Unknown result.
            LogError(ex, "")
        Finally
            ' The timer is stopped and both handlers detached on every exit path, so no handler
            ' stays subscribed to the socket after the call.
            _TimeoutTimer.Stop()
            RemoveHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            RemoveHandler _Socket.TextReceived, AddressOf WebsocketReceivedHandler
        End Try
        Return New clsInitRequestResultArgs(UnsuccessfulRequestReason.Unknown)
    End Function

    Private Sub TimeoutTimerElapsedHandler(sender As Object, e As Timers.ElapsedEventArgs)
        ' The unlocked check is only a fast exit; it is repeated under the lock because the reply
        ' handler may be recording an answer at the same moment.
        If _WebsocketAnswerWasReceived Then Return
        SyncLock _RequestLock
            If _WebsocketAnswerWasReceived Then Return
            If _Token.IsCancellationRequested Then Return

            _TimeoutHasHappened = True
            _ResetEvent.Set()
            _TimeoutTimer?.Stop()
        End SyncLock
    End Sub

    Private Sub WebsocketReceivedHandler(sender As Object, e As TextFrameEventArgs)
        Dim iText As String = e.Text
        If String.IsNullOrWhiteSpace(iText) Then Return
        Dim iJObject As JObject = CType(JsonConvert.DeserializeObject(iText), JObject)

        ' Frames without an "m" field cannot be matched and are ignored.
        Dim jToken As JToken = iJObject.GetValue("m")
        If jToken Is Nothing Then Return
        Dim mValue As String = jToken.ToString()

        Dim continuationIDToken As JToken = iJObject.GetValue("c_id")


        ' Matching is case-insensitive, so a reply whose "m" differs from the request name only in
        ' letter case still counts.
        If StringComparer.OrdinalIgnoreCase.Equals(mValue, _RequestString) Then
            ' I do not use cID, since the Server/Client is not sending cID currently for init Requests (at least I don't know how to get c_Id)
            If _TimeoutHasHappened Then Return
            SyncLock _RequestLock
                If _TimeoutHasHappened Then Return
                If _Token.IsCancellationRequested Then Return
                ' Text and object are stored before the flag and the Set, so the woken sender sees
                ' a complete answer.
                _WebsocketAnswerText = iText
                _WebsocketAnswerItem = iJObject
                _WebsocketAnswerWasReceived = True
                _ResetEvent.Set()
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Clears the outcome flags and the event so a new wait would start unsignalled.
    ''' </summary>
    Private Sub ResetStatusVariables()
        _TimeoutHasHappened = False
        _WebsocketAnswerWasReceived = False
        _WebsocketAnswerItem = Nothing
        _ResetEvent.Reset()
    End Sub

    Private Sub RestartTimer(timer As Timers.Timer, interval As Integer)
        If timer Is Nothing Then Return
        ' Stopping before changing Interval makes the countdown restart from the full interval.
        timer.Stop()
        timer.Interval = interval
        timer.Start()
    End Sub

    Private Sub SendMessage(message As String, Optional traceMessage As Boolean = True)
        ' With traceMessage False the text skips Trace but still reaches the progress sink.
        If traceMessage Then Trace.TraceInformation(message)
        RaiseStatusMessage(message)
    End Sub

    Public Sub LogInfo(info As String)
        RaiseStatusMessage(info)
    End Sub

    Public Sub LogError(ex As Exception, Optional message As String = "")
        RaiseErrorMessage(ex, message)
    End Sub

    Private Sub RaiseStatusMessage(message As String)
        ' Without a progress sink, status and error reports are dropped silently.
        If _Progress Is Nothing Then Return
        Me._Progress.Report(ProgressArgs.InfoMessage(message))
    End Sub

    Private Sub RaiseErrorMessage(ByVal [error] As Exception, Optional message As String = "")
        If _Progress Is Nothing Then Return
        Me._Progress.Report(ProgressArgs.ErrorMessage([error], message))
    End Sub

    Public Async Function SendAndWaitForInitRequestAsync() As Task(Of clsInitRequestResultArgs) Implements IInitRequest.SendAndWaitForInitRequestAsync
        ' If the token is already cancelled before the task starts, Task.Run cancels the task and
        ' the Await throws OperationCanceledException instead of returning a Cancelled result.
        Return Await Task.Run(Function() SendAndWaitForAnswer(New Dictionary(Of String, String)), _Token)
    End Function

    Public Async Function SendAndWaitForInitRequestAsync(requestParameters As Dictionary(Of String, String)) As Task(Of clsInitRequestResultArgs) Implements IInitRequest.SendAndWaitForInitRequestAsync
        ' Same as the overload above, but passes the caller's extra parameters into the request.
        Return Await Task.Run(Function() Me.SendAndWaitForAnswer(requestParameters), _Token)
    End Function

End Class
