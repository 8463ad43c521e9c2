' Connects a client to a host over websockets, either through a router or directly, with a TCP
' punch-through step between the two. Init starts a thread running InitClient, which chooses the
' router for a remote first attempt or when the router is forced, and a direct client otherwise.
' On the router link, the first ping answer asks for "hostpunchthroughinformation". The reply
' either keeps the router as the connection or starts a "tcppunch" exchange. Once both sides' info
' is in, the router client is disposed and a direct client opens to the host's external endpoint.
' The close handlers call Init again until WasManuallyKilled, steered by _CurrentConnectionState,
' firstPing, _UseRouterConnection and _PunchthroughHelper.
Imports System.Security.Cryptography.X509Certificates
Imports WebSockets.Common
Imports WebSockets.Client
Imports WebSockets.Events
Imports System.Timers
Imports Newtonsoft.Json.Linq
Imports WebSockets.Common.Punchthrough

Public Class clsWSClient
    Inherits clsWSBase

    Public MyWSRouterClient As WebSocketClient = Nothing
    Public MyWSLocalClient As WebSocketClient = Nothing
    Public InitThread As Threading.Thread = Nothing
    Private _PunchthroughHelper As clsPunchThroughHelper = Nothing
    ''' <summary>
    ''' Holds DateTime.MinValue, which is what Nothing means for a DateTime, until InitDirectClient
    ''' starts a remote series of direct attempts. Compared against _InitialConnectTimeOffset when a
    ''' direct connection closes.
    ''' </summary>
    Private _InitialConnectTime As DateTime = Nothing
    ''' <summary>
    ''' Ten seconds. Once a remote series of direct attempts is older than this, the next close of
    ''' the direct client sends the flow back to the router.
    ''' </summary>
    Private _InitialConnectTimeOffset As New TimeSpan(0, 0, 10)
    ''' <summary>
    ''' firstinit makes InitClient use the router for remote connections. reinitlocal marks direct
    ''' attempts that have never opened. reconnectlocal is set once a direct connection has opened.
    ''' </summary>
    Private _CurrentConnectionState As enumWSState = enumWSState.unknown
    ''' <summary>
    ''' Set to True when the host answers without punch-through, when the router is forced, or when
    ''' direct attempts time out before ever opening. After that, router ping answers make the
    ''' connection usable instead of asking for punch-through info.
    ''' </summary>
    Private _UseRouterConnection As Boolean = False
    Private _routerClientWasManuallyKilled As Boolean = False
    Public Sub New(NewInitInfo As clsWSInitInfo)
        MyBase.New(NewInitInfo)
        SetConnectionInformation(enumConnectionInformation.wsConnInfo_disconnected)
        Me.WSConnectionType = WSConnectionType.clientHost
        Me.pingMessage = "viewerpingreq"
        Me.pingAnswer = "hostpingansw"

        ' Starting in firstinit makes the first InitClient of a remote connection go through the
        ' router.
        _CurrentConnectionState = enumWSState.firstinit
    End Sub

    Private Sub InitialConnectTimer_Elapsed(state As Object)
        Try

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Set to True just before the router client is disposed after punch-through. The router close
    ''' handler then neither stops the ping timer nor reconnects. The local close handler resets it
    ''' to False when it falls back to the router.
    ''' </summary>
    Public Property routerClientWasManuallyKilled As Boolean
        Get
            Return _routerClientWasManuallyKilled
        End Get
        Set(value As Boolean)
            _routerClientWasManuallyKilled = value
            OnPropertyChanged("routerClientWasManuallyKilled")
        End Set
    End Property

    ''' <summary>
    ''' Runs on the Init thread. Any previous router client is disposed before a new one replaces it
    ''' and becomes activeClient, so pings and sends go to it. OpenBlocking holds this thread until
    ''' the connect attempt finishes.
    ''' </summary>
    Private Sub InitRouterClient()
        Try
            SetConnectionInformation(enumConnectionInformation.wsConnInfo_tryingToConnectToRouter)
            If MyWSRouterClient IsNot Nothing Then
                Try
                    MyWSRouterClient.Dispose()
                Catch ex As Exception
                    LogError(ex)
                End Try
            End If
            MyWSRouterClient = New WebSocketClient(True, InitInfo.logginObj)
            activeClient = MyWSRouterClient

            AddHandler MyWSRouterClient.TextFrame, AddressOf MyWSRouterClient_TextFrameReceived
            AddHandler MyWSRouterClient.ConnectionClosed, AddressOf MyWSRouterClient_ConnectionClosed
            AddHandler MyWSRouterClient.ConnectionOpened, AddressOf MyWSRouterClient_ConnectionOpened
            Dim URIToOpen As New System.Uri(InitInfo.GetWSURL)
            MyWSRouterClient.OpenBlocking(URIToOpen, InitInfo.networkname, InitInfo.isHost, False, "", "", "*")

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub MyWSRouterClient_ConnectionOpened(sender As Object, e As ConnectionOpenedEventArgs)
        Try
            If WebSocketPingTimer Is Nothing Then
                ' The timer is one-shot (AutoReset False), so the first ping goes out after 1000
                ' ms. WebSocketPingTimer_Elapsed then switches the interval and restarts it after
                ' each tick.
                WebSocketPingTimer = New System.Timers.Timer(1000)
                WebSocketPingTimer.AutoReset = False
                AddHandler WebSocketPingTimer.Elapsed, AddressOf WebSocketPingTimer_Elapsed
            End If
            WebSocketPingTimer.Start()

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handler for the timer shared by the router and direct clients. It pings whichever client
    ''' activeClient points to at that moment. When skipPingTimer is set, it restarts without
    ''' sending and keeps the 1000 ms interval. When WasManuallyKilled is set, it is not restarted,
    ''' so pinging stops.
    ''' </summary>
    Private Sub WebSocketPingTimer_Elapsed(sender As Object, e As ElapsedEventArgs)
        Try
            If skipPingTimer Then
                WebSocketPingTimer.Start()
                Exit Sub
            End If
            If WebSocketPingTimer IsNot Nothing Then
                WebSocketPingTimer.Stop()
                WebSocketPingTimer.Interval = PingTimerInterval
            End If
            If WasManuallyKilled = False Then

                Dim tmpTargetID As String = activeClient.WebSocketServiceID
                Dim TmpJObject As JObject = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(tmpTargetID, pingMessage, "", "", "value", , GetWSBase)
                SendWebSocket(TmpJObject)
                WebSocketPingTimer.Start()
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub MyWSRouterClient_ConnectionClosed(sender As Object, e As EventArgs)
        Try
            If WebSocketPingTimer IsNot Nothing Then
                ' When the router was disposed on purpose after punch-through, the timer keeps
                ' running because the direct client takes it over, and no reconnect is started.
                If ((routerClientWasManuallyKilled)) Then
                Else
                    WebSocketPingTimer.Stop()
                End If
            End If

            If WasManuallyKilled = False Then
                If ((routerClientWasManuallyKilled)) Then
                Else
                    ConnectionUsable = False
                    ' Reset so that the next router connection asks for punch-through info again
                    ' on its first ping answer.
                    firstPing = True
                    Init()
                End If
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The first ping answer over the router triggers the request for punch-through
    ''' information. It is reset to True when a connection closes, so the next router
    ''' round asks again.
    ''' </summary>
    Private firstPing As Boolean = True

    Private Sub MyWSRouterClient_TextFrameReceived(sender As Object, e As TextFrameEventArgs)
        Try
            TextFrameCalc(sender, e)

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shared by both clients. Each frame is passed on raw, then as a JObject, and is then
    ''' dispatched on its "m" value. Text that is not JSON makes JObject.Parse throw, which ends in
    ''' the Catch.
    ''' </summary>
    Private Sub TextFrameCalc(sender As Object, e As TextFrameEventArgs)
        Try
            RaiseEventTextReceived(sender, e)
            Dim tmpJobject As JObject = JObject.Parse(e.Text)
            If tmpJobject IsNot Nothing Then
                RaiseEventJObjectReceived(sender, tmpJobject)
                Dim tmpRequest As String = ""
                If tmpJobject.TryGetValue("m", tmpRequest) Then
                    Select Case tmpRequest
                        Case pingAnswer
                            ' Stored as seconds since DateTime.MinValue.
                            LastReceivedPing = TimeSpan.FromTicks(Date.Now.Ticks).TotalSeconds

                            If _UseRouterConnection Then
                                ConnectionUsable = True
                            Else

                                If firstPing Then
                                    firstPing = False
                                    'use the first ping as an indicator to start punchthrough
                                    If MyWSRouterClient IsNot Nothing Then
                                        Dim tmpRequestJObject As JObject = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(MyWSRouterClient.WebSocketServiceID, "hostpunchthroughinformation")
                                        SendWebSocket(MyWSRouterClient, tmpRequestJObject)
                                    End If
                                End If
                            End If
                        Case "hostpunchthroughinformation"
                            Dim tmpUseRouterPunchthrough As Boolean = False
                            ' The missing value stays False, so a reply without "v" keeps the
                            ' router connection.
                            tmpJobject.TryGetValue("v", tmpUseRouterPunchthrough)
                            ' A forced router connection ignores the host's offer of
                            ' punch-through.
                            If InitInfo.forceRouterConnection = True Then
                                tmpUseRouterPunchthrough = False
                            End If
                            If tmpUseRouterPunchthrough = True Then
                                InitPunchThroughProcess()
                            Else
                                _UseRouterConnection = True
                                ConnectionUsable = True
                            End If
                        Case "tcppunch"
                            Dim jsonValue As Newtonsoft.Json.Linq.JToken = Nothing
                            If tmpJobject.TryGetValue("v", jsonValue) Then
                                Dim newPunchthroughHelper As clsPunchThroughHelper = clsPunchThroughHelper.Deserialize(Of clsPunchThroughHelper)(jsonValue.ToString)
                                _PunchthroughHelper = newPunchthroughHelper

                                ' hostInfoReceived needs no action here. Only bothinfoReceived
                                ' moves the connection off the router.
                                Select Case _PunchthroughHelper.CurrentStep
                                    Case clsPunchThroughHelper.enumPunchStep.hostInfoReceived

                                    Case clsPunchThroughHelper.enumPunchStep.bothinfoReceived
                                        ' Set before Dispose so that the router ConnectionClosed
                                        ' handler does not treat the close as a loss and call
                                        ' Init.
                                        routerClientWasManuallyKilled = True
                                        MyWSRouterClient.Dispose()
                                        ' Runs on its own thread because OpenBlocking would
                                        ' otherwise block the router client's frame handler.
                                        InitDirectClientThread()
                                End Select
                            End If

                        Case Else
                    End Select
                End If

            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub InitPunchThroughProcess()
        Try
            ' Takes the local and remote endpoints of the live router socket and sends them to the
            ' router in a "tcppunch" message. Its reply comes back as "tcppunch" frames in
            ' TextFrameCalc.
            Dim tmpTCPClient As Net.Sockets.Socket = MyWSRouterClient.TcpClient.Client
            _PunchthroughHelper = New clsPunchThroughHelper(
                InitInfo.networkname,
                tmpTCPClient.LocalEndPoint, tmpTCPClient.RemoteEndPoint
                )
            sendTCPPunchInfo(_PunchthroughHelper)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub sendTCPPunchInfo(info As clsPunchThroughHelper)
        Try
            Dim tmpJObject As JObject = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(MyWSRouterClient.WebSocketServiceID, "tcppunch", clsPunchThroughHelper.Serialize(info), "", "v")
            SendWebSocket(MyWSRouterClient, tmpJObject)

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub InitDirectClient()
        Try
            ' Stamped only on the first attempt of a remote series, so retries do not push the
            ' ten-second window forward. Example: first attempt at 0 s, closes at 4 s and 8 s
            ' retry directly, and the first close after 10 s falls back to the router.
            If _InitialConnectTime = Nothing AndAlso InitInfo.isRemoteConnection Then
                _InitialConnectTime = DateTime.Now
            End If

            If MyWSLocalClient IsNot Nothing Then
                Try
                    MyWSLocalClient.Dispose()
                Catch ex As Exception
                    LogError(ex)
                End Try
            End If
            MyWSLocalClient = New WebSocketClient(True, InitInfo.logginObj)
            activeClient = MyWSLocalClient

            AddHandler MyWSLocalClient.TextFrame, AddressOf MyWSLocalClient_TextFrameReceived
            AddHandler MyWSLocalClient.ConnectionClosed, AddressOf MyWSLocalClient_ConnectionClosed
            AddHandler MyWSLocalClient.ConnectionOpened, AddressOf MyWSLocalClient_ConnectionOpened

            Dim URIToOpen As New Uri(InitInfo.GetWSURL)
            Trace.TraceInformation($"Client trying to connect to uri: {URIToOpen}")
            If _PunchthroughHelper Is Nothing Then
                SetConnectionInformation(enumConnectionInformation.wsConnInfo_tryingToConnectLocal)
                MyWSLocalClient.OpenBlocking(URIToOpen, InitInfo.networkname, InitInfo.isHost, False, "", "", "*")
            Else
                SetConnectionInformation(enumConnectionInformation.wsConnInfo_tryingToConnectPunchThrough)
                MyWSLocalClient.OpenBlocking(New Uri("ws://" & _PunchthroughHelper.HostExternalIP & ":" & CStr(_PunchthroughHelper.HostExternalPort) & "/simon"), InitInfo.networkname, False, False, _PunchthroughHelper.ClientInternalIP, CStr(_PunchthroughHelper.ClientInternalPort), "*")
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub MyWSLocalClient_ConnectionOpened(sender As Object, e As ConnectionOpenedEventArgs)
        Try
            ' Marks that a direct connection has opened, so a later close timeout will not set
            ' _UseRouterConnection.
            _CurrentConnectionState = enumWSState.reconnectlocal
            ' Clearing the stamp means the next close retries directly right away. The next
            ' InitDirectClient starts a fresh ten-second window.
            If Not _InitialConnectTime = Nothing Then
                _InitialConnectTime = Nothing
            End If
            If WebSocketPingTimer Is Nothing Then
                WebSocketPingTimer = New System.Timers.Timer(1000)
                WebSocketPingTimer.AutoReset = False
                AddHandler WebSocketPingTimer.Elapsed, AddressOf WebSocketPingTimer_Elapsed
            End If
            WebSocketPingTimer.Start()
            ' Usable as soon as the socket opens, unlike the router path, which waits for a ping
            ' answer or the punch-through reply.
            ConnectionUsable = True

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub MyWSLocalClient_ConnectionClosed(sender As Object, e As EventArgs)
        Trace.TraceInformation("Local client-connection closed")

        Try
            ' A non-remote connection simply reconnects directly each time it closes.
            If Not InitInfo.isRemoteConnection Then
                ConnectionUsable = False
                If WebSocketPingTimer IsNot Nothing Then WebSocketPingTimer.Stop()
                If WasManuallyKilled = False Then
                    firstPing = True
                    Init()
                End If

            Else

                ' A close before the direct client has ever opened turns firstinit into
                ' reinitlocal. This is what later lets a timeout switch to the router for good.
                If _CurrentConnectionState = enumWSState.firstinit Then
                    _CurrentConnectionState = enumWSState.reinitlocal
                End If


                ConnectionUsable = False
                If WebSocketPingTimer IsNot Nothing Then WebSocketPingTimer.Stop()
                If Not _InitialConnectTime = Nothing Then
                    ' Once the window has passed, state returns to firstinit, so the Init below
                    ' opens the router again. If the direct client never opened,
                    ' _UseRouterConnection makes that router connection the final one, without
                    ' punch-through.
                    If _InitialConnectTime.Add(_InitialConnectTimeOffset) < Date.Now Then
                        _InitialConnectTime = Nothing
                        routerClientWasManuallyKilled = False
                        MyWSLocalClient.Dispose()
                        If _CurrentConnectionState = enumWSState.reinitlocal Then
                            _UseRouterConnection = True
                        End If
                        _CurrentConnectionState = enumWSState.firstinit
                    End If
                End If
                If WasManuallyKilled = False Then
                    firstPing = True
                    Init()
                End If

            End If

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

    Private Sub InitClient()
        Try
            ' The 250 ms pause spaces out reconnects triggered from the close handlers.
            Threading.Thread.Sleep(250)
            Dim tmpisRemote As Boolean = InitInfo.isRemoteConnection
            Dim tmpForceRouterConnection As Boolean = InitInfo.forceRouterConnection
            ' unknown also counts as a first init, so a manual kill only stops attempts after a
            ' connection state has been reached.
            Dim tmpIsFirstInit As Boolean = _CurrentConnectionState = enumWSState.firstinit OrElse _CurrentConnectionState = enumWSState.unknown
            Dim tmpWasManuallyKilled As Boolean = WasManuallyKilled
            If tmpIsFirstInit = False AndAlso tmpWasManuallyKilled = True Then
                LogInfo("Stopping connection attempt, since the previous connection was manually closed")
                Exit Sub
            Else


                If tmpisRemote Then

                    ' Remote attempts go to the router on first init or when it is forced. Later
                    ' states (reinitlocal, reconnectlocal) retry the direct client, reusing any
                    ' stored _PunchthroughHelper.
                    If _CurrentConnectionState = enumWSState.firstinit OrElse tmpForceRouterConnection Then
                        InitRouterClient()
                    Else
                        InitDirectClient()
                    End If
                Else
                    InitDirectClient()
                End If
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub InitDirectClientThread()
        Try
            InitThread = New Threading.Thread(AddressOf InitDirectClient)
            ' Foreground threads keep the process alive while a blocking connect is in progress.
            ' InitThread only refers to the latest one.
            InitThread.IsBackground = False
            InitThread.Start()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Protected Overrides Sub Init()
        Try
            SetConnectionInformation(enumConnectionInformation.wsConnInfo_inInit)
            InitThread = New Threading.Thread(AddressOf InitClient)
            InitThread.IsBackground = False
            InitThread.Start()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both clients are disposed inside one Try, so an exception from the router client's Dispose
    ''' skips the direct client's Dispose.
    ''' </summary>
    Protected Overrides Sub CloseAllConnections()
        Try
            MyWSRouterClient?.Dispose()
            MyWSLocalClient?.Dispose()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
End Class
