' Keeps a host's websocket connection to a router open and checks its health. Init starts a
' foreground thread that waits one second, replaces any previous client and opens a new one.
' Opening the socket starts a one-shot ping timer that sends "hostrouterpingreq" on each tick. A
' "routerhostpingansw" answer marks the connection usable. On close, the timer stops, the time is
' recorded, and Init runs again unless WasManuallyKilled is set. The timestamps and LastRequest
' are updated from these handlers for reading by other code.
Imports WSClient = WebSockets.Client.WebSocketClient
Imports WebSockets.Common
Imports WebSockets.Client
Imports WebSockets.Events
Imports System.Timers
Imports Newtonsoft.Json.Linq

Public Class clsWSClientHostRouter
    Inherits clsWSBase

    Private _WSClient As WSClient = Nothing
    Private _InitThread As Threading.Thread = Nothing

    Protected Overrides Sub CloseAllConnections()
        Try
            _WSClient.Dispose()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Sub New(NewInitInfo As clsWSInitInfo)
        MyBase.New(NewInitInfo)
        ' Starts as an empty string so readers get a value before any frame with "m" arrives.
        LastRequest = String.Empty
        SetConnectionInformation(enumConnectionInformation.wsConnInfo_disconnected)
        Me.WSConnectionType = WSConnectionType.hostclientRouter
        Me.pingMessage = "hostrouterpingreq"
        Me.pingAnswer = "routerhostpingansw"
    End Sub

    Public Property ConnectionOpenedTimestamp As DateTime
    Public Property ConnectionClosedTimestamp As DateTime
    Public Property LastTextFrameReceivedTimestamp As DateTime
    Public Property LastRequest As String

    Private Sub InitClient()
        Try
            SetConnectionInformation(enumConnectionInformation.wsConnInfo_tryingToConnectToRouter)
            ' The one-second wait runs before every attempt, including reconnects from the close
            ' handler, so retries come at most about once a second plus the blocking connect time.
            Threading.Thread.Sleep(1000)
            If _WSClient IsNot Nothing Then
                Try
                    _WSClient.Dispose()
                Catch ex As Exception
                    LogError(ex)
                End Try
            End If
            _WSClient = New WSClient(True, InitInfo.logginObj)
            activeClient = _WSClient

            AddHandler _WSClient.TextFrame, AddressOf MyWSClient_TextFrameReceived
            AddHandler _WSClient.ConnectionClosed, AddressOf MyWSClient_ConnectionClosed
            AddHandler _WSClient.ConnectionOpened, AddressOf MyWSClient_ConnectionOpened
            Dim URIToOpen As New System.Uri(InitInfo.GetWSURL)
            ' Passes True for the host flag and InitInfo.AllowedCrossNetworks as the last
            ' argument.
            _WSClient.OpenBlocking(URIToOpen, InitInfo.networkname, True, False, "", "", InitInfo.AllowedCrossNetworks)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub MyWSClient_ConnectionOpened(sender As Object, e As ConnectionOpenedEventArgs)
        Try
            If WebSocketPingTimer Is Nothing Then
                ' One-shot timer, first fired after 1000 ms. The Elapsed handler sets
                ' PingTimerInterval and restarts it after each ping.
                WebSocketPingTimer = New System.Timers.Timer(1000)
                WebSocketPingTimer.AutoReset = False
                AddHandler WebSocketPingTimer.Elapsed, AddressOf WebSocketPingTimer_Elapsed
            End If
            WebSocketPingTimer.Start()

            ConnectionOpenedTimestamp = Date.Now
            LogInfo("Connection to router was established")
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub WebSocketPingTimer_Elapsed(sender As Object, e As ElapsedEventArgs)
        Try
            ' skipPingTimer restarts the timer without pinging. WasManuallyKilled leaves it
            ' stopped, which ends pinging.
            If skipPingTimer Then
                WebSocketPingTimer.Start()
                Exit Sub
            End If
            If WebSocketPingTimer IsNot Nothing Then
                WebSocketPingTimer.Stop()
                WebSocketPingTimer.Interval = PingTimerInterval
            End If
            If WasManuallyKilled = False Then
                Dim tmpJObject As JObject = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(_WSClient.WebSocketServiceID, pingMessage)
                SendWebSocket(tmpJObject)
                WebSocketPingTimer.Start()
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub MyWSClient_ConnectionClosed(sender As Object, e As EventArgs)
        Try
            If WebSocketPingTimer IsNot Nothing Then WebSocketPingTimer.Stop()
            LogInfo("Lost connection to router, attempting to reconnect..")
            ConnectionClosedTimestamp = Date.Now
            ' Usable stays False until a ping answer arrives on the new connection.
            ConnectionUsable = False
            If WasManuallyKilled = False Then Init()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub MyWSClient_TextFrameReceived(sender As Object, e As TextFrameEventArgs)
        Try

            ' Stamped before parsing, so frames that are not JSON still count as received.
            LastTextFrameReceivedTimestamp = Date.Now

            RaiseEventTextReceived(sender, e)

            Dim tmpJobject As JObject = JObject.Parse(e.Text)
            If tmpJobject IsNot Nothing Then
                RaiseEventJObjectReceived(sender, tmpJobject)
                Dim tmpRequest As String = ""
                If tmpJobject.TryGetValue("m", tmpRequest) Then
                    ' Records the "m" value of every frame that has one, not only ping answers.
                    LastRequest = tmpRequest
                    Select Case tmpRequest
                        Case pingAnswer
                            ' Stored as seconds since DateTime.MinValue.
                            LastReceivedPing = TimeSpan.FromTicks(Date.Now.Ticks).TotalSeconds
                            ConnectionUsable = True

                        Case Else
                    End Select
                End If
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each call starts a new foreground InitClient thread, and _InitThread refers only to the
    ''' latest one.
    ''' </summary>
    Protected Overrides Sub Init()
        Try
            SetConnectionInformation(enumConnectionInformation.wsConnInfo_inInit)
            _InitThread = New Threading.Thread(AddressOf InitClient)
            _InitThread.IsBackground = False
            _InitThread.Start()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

End Class
