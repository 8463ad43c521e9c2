' Manages a websocket connection to a host that starts on the router websocket, or directly when
' the connection is not remote, and can move to a direct socket after a TCP punch-through
' exchange. Init runs InitClient on a new thread. On the remote path the router client opens and
' sends "tcppunch" data. When a "tcppunch" reply reaches step 4, the router client is dropped and
' InitDirectClient connects to the client's external address. activeClient, myPunchtrough and the
' two flags are shared by these handlers and decide which socket the ping timer and sends use, and
' whether a closed socket reconnects.
Imports System.Net.Sockets
Imports System.Threading
Imports System.Timers
Imports Newtonsoft.Json.Linq
Imports WebSockets.Client
Imports WebSockets.Common
Imports WebSockets.Common.Punchthrough
Imports WebSockets.Events

Public Class clsWSHostClient : Inherits clsWSBase

    ''' <summary>
    ''' Raised only from InitialConnectTimer_Elapsed, after the direct connection attempt has run
    ''' past InitialConnectTimerInterval without opening.
    ''' </summary>
    Public Event ConnectTimeoutReached(sender As Object)
    Public MyWSRouterClient As WebSocketClient = Nothing
    Public MyWSLocalClient As WebSocketClientForServer = Nothing
    Public InitThread As Thread = Nothing
    ''' <summary>
    ''' Replaced as a whole each time a "tcppunch" message arrives, so InitDirectClient always
    ''' builds its URI from the most recently received step data.
    ''' </summary>
    Private myPunchtrough As clsPunchThroughHelper = Nothing
    ''' <summary>
    ''' Created only for remote connections; both its due time and period are
    ''' InitialConnectTimerInterval, so with 10000 it first fires 10 s after InitDirectClient starts
    ''' unless the direct socket opens first.
    ''' </summary>
    Private InitialConnectTimer As Threading.Timer = Nothing
    Private InitialConnectTimerInterval As Int32 = 10000
    ''' <summary>
    ''' When True, the router client's ConnectionClosed handler does not restart Init, which lets
    ''' step 4 close the router socket on purpose.
    ''' </summary>
    Private _routerClientWasManuallyKilled As Boolean = False
    Private firstPing As Boolean = True


    Private Sub OnConnectTimeoutReached()
        Try
            RaiseEvent ConnectTimeoutReached(Me)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub


    'Constructor
    Public Sub New(ByVal NewInitInfo As clsWSInitInfo, ByVal PunchInfo As clsPunchThroughHelper)
        ' The ping strings set here are what WebSocketPingTimer_Elapsed sends and what
        ' TextFrameCalc matches to mark the connection usable.
        MyBase.New(NewInitInfo)
        Me.WSConnectionType = WSConnectionType.hostclientRouter
        pingMessage = "hostviewerpingreq"
        pingAnswer = "hostviewerpingansw"
        myPunchtrough = PunchInfo
    End Sub
    ''' <summary>
    ''' Setter raises OnPropertyChanged so bound observers see when the router socket was closed
    ''' deliberately.
    ''' </summary>
    Public Property routerClientWasManuallyKilled As Boolean
        Get
            Return _routerClientWasManuallyKilled
        End Get
        Set(ByVal value As Boolean)
            _routerClientWasManuallyKilled = value
            OnPropertyChanged("routerClientWasManuallyKilled")
        End Set
    End Property

    ''' <summary>
    ''' Timeout path for the direct connection: it stops the timer, abandons the pending local
    ''' client, then notifies listeners; no reconnect is started from here.
    ''' </summary>
    Private Sub InitialConnectTimer_Elapsed(state As Object)
        Try
            InitialConnectTimer.Dispose()

            MyWSLocalClient.Dispose()

            OnConnectTimeoutReached()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces any previous router client, makes the new one the activeClient for pings and sends,
    ''' and blocks in OpenBlocking on the calling thread.
    ''' </summary>
    Private Sub InitRouterClient()
        Try

            'Variables
            Dim NewUri As Uri


            If Not MyWSRouterClient Is Nothing Then
                Try
                    MyWSRouterClient.Dispose()
                Catch ex As Exception
                    LogError(ex)
                End Try
            End If

            MyWSRouterClient = New WebSocketClient(True, InitInfo.logginObj)
            ' activeClient must point at the router socket before it opens, because
            ' ConnectionOpened and text handling use it immediately.
            activeClient = MyWSRouterClient
            AddHandler MyWSRouterClient.TextFrame, AddressOf MyWSRouterClient_TextFrameReceived
            AddHandler MyWSRouterClient.ConnectionClosed, AddressOf MyWSRouterClient_ConnectionClosed
            AddHandler MyWSRouterClient.ConnectionOpened, AddressOf MyWSRouterClient_ConnectionOpened

            NewUri = New Uri(InitInfo.GetWSURL)
            MyWSRouterClient.OpenBlocking(NewUri, InitInfo.networkname, InitInfo.isHost, False, "", "", "*")


        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Once the router socket is up, its service ID and local and remote endpoints are recorded as
    ''' step 3 and pushed back through the router as a "tcppunch" message.
    ''' </summary>
    Private Sub MyWSRouterClient_ConnectionOpened(sender As Object, e As ConnectionOpenedEventArgs)
        Try
            Dim tmpSocket As Socket = MyWSRouterClient.TcpClient.Client
            myPunchtrough.SetStep3(MyWSRouterClient.WebSocketServiceID, tmpSocket.LocalEndPoint, tmpSocket.RemoteEndPoint)
            sendTCPPunchInfo(myPunchtrough)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' AutoReset is False, so each tick restarts the timer by hand; the first tick comes after 1000
    ''' ms and each later one after PingTimerInterval.
    ''' </summary>
    Private Sub WebSocketPingTimer_Elapsed(sender As Object, e As ElapsedEventArgs)
        'Send a Pingrequest
        Try
            ' While pings are suppressed the timer keeps running at its current interval but sends
            ' nothing.
            If skipPingTimer Then
                WebSocketPingTimer.Start()
                Exit Sub
            End If
            If Not WebSocketPingTimer Is Nothing Then
                WebSocketPingTimer.Stop()
                WebSocketPingTimer.Interval = PingTimerInterval 'We have to send pingmessages all X seconds in the background and not depending on the response time or amount of messages as this timer and sending the pingmessages seems to be responsible to keep the NATs mapping alive.
            End If
            ' Exits after Stop, so a manually killed connection leaves the ping timer stopped for
            ' good.
            If WasManuallyKilled Then Exit Sub


            Dim tmpText As JObject
            ' The ping goes to whichever client is currently active, which is the local client
            ' once the direct connection is up.
            tmpText = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(activeClient.WebSocketServiceID, pingMessage, "", "", "value", Nothing, GetWSBase, False, False)

            SendWebSocket(tmpText)

            WebSocketPingTimer.Start()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A router socket that drops on its own is rebuilt through Init, which repeats the 1 s delay
    ''' and the whole connect sequence.
    ''' </summary>
    Private Sub MyWSRouterClient_ConnectionClosed(sender As Object, e As EventArgs)
        Try
            If Not WasManuallyKilled AndAlso Not routerClientWasManuallyKilled Then
                Init()
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub MyWSRouterClient_TextFrameReceived(sender As Object, e As TextFrameEventArgs)
        Try
            TextFrameCalc(sender, e)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by both clients: it raises the raw text and parsed JSON events first, then handles
    ''' only the ping answer and "tcppunch" messages, keyed on the "m" field.
    ''' </summary>
    Private Sub TextFrameCalc(sender As Object, e As TextFrameEventArgs)
        Try
            RaiseEventTextReceived(sender, e)

            'Variables
            Dim tmpJson As JObject

            'Convert to a JSON
            tmpJson = JObject.Parse(e.Text)
            If Not tmpJson Is Nothing Then
                RaiseEventJObjectReceived(sender, tmpJson)
                Dim tmpMessage As String = ""
                If tmpJson.TryGetValue("m", tmpMessage) Then
                    Select Case tmpMessage
                        Case pingAnswer
                            ' Stores the current local time as whole seconds since
                            ' DateTime.MinValue, for example 1.5 s of ticks becomes 1.5.
                            LastReceivedPing = TimeSpan.FromTicks(DateTime.Now.Ticks).TotalSeconds
                            ConnectionUsable = True
                        Case "tcppunch"


                            Dim MY As JToken = Nothing
                            ' The punch-through state travels serialized under "v" and replaces
                            ' the local copy before its step is checked.
                            If tmpJson.TryGetValue("v", MY) = True Then
                                Dim newPunchInit As clsPunchThroughHelper = clsPunchThroughHelper.Deserialize(Of clsPunchThroughHelper)(MY.ToString)
                                myPunchtrough = newPunchInit
                                Select Case myPunchtrough.CurrentStep
                                    Case 4
                                        'Step 4: switch from the router connection to the direct connection
                                        routerClientWasManuallyKilled = True
                                        MyWSRouterClient.Dispose()
                                        InitDirectClientThread()
                                End Select

                            End If


                        Case Else
                            'Do nothing as we shouldn't get any other message here

                    End Select
                End If
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a new exchange from scratch, using the router socket's current endpoints rather than
    ''' any step data already held.
    ''' </summary>
    Private Sub InitPunchThroughProcess()
        Try

            Dim tmpSocket As Socket = MyWSRouterClient.TcpClient.Client
            myPunchtrough = New clsPunchThroughHelper(InitInfo.networkname, tmpSocket.LocalEndPoint, tmpSocket.RemoteEndPoint)
            sendTCPPunchInfo(myPunchtrough)

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub sendTCPPunchInfo(ByVal info As clsPunchThroughHelper)
        Try
            Dim Textmessage As JObject
            ' Always sent over the router client, not activeClient, because the punch-through
            ' negotiation happens on that socket.
            Textmessage = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(MyWSRouterClient.WebSocketServiceID, "tcppunch", clsPunchThroughHelper.Serialize(Of clsPunchThroughHelper)(info), "", "v", Nothing, Nothing, False, False)


            SendWebSocket(MyWSRouterClient, Textmessage)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on its own thread and blocks in OpenBlocking; the timeout timer is created only once
    ''' per connection, so reconnects after a drop reuse or skip it.
    ''' </summary>
    Private Sub InitDirectClient()
        Try

            'Variables
            Dim NewUri As Uri

            If InitialConnectTimer Is Nothing AndAlso InitInfo.isRemoteConnection Then InitialConnectTimer = New Threading.Timer(AddressOf InitialConnectTimer_Elapsed, Nothing, InitialConnectTimerInterval, InitialConnectTimerInterval)


            If Not MyWSLocalClient Is Nothing Then
                Try
                    MyWSLocalClient.Dispose()
                Catch ex As Exception
                    LogError(ex)
                End Try
            End If

            MyWSLocalClient = New WebSocketClientForServer(True, InitInfo.logginObj)
            activeClient = MyWSLocalClient
            AddHandler MyWSLocalClient.TextFrame, AddressOf MyWSLocalClient_TextFrameReceived
            AddHandler MyWSLocalClient.ConnectionClosed, AddressOf MyWSLocalClient_ConnectionClosed
            AddHandler MyWSLocalClient.ConnectionOpened, AddressOf MyWSLocalClient_ConnectionOpened

            ' The target is the client's external IP and port from the punch-through data, and the
            ' host's internal IP and port are passed to OpenBlocking.
            NewUri = New Uri("ws://" & myPunchtrough.ClientExternalIP & ":" & myPunchtrough.ClientExternalPort & "/simon")
            MyWSLocalClient.OpenBlocking(NewUri, InitInfo.networkname, False, False, myPunchtrough.HostInternalIP, myPunchtrough.HostInternalPort)


        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The successful open cancels the connect timeout and starts pinging; the ping timer is
    ''' created once and reused on later reconnects.
    ''' </summary>
    Private Sub MyWSLocalClient_ConnectionOpened(sender As Object, e As ConnectionOpenedEventArgs)
        Try
            If Not InitialConnectTimer Is Nothing Then InitialConnectTimer.Dispose()

            If WebSocketPingTimer Is Nothing Then
                WebSocketPingTimer = New Timers.Timer(1000)
                WebSocketPingTimer.AutoReset = False
                AddHandler WebSocketPingTimer.Elapsed, AddressOf WebSocketPingTimer_Elapsed
            End If

            WebSocketPingTimer.Start()
            'We can signal that we have a valid connection now
            ConnectionUsable = True

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Unless the connection was killed manually, a dropped direct socket is retried with the same
    ''' punch-through data on a new thread.
    ''' </summary>
    Private Sub MyWSLocalClient_ConnectionClosed(sender As Object, e As EventArgs)
        Try
            If Not WebSocketPingTimer Is Nothing Then WebSocketPingTimer.Stop()
            'We have to signal to the GUI, that there is no connection anymore !
            ConnectionUsable = False
            If Not WasManuallyKilled Then InitDirectClientThread()

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub MyWSLocalClient_TextFrameReceived(sender As Object, e As TextFrameEventArgs)
        Try
            TextFrameCalc(sender, e)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The 1 s sleep delays every connect attempt, including reconnects triggered from the router
    ''' ConnectionClosed handler.
    ''' </summary>
    Private Sub InitClient()
        Try
            Thread.Sleep(1000)

            'Lets check if we have to connect to the Server via Router Websocket
            If InitInfo.isRemoteConnection Then
                InitRouterClient()
            Else
                InitDirectClient()
            End If


        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    Private Sub InitDirectClientThread()
        Try

            InitThread = New Thread(AddressOf InitDirectClient)
            ' A foreground thread keeps the process alive until the blocking open returns.
            InitThread.IsBackground = False
            InitThread.Start()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Protected Overrides Sub Init()
        Try
            InitThread = New Thread(AddressOf InitClient)
            InitThread.IsBackground = False
            InitThread.Start()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Disposes the timer and both clients; the Nothing reset lets a later InitDirectClient create
    ''' a fresh timeout timer.
    ''' </summary>
    Protected Overrides Sub CloseAllConnections()
        Try
            If Not InitialConnectTimer Is Nothing Then InitialConnectTimer.Dispose()
            InitialConnectTimer = Nothing
            If Not MyWSRouterClient Is Nothing Then MyWSRouterClient.Dispose()
            If Not MyWSLocalClient Is Nothing Then MyWSLocalClient.Dispose()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

End Class
