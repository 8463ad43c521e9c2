Imports System.Threading
Imports System.Collections.Concurrent
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Classes
Imports System.ComponentModel
Imports CommunityToolkit.Mvvm.Messaging
''' <summary>
''' Viewer-side sender. The AndWaitForAnswer methods block the calling thread until the host
''' answers, the timeout passes or the token is cancelled. The Send and Request subs return right
''' after sending.
''' </summary>
Public Class clsWebsocketSender
    Inherits clsWebsocketSenderBase
    Implements IViewerWebsocketSender


    ''' <summary>
    ''' The base constructor takes messenger before logger, the opposite order to this signature.
    ''' </summary>
    Public Sub New(ByVal cache As clsCacheBase, socket As IWebsocket, Optional logger As ILogger = Nothing, Optional messenger As IMessenger = Nothing)
        MyBase.New(cache, socket, messenger, logger, False)
    End Sub

    Protected Overrides Function GetInitRequest() As clsCacheBase.WebsocketMessageType
        Return clsCacheBase.WebsocketMessageType.viewerrequestviewerini

    End Function

    Public Function RequestExportByNameAndWaitForAnswer(exportName As String, exportFilePath As String, token As CancellationToken, Optional waitingInterval As Double = 60) As String Implements IViewerWebsocketSender.RequestExportByNameAndWaitForAnswer
        Dim returnValue As String = Nothing
        Dim dateQueue As New ConcurrentQueue(Of clsValueDate)
        Dim callBack As New clsCallBackHandler
        Dim callBackID As String = callBack.CallBackID
        ' The callback is registered under its ID before the request is sent, so even a quick
        ' answer finds it. The Finally block removes it again on every exit path, including
        ' cancellation.
        _Cache.CachedCallBacks.TryAdd(callBack.CallBackID, callBack)
        Dim result2 As New ManualResetEventSlim
        Dim callBackArrived As Boolean = False
        Dim timedOut As Boolean = False
        ' The deadline is fixed on entry and checked only by the one-second timer, so the wait can
        ' end up to about a second late. With the default 60 it ends between 60 and roughly 61
        ' seconds after entry.
        Dim timeOut As DateTime = DateTime.Now.AddSeconds(waitingInterval)

        'Now we will change our Event-Handler
        Dim valueChanged As PropertyChangedEventHandler = Nothing
        Dim repeatTimer As System.Timers.ElapsedEventHandler = Nothing
        'Create a new event-handler which will not block the backendworker (you can not wait for a threadstateupdate, because you will be 
        'blocking the backend and thus you will never wait here)
        valueChanged = Sub(sender As Object, e As PropertyChangedEventArgs)
                           ' Once the timer has declared a timeout, a late answer is ignored and
                           ' returnValue stays Nothing.
                           If timedOut Then Exit Sub
                           'Only react if this was the value changed event or if it was something else
                           If Not e.PropertyName.Equals(NameOf(clsCallBackHandler.ReturnValue)) Then Exit Sub
                           Try
                               ' This is set before the value checks, so the timer stops looking
                               ' for a timeout even when the answer is null, not a string or
                               ' blank.
                               callBackArrived = True
                               If _DebuggerVersion Then Logging.LogInfo(SiMon_Languages.Resources.logging_some_information)

                               Dim value As Object = callBack.ReturnValue
                               If value Is Nothing Then Exit Sub

                               Dim returnString = TryCast(value, String)
                               If returnString Is Nothing Then Exit Sub

                               If String.IsNullOrWhiteSpace(returnString) OrElse returnString.Equals("nothing") Then Exit Sub
                               returnValue = returnString
                           Finally
                               ' The wait is released for every ReturnValue change, usable or not.
                               ' An empty answer ends the wait at once with Nothing instead of
                               ' running into the timeout.
                               result2.Set()
                           End Try
                       End Sub

        'We need a timer because we do not get triggered if the value is already cached
        repeatTimer = Sub(sender As Object, e As Timers.ElapsedEventArgs)
                          ' After an answer has arrived the timer does nothing more, so only one
                          ' of answer, cancellation or timeout decides the outcome.
                          If callBackArrived Then Exit Sub
                          'the token is set, if this comes from disconnected state
                          If token.IsCancellationRequested Then result2.Set() : Exit Sub
                          If e.SignalTime >= timeOut Then
                              timedOut = True
                              result2.Set()
                          Else
                          End If
                      End Sub

        Const interval = 1000
        Dim verificationTimer As New Timers.Timer(interval)

        Try
            AddHandler verificationTimer.Elapsed, repeatTimer
            AddHandler callBack.PropertyChanged, valueChanged
            'Now we will send the request
            Dim request = clsCacheBase.WebsocketMessageType.viewerrequestexportbyname
            Dim requestString As String = GetEnumDescription(request)
            Dim logString = SiMon_Languages.Resources.sending_request
            If _DebuggerVersion Then Logging.LogInfo(String.Format((logString), requestString))

            ' The answer is matched to this call by the callback ID.
            SendWebsocketRequest(request, exportName, callBack.CallBackID, "value", Nothing)

            ' The timer starts only after the request has gone out. Its Elapsed handler runs on a
            ' thread-pool thread, not on the caller's thread.
            verificationTimer.Start()
            ' A cancelled token makes Wait throw OperationCanceledException instead of returning.
            ' The Finally block still unhooks the handlers and removes the callback.
            result2.Wait(token)
            If timedOut Then
                If _DebuggerVersion Then
                    Dim logTimeOutString = SiMon_Languages.Resources.sending_request_timed_out
                    Logging.LogInfo(String.Format(logTimeOutString, requestString, waitingInterval))
                End If
            End If
        Finally
            ' The timer is stopped and both handlers are removed before the callback is dropped,
            ' so a late tick or answer cannot change this call's locals after it has returned.
            verificationTimer.Stop()
            RemoveHandler verificationTimer.Elapsed, repeatTimer
            RemoveHandler callBack.PropertyChanged, valueChanged
            _Cache.CachedCallBacks.TryRemove(callBackID, Nothing)
        End Try
        ' Nothing means no usable answer. That covers a timeout and a null, non-string, blank or
        ' "nothing" reply.
        Return returnValue
    End Function

    Public Function RequestExportAndWaitForAnswer(export As clsExport, exportFilePath As String, token As CancellationToken, Optional waitingInterval As Double = 60) As String Implements IViewerWebsocketSender.RequestExportAndWaitForAnswer
        Dim returnValue As String = Nothing
        Dim dateQueue As New ConcurrentQueue(Of clsValueDate)
        Dim callBack As New clsCallBackHandler
        Dim callBackID As String = callBack.CallBackID
        _Cache.CachedCallBacks.TryAdd(callBack.CallBackID, callBack)
        Dim result2 As New ManualResetEventSlim
        Dim callBackArrived As Boolean = False
        Dim timedOut As Boolean = False
        Dim timeOut As DateTime = DateTime.Now.AddSeconds(waitingInterval)

        'Now we will change our Event-Handler
        Dim valueChanged As PropertyChangedEventHandler = Nothing
        Dim repeatTimer As System.Timers.ElapsedEventHandler = Nothing
        'Create a new event-handler which will not block the backendworker (you can not wait for a threadstateupdate, because you will be 
        'blocking the backend and thus you will never wait here)
        valueChanged = Sub(sender As Object, e As PropertyChangedEventArgs)
                           If timedOut Then Exit Sub
                           'Only react if this was the value changed event or if it was something else
                           If Not e.PropertyName.Equals(NameOf(clsCallBackHandler.ReturnValue)) Then Exit Sub
                           Try
                               callBackArrived = True
                               If _DebuggerVersion Then Logging.LogInfo(SiMon_Languages.Resources.logging_some_information)

                               Dim value As Object = callBack.ReturnValue
                               If value Is Nothing Then Exit Sub

                               Dim returnString = TryCast(value, String)
                               If returnString Is Nothing Then Exit Sub

                               If String.IsNullOrWhiteSpace(returnString) OrElse returnString.Equals("nothing") Then Exit Sub
                               returnValue = returnString
                           Finally
                               result2.Set()
                           End Try
                       End Sub

        'We need a timer because we do not get triggered if the value is already cached
        repeatTimer = Sub(sender As Object, e As Timers.ElapsedEventArgs)
                          If callBackArrived Then Exit Sub
                          'the token is set, if this comes from disconnected state
                          If token.IsCancellationRequested Then result2.Set() : Exit Sub
                          If e.SignalTime >= timeOut Then
                              timedOut = True
                              result2.Set()
                          Else
                          End If
                      End Sub

        Const interval = 1000
        Dim verificationTimer As New Timers.Timer(interval)

        Try
            AddHandler verificationTimer.Elapsed, repeatTimer
            AddHandler callBack.PropertyChanged, valueChanged
            'Now we will send the request
            Dim request = clsCacheBase.WebsocketMessageType.viewerrequestexport
            Dim requestString As String = GetEnumDescription(request)
            Dim logString = SiMon_Languages.Resources.sending_request
            If _DebuggerVersion Then Logging.LogInfo(String.Format((logString), requestString))

            ' The export object is serialized and then compressed before it goes over the
            ' websocket.
            SendWebsocketRequest(request, CompressString(Serialize(export)), callBack.CallBackID, "value", Nothing)

            verificationTimer.Start()
            result2.Wait(token)
            If timedOut Then
                If _DebuggerVersion Then
                    Dim logTimeOutString = SiMon_Languages.Resources.sending_request_timed_out
                    Logging.LogInfo(String.Format(logTimeOutString, requestString, waitingInterval))
                End If
            End If
        Finally
            verificationTimer.Stop()
            RemoveHandler verificationTimer.Elapsed, repeatTimer
            RemoveHandler callBack.PropertyChanged, valueChanged
            _Cache.CachedCallBacks.TryRemove(callBackID, Nothing)
        End Try
        Return returnValue
    End Function

    Public Function RequestValueListAndWaitForAnswer(datakonfigSName As String, numberOfRequestValues As Integer, token As CancellationToken, Optional waitingInterval As Double = 60) As List(Of clsWertMig) Implements IViewerWebsocketSender.RequestValueListAndWaitForAnswer
        Dim returnValue As New List(Of clsWertMig)
        Dim dateQueue As New ConcurrentQueue(Of clsValueDate)
        Dim callBack As New clsCallBackHandler
        Dim callBackID As String = callBack.CallBackID
        _Cache.CachedCallBacks.TryAdd(callBack.CallBackID, callBack)
        Dim result2 As New ManualResetEventSlim
        Dim callBackArrived As Boolean = False
        Dim timedOut As Boolean = False
        Dim timeOut As DateTime = DateTime.Now.AddSeconds(waitingInterval)

        'Now we will change our Event-Handler
        Dim valueChanged As PropertyChangedEventHandler = Nothing
        Dim repeatTimer As System.Timers.ElapsedEventHandler = Nothing
        'Create a new event-handler which will not block the backendworker (you can not wait for a threadstateupdate, because you will be 
        'blocking the backend and thus you will never wait here)
        valueChanged = Sub(sender As Object, e As PropertyChangedEventArgs)
                           If timedOut Then Exit Sub
                           'Only react if this was the value changed event or if it was something else
                           If Not e.PropertyName.Equals(NameOf(clsCallBackHandler.ReturnValue)) Then Exit Sub
                           Try
                               callBackArrived = True
                               If _DebuggerVersion Then Logging.LogInfo(SiMon_Languages.Resources.log_information)

                               Dim value As Object = callBack.ReturnValue
                               If value Is Nothing Then Exit Sub

                               Dim returnList = TryCast(value, IEnumerable(Of clsWertMig))
                               If returnList Is Nothing Then Exit Sub

                               ' The list arrives as one ReturnValue, and its items are added to
                               ' the list created on entry.
                               returnValue.AddRange(returnList)
                           Finally
                               result2.Set()
                           End Try
                       End Sub

        'We need a timer because we do not get triggered if the value is already cached
        repeatTimer = Sub(sender As Object, e As Timers.ElapsedEventArgs)
                          If callBackArrived Then Exit Sub
                          'the token is set, if this comes from disconnected state
                          If token.IsCancellationRequested Then result2.Set() : Exit Sub
                          If e.SignalTime >= timeOut Then
                              timedOut = True
                              result2.Set()
                          Else
                          End If
                      End Sub

        Const interval = 1000
        Dim verificationTimer As New Timers.Timer(interval)

        Try
            AddHandler verificationTimer.Elapsed, repeatTimer
            AddHandler callBack.PropertyChanged, valueChanged
            'Now we will send the request
            Dim request = clsCacheBase.WebsocketMessageType.viewerrequestvaluelist
            Dim requestString As String = GetEnumDescription(request)
            Dim logString = SiMon_Languages.Resources.sending_request
            If _DebuggerVersion Then Logging.LogInfo(String.Format((logString), requestString))

            ' The payload is the name and the count joined by a pipe: "Cfg1" and 100 give
            ' "Cfg1|100".
            SendWebsocketRequest(request, $"{datakonfigSName}|{numberOfRequestValues}", callBack.CallBackID, "value", Nothing)

            verificationTimer.Start()
            result2.Wait(token)
            If timedOut Then
                If _DebuggerVersion Then
                    Dim logTimeOutString = SiMon_Languages.Resources.sending_request_timed_out
                    Logging.LogInfo(String.Format(logTimeOutString, requestString, waitingInterval))
                End If
            End If
        Finally
            verificationTimer.Stop()
            RemoveHandler verificationTimer.Elapsed, repeatTimer
            RemoveHandler callBack.PropertyChanged, valueChanged
            _Cache.CachedCallBacks.TryRemove(callBackID, Nothing)
        End Try
        ' After a timeout or an unusable answer the result is an empty list, never Nothing.
        Return returnValue
    End Function

    'A version with respond from Host
    Public Function RequestPWChangeLoginAndWaitForAnswer(username As String, password As String, token As CancellationToken, Optional waitingInterval As Double = 60) As Integer Implements IViewerWebsocketSender.RequestPWChangeLoginAndWaitForAnswer
        Dim returnValue As Integer = 0
        Dim dateQueue As New ConcurrentQueue(Of clsValueDate)
        Dim callBack As New clsCallBackHandler
        Dim callBackID As String = callBack.CallBackID
        _Cache.CachedCallBacks.TryAdd(callBack.CallBackID, callBack)
        Dim result2 As New ManualResetEventSlim
        Dim callBackArrived As Boolean = False
        Dim timedOut As Boolean = False
        Dim timeOut As DateTime = DateTime.Now.AddSeconds(waitingInterval)

        'Now we will change our Event-Handler
        Dim valueChanged As PropertyChangedEventHandler = Nothing
        Dim repeatTimer As System.Timers.ElapsedEventHandler = Nothing
        'Create a new event-handler which will not block the backendworker (you can not wait for a threadstateupdate, because you will be 
        'blocking the backend and thus you will never wait here)
        valueChanged = Sub(sender As Object, e As PropertyChangedEventArgs)
                           If timedOut Then Exit Sub
                           'Only react if this was the value changed event or if it was something else
                           If Not e.PropertyName.Equals(NameOf(clsCallBackHandler.ReturnValue)) Then Exit Sub
                           Try
                               callBackArrived = True
                               If _DebuggerVersion Then Logging.LogInfo(SiMon_Languages.Resources.log_information)

                               Dim value As Object = callBack.ReturnValue
                               If value Is Nothing Then Exit Sub

                               ' CInt also converts numeric strings and other numeric types. The
                               ' Finally block releases the wait even if the conversion throws.
                               returnValue = CInt(value)
                           Finally
                               result2.Set()
                           End Try
                       End Sub

        'We need a timer because we do not get triggered if the value is already cached
        repeatTimer = Sub(sender As Object, e As Timers.ElapsedEventArgs)
                          If callBackArrived Then Exit Sub
                          'the token is set, if this comes from disconnected state
                          If token.IsCancellationRequested Then result2.Set() : Exit Sub
                          If e.SignalTime >= timeOut Then
                              timedOut = True
                              result2.Set()
                          Else
                          End If
                      End Sub

        Const interval = 1000
        Dim verificationTimer As New Timers.Timer(interval)

        Try
            AddHandler verificationTimer.Elapsed, repeatTimer
            AddHandler callBack.PropertyChanged, valueChanged
            'Now we will send the request
            Dim request = clsCacheBase.WebsocketMessageType.viewerpwchangelogin
            Dim requestString As String = GetEnumDescription(request)
            Dim logString = SiMon_Languages.Resources.sending_request
            If _DebuggerVersion Then Logging.LogInfo(String.Format((logString), requestString))

            ' Username and password are joined with the literal separator "|simonsplit|": "user1"
            ' and "pw" give "user1|simonsplit|pw".
            SendWebsocketRequest(request, $"{username}|simonsplit|{password}", callBack.CallBackID, "value", Nothing)

            verificationTimer.Start()
            result2.Wait(token)
            If timedOut Then
                If _DebuggerVersion Then
                    Dim logTimeOutString = SiMon_Languages.Resources.sending_request_timed_out
                    Logging.LogInfo(String.Format(logTimeOutString, requestString, waitingInterval))
                End If
            End If
        Finally
            verificationTimer.Stop()
            RemoveHandler verificationTimer.Elapsed, repeatTimer
            RemoveHandler callBack.PropertyChanged, valueChanged
            _Cache.CachedCallBacks.TryRemove(callBackID, Nothing)
        End Try
        ' 0 stands for a timeout or a null reply, so callers cannot tell it apart from a host
        ' reply of 0.
        Return returnValue
    End Function
    'For tabletop just send the password change request and do not get an answer back
    Public Sub SendPasswordChange(username As String, password As String) Implements IViewerWebsocketSender.SendPasswordChange
        Dim request = clsCacheBase.WebsocketMessageType.viewerpwchange
        Dim requestString As String = GetEnumDescription(request)
        Dim logString = SiMon_Languages.Resources.sending_request
        If _DebuggerVersion Then Logging.LogInfo(String.Format((logString), requestString))

        SendWebsocketRequest(request, $"{username}|simonsplit|{password}", "", "value", Nothing)
    End Sub

    Public Sub SendViewerMacro(macro As clsMacro) Implements IViewerWebsocketSender.SendViewerMacro
        Dim request = clsCacheBase.WebsocketMessageType.viewerschreibemacrocomp
        Dim requestString As String = GetEnumDescription(request)
        Dim logString = SiMon_Languages.Resources.sending_request
        If _DebuggerVersion Then Logging.LogInfo(String.Format((logString), requestString))

        ' This uses the same serialize-then-compress encoding as the client export, and no answer
        ' is awaited.
        SendWebsocketRequest(request, CompressString(Serialize(macro)), "", "value", Nothing)
    End Sub

    Public Sub RequestXamls() Implements IViewerWebsocketSender.RequestXamls
        Dim request = clsCacheBase.WebsocketMessageType.viewerrequestxamlscomp
        Dim requestString As String = GetEnumDescription(request)
        Dim logString = SiMon_Languages.Resources.sending_request
        If _DebuggerVersion Then Logging.LogInfo(String.Format((logString), requestString))

        SendWebsocketRequest(request, "", "", "value", Nothing)
    End Sub

    Public Sub RequestHostVersion() Implements IViewerWebsocketSender.RequestHostVersion
        Dim request = clsCacheBase.WebsocketMessageType.viewerrequesthostversion
        Dim requestString As String = GetEnumDescription(request)
        Dim logString = SiMon_Languages.Resources.sending_request
        If _DebuggerVersion Then Logging.LogInfo(String.Format((logString), requestString))

        SendWebsocketRequest(request, "", "", "value", Nothing)
    End Sub

    Private Sub RequestTemplate(requestParameter As String, token As CancellationToken, Optional waitingInterval As Double = 60)
        Dim dateQueue As New ConcurrentQueue(Of clsValueDate)
        Dim callBack As New clsCallBackHandler
        Dim callBackID As String = callBack.CallBackID
        _Cache.CachedCallBacks.TryAdd(callBack.CallBackID, callBack)
        Dim result2 As New ManualResetEventSlim
        Dim callBackArrived As Boolean = False
        Dim timedOut As Boolean = False
        Dim timeOut As DateTime = DateTime.Now.AddSeconds(waitingInterval)

        'Now we will change our Event-Handler
        Dim valueChanged As PropertyChangedEventHandler = Nothing
        Dim repeatTimer As System.Timers.ElapsedEventHandler = Nothing
        'Create a new event-handler which will not block the backendworker (you can not wait for a threadstateupdate, because you will be 
        'blocking the backend and thus you will never wait here)
        valueChanged = Sub(sender As Object, e As PropertyChangedEventArgs)
                           If timedOut Then Exit Sub
                           'Only react if this was the value changed event or if it was something else
                           If Not e.PropertyName.Equals(NameOf(clsCallBackHandler.ReturnValue)) Then Exit Sub
                           Try
                               callBackArrived = True
                               If _DebuggerVersion Then Logging.LogInfo(SiMon_Languages.Resources.log_information)

                               Dim value As Object = callBack.ReturnValue
                               If value Is Nothing Then Exit Sub
                           Finally
                               result2.Set()
                           End Try
                       End Sub

        'We need a timer because we do not get triggered if the value is already cached
        repeatTimer = Sub(sender As Object, e As Timers.ElapsedEventArgs)
                          If callBackArrived Then Exit Sub
                          'the token is set, if this comes from disconnected state
                          If token.IsCancellationRequested Then result2.Set() : Exit Sub
                          If e.SignalTime >= timeOut Then
                              timedOut = True
                              result2.Set()
                          Else
                          End If
                      End Sub

        Const interval = 1000
        Dim verificationTimer As New Timers.Timer(interval)

        Try
            AddHandler verificationTimer.Elapsed, repeatTimer
            AddHandler callBack.PropertyChanged, valueChanged
            Dim request = clsCacheBase.WebsocketMessageType.viewerexportrequest
            Dim requestString As String = GetEnumDescription(request)
            Dim logString = SiMon_Languages.Resources.sending_request
            If _DebuggerVersion Then Logging.LogInfo(String.Format((logString), requestString))

            verificationTimer.Start()
            result2.Wait(token)
            If timedOut Then
                If _DebuggerVersion Then
                    Dim logTimeOutString = SiMon_Languages.Resources.sending_request_timed_out
                    Logging.LogInfo(String.Format(logTimeOutString, requestString, waitingInterval))
                End If
            End If
        Finally
            verificationTimer.Stop()
            RemoveHandler verificationTimer.Elapsed, repeatTimer
            RemoveHandler callBack.PropertyChanged, valueChanged
            _Cache.CachedCallBacks.TryRemove(callBackID, Nothing)
        End Try
    End Sub
End Class
