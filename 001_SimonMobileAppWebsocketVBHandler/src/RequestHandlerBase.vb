Imports System.Threading
Imports System.Timers
Imports SiMon_Classes
Imports SiMon_Logging
Imports WebSockets.Common

''' <summary>
''' Holds the state of a single request. Flags, timer and reset event are shared, so one
''' instance must run only one request at a time.
''' </summary>
Public MustInherit Class RequestHandlerBase
    Implements IRequestHandler

    ''' <summary>Used for logging of errors</summary>
    Protected ReadOnly _LogWrapper As ILogger

    ''' <summary>Gets toggled if events occurs so that the login operation is stopping</summary>
    Protected ReadOnly _ResetEvent As Threading.ManualResetEventSlim = New Threading.ManualResetEventSlim

    ''' <summary>Used for locking access to the request (e.g. see where the request gets set)</summary>
    Protected ReadOnly _RequestLock As Object = New Object

    ''' <summary>Needed to synchronise access to the request answer (not received, timeout, cancel)</summary>
    Protected ReadOnly _RequestSemaphore As SemaphoreSlim = New SemaphoreSlim(1, 1)

    ''' <summary>Determines if messages are sent or not; by default false</summary>
    Protected _SendMessages As Boolean

    ''' <summary>Gets an update if a step was processed</summary>
    Protected _Progress As IProgress(Of clsDateString)

    ''' <summary>Used for a timeout of the login process</summary>
    Protected _TimeoutTimer As Timers.Timer = New Timers.Timer

    ''' <summary>Interval for the <see cref="_TimeoutTimer"/></summary>
    Protected _TimeoutInterval As Integer

    ''' <summary>Determines if operation can be cancelled</summary>
    Protected _CanCancel As Boolean

    ''' <summary>Gets triggered by the login process and cancels the whole process</summary>
    Protected _CancellationToken As Threading.CancellationToken = New CancellationToken

    ''' <summary>Set if the host has answered to the request</summary>
    Protected _WebsocketAnswerWasReceived As Boolean

    ''' <summary>Set if the timeout interval has triggered which means that the timeout happened</summary>
    Protected _TimeoutHasHappened As Boolean

    ''' <summary>Id of the callback as sent to the host. This value is used to check if the answers from the host are destined for this particular login-request or not</summary>
    Protected _CurrentCallback As String

    ''' <summary>
    ''' Raised only when _SendMessages is True.
    ''' </summary>
    Public Event StatusMessage(sender As Object, message As String) Implements IRequestHandler.StatusMessage

    ''' <summary>Resetting status variables so that a new request can be processed</summary>
    Protected Overridable Sub ResetStatusVariables()
        _WebsocketAnswerWasReceived = Nothing
        _TimeoutHasHappened = Nothing
        _CurrentCallback = vbNullString
        _CanCancel = Nothing
        ' Nothing gives a default token that never cancels. _CanCancel is False until
        ' SetCancellationToken is called.
        _CancellationToken = Nothing
        ' Without Reset the next Wait would return at once because of the previous request.
        _ResetEvent.Reset()
    End Sub

    Public Sub New(timeoutInterval As Integer, sendMessages As Boolean, loggingSystem As String)
        _LogWrapper = New clsSimpleLogger(loggingSystem, True, True, clsMainLogger.LoggerPlatform.Windows, SimonLogLevel.Info)
        _TimeoutInterval = timeoutInterval
        _SendMessages = sendMessages
    End Sub

    ''' <summary>
    ''' Timers.Timer raises Elapsed on a thread-pool thread. The shared semaphore means only one
    ''' of answer, cancellation or timeout is recorded.
    ''' </summary>
    Protected Sub TimeoutTimerElapsedHandler(sender As Object, e As Timers.ElapsedEventArgs)
        Try
            _RequestSemaphore.Wait()
            If _WebsocketAnswerWasReceived Then
                'Ignored as response was received
                Return
            End If
            If WasOperationCancelled() Then
                'Ignored as cancellation was triggered
                Return
            End If

            _TimeoutHasHappened = True
            _ResetEvent.Set()
            ' AutoReset is True by default, so without Stop the handler would fire again every
            ' interval.
            _TimeoutTimer?.Stop()
        Finally
            _RequestSemaphore.Release()
        End Try
    End Sub

    Protected Sub RestartTimer()
        If _TimeoutTimer Is Nothing Then Return
        RestartTimer(_TimeoutTimer, _TimeoutInterval)
    End Sub

    ''' <summary>
    ''' Stop before setting Interval restarts the countdown from the full interval. Interval
    ''' must be greater than zero, or Timers.Timer throws.
    ''' </summary>
    Protected Sub RestartTimer(timer As Timers.Timer, interval As Integer)
        If timer Is Nothing Then Return
        timer.Stop()
        timer.Interval = interval
        timer.Start()
    End Sub

    ''' <summary>Sets the cancellation token and option</summary>
    ''' <param name="options"><see cref="clsHostLoginOptions"/></param>
    Protected Sub SetCancellationToken(options As clsHostLoginOptions)
        ' Without options, or when cancellation is not allowed, the previous cancellation
        ' state is kept.
        If options Is Nothing Then
            Return
        End If

        If options.IsCancellationAllowed = False Then
            Return
        End If

        Dim ct = options.CancellationToken
        SetCancellationToken(ct)
    End Sub

    ''' <summary>Sets the cancellation token and option</summary>
    ''' <param name="token">Cancellation token to use for this operation</param>
    Protected Sub SetCancellationToken(token As Threading.CancellationToken)
        ' _CanCancel becomes True even for a token that can never cancel;
        ' WasOperationCancelled then stays False.
        _CanCancel = True
        _CancellationToken = token
    End Sub

    ''' <summary>Checks if the operation gets cancelled and returns the cancellation result</summary>
    ''' <returns>True if the operation was cancelled, false otherwise</returns>
    Protected Function WasOperationCancelled() As Boolean
        If _CanCancel = False Then
            Return False
        End If

        Return _CancellationToken.IsCancellationRequested
    End Function

    Protected Sub SendMessage(message As String, Optional priority As MessagePriority = MessagePriority.Default)
        Dim dt = DateTime.Now()
        ' Prefix is the local time, for example "[14:03:07.125] Timeout". Progress gets the
        ' message without the prefix, and the event gets it with the prefix.
        Dim datePrefix = $"[{dt:HH:mm:ss.fff}]"
        Dim fullMessage = $"{datePrefix} {message}"
        _Progress?.Report(New clsDateString(message, dt, priority))
        RaiseStatusMessage(fullMessage)
    End Sub

    Protected Sub RaiseStatusMessage(message As String)
        If _SendMessages = False Then
            Return
        End If
        RaiseEvent StatusMessage(Me, message)
    End Sub

    Protected Sub LogError(ex As Exception)
        _LogWrapper?.LogError(ex)
    End Sub

    Protected Sub LogInfo(info As String)
        _LogWrapper?.LogInfo(info)
    End Sub

End Class
