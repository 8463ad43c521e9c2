' Sends one request over a websocket and blocks until a matching reply, a timeout or cancellation
' ends the wait, then turns the outcome into a clsRequestResultArgs. SendAndWaitForAnswer clears
' the shared flags, attaches the timer and text-received handlers, builds and sends the message,
' and waits on a ManualResetEventSlim. Whichever handler gets the lock first records its outcome
' and sets the event, and the flags it leaves decide the result. The handlers are detached in
' Finally. Because the flags and the event live on the instance, calls on one instance must not
' overlap.
Imports System.Text.Json
Imports WebSockets.Common

Public Class clsDataRequest
    Private ReadOnly _Socket As IWebsocket
    Private ReadOnly _RequestEnumValue As SiMon_Classes.clsCacheBase.WebsocketMessageType
    Private ReadOnly _RequestVersion As Integer
    Private ReadOnly _RequestString As String
    Private ReadOnly _Progress As IProgress(Of ProgressArgs)
    Private ReadOnly _AddTimestampToProgress As Boolean
    Private ReadOnly _Logger As SiMon_Classes.ILogger
    Private ReadOnly _Token As Threading.CancellationToken
    ''' <summary>
    ''' Set by whichever handler settles the request first; the sending thread blocks on it until
    ''' then.
    ''' </summary>
    Private ReadOnly _ResetEvent As New Threading.ManualResetEventSlim
    ''' <summary>
    ''' Serialises the timeout and answer handlers so only one of them records an outcome and sets
    ''' the event.
    ''' </summary>
    Private ReadOnly _RequestLock As New Object
    Private _TimeoutTimer As New System.Timers.Timer
    Private _TimeoutInterval As Integer
    ''' <summary>
    ''' Set only by the timer handler and read by the answer handler and the caller;
    ''' ResetStatusVariables clears it before each send.
    ''' </summary>
    Private _TimeoutHasHappened As Boolean
    Private _WebsocketAnswerWasReceived As Boolean
    Private _WebsocketAnswerItem As Newtonsoft.Json.Linq.JObject
    Private _WebsocketAnswerText As String

    Public Sub New(socket As IWebsocket,
                   requestType As SiMon_Classes.clsCacheBase.WebsocketMessageType,
                   token As Threading.CancellationToken,
                   Optional requestVersion As Integer = 1,
                   Optional progress As IProgress(Of ProgressArgs) = Nothing,
                   Optional timeoutIntervalInMS As Integer = 10000)

        _Token = token
        _Socket = socket
        _RequestEnumValue = requestType
        _RequestVersion = requestVersion
        ' The text from GetEnumDescription is sent as the request name and later compared with
        ' each reply's "m" field.
        _RequestString = requestType.GetEnumDescription
        _Progress = progress

        ' A zero or negative timeout becomes Integer.MaxValue milliseconds, about 24.8 days, so
        ' the wait in practice ends only on an answer or cancellation; for example 0 gives
        ' 2147483647, while 5000 stays 5000.
        _TimeoutInterval = If(timeoutIntervalInMS <= 0,
                           Integer.MaxValue,
                           timeoutIntervalInMS)

        _Logger = New SiMon_Classes.clsSimpleLogger("SiMonWSRequest", True)
    End Sub

    Public Function SendAndWaitForAnswer(Optional data As String = "",
                                         Optional requestParameters As Dictionary(Of String, String) = Nothing,
                                         Optional identifierForData As String = "d") As clsRequestResultArgs

        Try
            SendMessage("Trying to send request and waiting for answer")
            ' Must run before the handlers are attached and the timer starts; otherwise a flag or
            ' an event still set from an earlier call would end this wait at once.
            ResetStatusVariables()

            AddHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            AddHandler _Socket.TextReceived, AddressOf WebsocketReceivedHandler
            ' The timer starts before the send, so the timeout also covers the time spent building
            ' and sending the message.
            RestartTimer(_TimeoutTimer, _TimeoutInterval)

            Dim params = New Dictionary(Of String, String) From {{"version", _RequestVersion.ToString}}

            If requestParameters Is Nothing Then requestParameters = New Dictionary(Of String, String)
            ' Caller entries are copied after "version", so a caller key named "version" replaces
            ' it; for example, request version 2 with {"version","3"} sends 3.
            For Each kvp As KeyValuePair(Of String, String) In requestParameters
                params(kvp.Key) = kvp.Value
            Next

            Dim obj = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(_Socket.GetActiveClient().WebSocketServiceID,
                                                                                    _RequestString,
                                                                                    data,
                                                                                    "",
                                                                                    identifierForData,
                                                                                    params,
                                                                                    _Socket.GetWSBase,
                                                                                    False,
                                                                                    False)


            _Socket.SendWebSocket(obj)
            SendMessage("Request sent, waiting for answer")

            ' Wait throws OperationCanceledException if the token is cancelled during the wait.
            ' That lands in the Catch, and the call returns Cancelled.
            _ResetEvent.Wait(_Token)
            SendMessage("Finished waiting")

            ' Checks run as cancellation, then timeout, then missing answer, then success; the
            ' timeout and answer flags cannot both be true because each handler rechecks the
            ' other's flag under the lock.
            If _Token.IsCancellationRequested Then
                SendMessage("Cancelled")
                Return New clsRequestResultArgs(UnsuccessfulRequestReason.Cancelled)
            End If

            If _TimeoutHasHappened Then
                SendMessage("Timeout")
                Return New clsRequestResultArgs(UnsuccessfulRequestReason.Timeout)
            End If

            If Not _WebsocketAnswerWasReceived Then
                SendMessage("No answer received")
                Return New clsRequestResultArgs(UnsuccessfulRequestReason.NoPayload)
            End If

            If _WebsocketAnswerItem IsNot Nothing Then
                SendMessage("Request successful")
                Return New clsRequestResultArgs(_WebsocketAnswerText, _WebsocketAnswerItem)
            End If

        Catch ex As OperationCanceledException When _Token.IsCancellationRequested
            SendMessage("Cancelled")
            Return New clsRequestResultArgs(UnsuccessfulRequestReason.Cancelled)
        Catch ex As Exception
            LogError(ex)
        Finally
            ' Detaching here stops later frames or timer ticks from changing this instance's flags
            ' after the call has returned.
            _TimeoutTimer.Stop()
            RemoveHandler _TimeoutTimer.Elapsed, AddressOf TimeoutTimerElapsedHandler
            RemoveHandler _Socket.TextReceived, AddressOf WebsocketReceivedHandler
        End Try

        ' Reached after an exception other than cancellation during the wait.
        Return New clsRequestResultArgs(UnsuccessfulRequestReason.Unknown)

    End Function

    Private Sub TimeoutTimerElapsedHandler(sender As Object, e As System.Timers.ElapsedEventArgs)
        ' The unlocked check is only a quick exit; the repeat inside the lock decides, since the
        ' answer handler may be setting the flag at the same moment.
        If _WebsocketAnswerWasReceived Then Return
        SyncLock _RequestLock
            If _WebsocketAnswerWasReceived Then Return
            ' On cancellation both flags stay clear, and the waiting thread reports cancellation
            ' instead.
            If _Token.IsCancellationRequested Then Return

            _TimeoutHasHappened = True
            _ResetEvent.Set()
            ' Stopping here keeps the timer from firing again for this request.
            _TimeoutTimer?.Stop()
        End SyncLock
    End Sub

    Private Sub WebsocketReceivedHandler(sender As Object, e As WebSockets.Events.TextFrameEventArgs)
        Dim fText = e.Text
        ' Frames that are blank, not JSON, not a JSON object, or lack an "m" field are dropped, so
        ' other traffic on the same socket does not end the wait.
        If String.IsNullOrWhiteSpace(fText) Then Return

        Dim obj As Object
        Try
            obj = Newtonsoft.Json.JsonConvert.DeserializeObject(fText)
        Catch ex As Newtonsoft.Json.JsonException
            Return
        End Try
        Dim fObj = TryCast(obj, Newtonsoft.Json.Linq.JObject)
        If fObj Is Nothing Then Return
        Dim fToken = fObj.GetValue("m")
        If fToken Is Nothing Then Return
        Dim fValueAsString As String = fToken.ToString()
        Dim fClientID = fObj.GetValue("c_id")


        ' The reply is matched only by its "m" value, compared case-insensitively; for example
        ' "m":"GETDATA" matches a request string "GetData".
        If Not String.Equals(fValueAsString, _RequestString, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If


        If _TimeoutHasHappened Then Return

        SyncLock _RequestLock
            If _TimeoutHasHappened Then Return
            If _Token.IsCancellationRequested Then Return

            ' Text and parsed object are stored before the flag and the event, so the waiting
            ' caller never sees the flag without the answer.
            _WebsocketAnswerText = fText
            _WebsocketAnswerItem = fObj
            _WebsocketAnswerWasReceived = True
            _ResetEvent.Set()
        End SyncLock
    End Sub


    Private Sub ResetStatusVariables()
        _TimeoutHasHappened = False
        _WebsocketAnswerWasReceived = False
        _WebsocketAnswerItem = Nothing
        _ResetEvent.Reset()
    End Sub

    ''' <summary>
    ''' Stopping before setting Interval makes a restart count the full interval from now.
    ''' </summary>
    Private Sub RestartTimer(timer As System.Timers.Timer, interval As Integer)
        If timer Is Nothing Then Return
        timer.Stop()
        timer.Interval = interval
        timer.Start()
    End Sub


#Region "Message and Error Handling"

    Public Event StatusMessage(sender As Object, message As String)
    
    ''' <summary>
    ''' With traceMessage False the Trace output is skipped, but the progress report still happens.
    ''' </summary>
    Private Sub SendMessage(message As String, Optional traceMessage As Boolean = True)
        If traceMessage Then
            Trace.TraceInformation(message)
        End If
        RaiseStatusMessage(message)
    End Sub

    Public Sub LogInfo(info As String)
        RaiseStatusMessage(info)
    End Sub

    Public Sub LogError(ex As Exception, Optional message As String = "")
        RaiseErrorMessage(ex, message)
    End Sub

    Private Sub RaiseStatusMessage(message As String)
        ' Without a progress sink, status and error messages are dropped.
        If _Progress Is Nothing Then Return
        _Progress.Report(ProgressArgs.InfoMessage(message))
    End Sub

    Private Sub RaiseErrorMessage([error] As Exception, Optional message As String = "")
        If _Progress Is Nothing Then Return
        _Progress.Report(ProgressArgs.ErrorMessage([error], message))
    End Sub

#End Region


    'Async functions
    Public Async Function SendAndWaitForAnswerAsync(Optional data As String = "",
                                                    Optional requestParameters As Dictionary(Of String, String) = Nothing,
                                                    Optional identifierForData As String = "d") As Task(Of clsRequestResultArgs)

        ' Runs the blocking call on a thread-pool thread so the caller's thread is not held during
        ' the wait; if the token is already cancelled, Task.Run returns a cancelled task and the
        ' Await throws OperationCanceledException instead of returning a Cancelled result.
        Dim runResult = Await Task.Run(Function() SendAndWaitForAnswer(data, requestParameters, identifierForData), _Token)
        Return runResult


    End Function
End Class
