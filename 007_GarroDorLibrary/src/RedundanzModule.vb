' Decides which of two redundant machines acts as host by connecting a websocket client to the
' partner machine and comparing master state and start times. CopiedLoad picks the partner address
' from the configured IP pair, wires the client events and starts a 10-second first-init timer
' before dialing. An open connection stops both timers and sends a redundanzrequest; a closed one
' restarts the reconnect timer. Replies are handled in redundanzClient_TextFrame, which keeps,
' takes or gives up the master role. Every change of role writes the flag through
' SetRedundancyMaster and then triggers a full reload through the host reload service.
Imports System.Timers
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Logging
Imports WebSockets.Common
Imports WebSockets.Events

Public Class RedundanzModule
    Inherits SiMonModuleBase

    ''' <summary>
    ''' Counts down 10 seconds after a disconnect. Both connection-state handlers and its own
    ''' handler stop it, so an open connection within that window prevents the takeover.
    ''' </summary>
    Private ReadOnly _ReconnectTimer As New Timers.Timer(10000)
    ''' <summary>
    ''' Started just before the first connection attempt. If no open event stops it within 10
    ''' seconds, its handler makes this machine master.
    ''' </summary>
    Private ReadOnly _FirstInitTimer As New Timers.Timer(10000)
    Private ReadOnly _RdLogger As New clsMainLogger(True, True, "MODREDUNDANZLOG")
    Private ReadOnly _WebsocketCache As IHostWebsocketCache
    Private ReadOnly _HostReloadService As IHostReloadService
    Private ReadOnly _DbHandler As SIMON.IDBHandler
    Private ReadOnly _HostCultureService As SiMon_Classes.IHostCultureService
    Private ReadOnly _WebsocketSender As IHostWebsocketSender

    Public Property RedundanzModeRunning As Boolean = False

    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.Redundanz
    Public Overrides Property SystemName As String = "[REDUNDANZ]"

    Public Sub New(cacheinstance As SiMon_Classes.clsCacheBase, websocketCache As IHostWebsocketCache, hostReloadService As IHostReloadService, dbHandler As SIMON.IDBHandler, hostCultureService As SiMon_Classes.IHostCultureService)
        MyBase.New(cacheinstance)
        _WebsocketCache = websocketCache
        _HostReloadService = hostReloadService
        _DbHandler = dbHandler
        _HostCultureService = hostCultureService

        ' Timers are only wired here; starting them is left to CopiedLoad and the connection-state
        ' handlers.
        AddHandler _ReconnectTimer.Elapsed, AddressOf ReconnectTimer_Elapsed
        AddHandler _FirstInitTimer.Elapsed, AddressOf FirstInitTimer_Elapsed

    End Sub

    Private Sub CopiedLoad()
        Try
            _RdLogger.LogInfo("Hit init of redundanz")
            Dim cacheinstance = HostCacheInstance
            Dim websocketCache = _WebsocketCache
            Dim routerInfo = websocketCache.RouterInfo
            Dim redundancyInfo = websocketCache.RedundancyInfo

            ' redundancyInfo.IPs is a pipe-separated list and empty pieces are dropped, so "A||B"
            ' still yields two entries.
            Dim redundanzClientTargetIP As String = ""
            ' get my own ips
            Dim ownIPsStrArr As String() = redundancyInfo.IPs.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)

            ' Local IPv4 addresses, filtered by the cached binding IPs, decide which configured
            ' entry is this machine. With IPs "A|B" and A local, the client dials B; with A not
            ' local it dials A. When the first entry is local, the string must hold at least two
            ' entries, or the index lookup throws and the whole load is only logged.
            Dim ownIPsArr = modNetwork.GetLocalIPv4Addresses(cacheinstance.BindingIPs)
            Dim ownIPsStringList As New List(Of String)
            For Each ownIp As Net.IPAddress In ownIPsArr
                ownIPsStringList.Add(ownIp.ToString)
                _RdLogger.LogError(New Exception("IP found: " & ownIp.ToString))
            Next


            If ownIPsStringList.Contains(ownIPsStrArr(0)) = True Then
                redundanzClientTargetIP = ownIPsStrArr(1)
            Else
                redundanzClientTargetIP = ownIPsStrArr(0)
            End If


            ' A cached client is reused. A new one targets channel "simon" on port 80 of the
            ' partner and is stored in RedundancyInfo.Client, which is where TextFrame reads it.
            Dim client = websocketCache.GetRedundancyClient
            If client Is Nothing Then
                Dim x = New clsWSInitInfo With {
                    .isHost = True,
                    .isRemoteConnection = False,
                    .logginObj = New WebSocketLogger(_RdLogger),
                    .networkname = routerInfo.TargetNetwork,
                    .targetChannel = "simon",
                    .targetIP = redundanzClientTargetIP,
                    .targetPort = 80
                }
                client = New clsWSClient(x)
                websocketCache.RedundancyInfo.Client = client
            End If

            AddHandler client.TextReceived, AddressOf redundanzClient_TextFrame
            AddHandler client.ConnectionStateChanged, AddressOf redundanzClient_ConnectionStateChanged
            _FirstInitTimer.Start()
            ' Pinging stays off until a redundanzrequest reply re-enables it in
            ' redundanzClient_TextFrame.
            client.skipPingTimer = True
            ' Handlers and timer are in place before the client dials the partner.
            client.InitConnection()
        Catch ex As Exception
            LogError(ex, False, False)
        End Try
    End Sub
    Private Sub CopiedUnLoad()
        Try

        Catch ex As Exception
            LogError(ex, False, False)
        End Try
    End Sub
    ''' <summary>
    ''' Routes the client's open/closed notification. Exceptions from either branch are logged here
    ''' rather than raised into the client.
    ''' </summary>
    Sub redundanzClient_ConnectionStateChanged(sender As Object, isopen As Boolean)
        Try
            If isopen = True Then
                ConnectionStateChangedToOpen()
            Else
                ConnectionStateChangedToClosed()
            End If

        Catch ex As Exception
            LogError(ex, False, False)
        End Try
    End Sub
    ''' <summary>
    ''' Both timers are stopped first, so no pending tick can promote this machine while the
    ''' handshake runs. The request carries value "0"; messages of the same name are parsed in
    ''' redundanzClient_TextFrame as success|starttime.
    ''' </summary>
    Private Sub ConnectionStateChangedToOpen()
        Dim websocketCache = _WebsocketCache

        _RdLogger.LogInfo("ISOPEN true")
        _FirstInitTimer.Stop()
        _ReconnectTimer.Stop()
        'sendmsg to get Startzeit:
        _RdLogger.LogInfo("before send message")
        Dim redundanzClient As clsWSClient = websocketCache.GetRedundancyClient
        Dim jo = SiMonWebSocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(redundanzClient.GetActiveClient.WebSocketServiceID, "redundanzrequest", "0", "", "value", Nothing, redundanzClient.GetWSBase, False, False)
        redundanzClient.SendWebSocket(jo)
        _RdLogger.LogInfo("after send message")
    End Sub
    ''' <summary>
    ''' Stopping before starting restarts the 10-second countdown from now, so repeated close events
    ''' push the takeover back instead of stacking. Pinging is switched off again until the next
    ''' handshake.
    ''' </summary>
    Private Sub ConnectionStateChangedToClosed()
        Dim websocketCache = _WebsocketCache
        Dim redundanzClient As clsWSClient = websocketCache.GetRedundancyClient
        _RdLogger.LogInfo("ISOPEN false")
        _ReconnectTimer.Stop()
        _FirstInitTimer.Stop()
        'starte reconnecttimer
        _ReconnectTimer.Start()
        redundanzClient.skipPingTimer = True
    End Sub
    ''' <summary>
    ''' Returns True when this machine started earlier than the partner. On equal start times, the
    ''' first configured IP decides: only a machine whose DNS host entry lists that address becomes
    ''' host. Example: if mine started one minute before the partner's, the result is True; one
    ''' minute later, False. Any exception, such as a DNS lookup failure, yields False.
    ''' </summary>
    Public Function ShouldIBeHost(StartzeitRedundanz As Date) As Boolean
        Dim hostOrNot As Boolean = False
        Dim cacheinstance = HostCacheInstance
        Dim websocketCache = _WebsocketCache
        Dim redundancyInfo = websocketCache.RedundancyInfo
        Dim MyStartupTime = websocketCache.StartUpTime
        Try
            If MyStartupTime < StartzeitRedundanz Then
                'Hostmodus einschalten
                hostOrNot = True
            ElseIf MyStartupTime = StartzeitRedundanz Then
                'hole ip-Adressen
                Dim ownIPs As String() = redundancyInfo.IPs.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)

                Dim hostname As String
                Dim virtualIP As String

                hostname = System.Net.Dns.GetHostName()
                Dim hostentry = System.Net.Dns.GetHostEntry(hostname)

                virtualIP = ownIPs(0)
                If hostentry.AddressList.Any(Function(address) address.ToString() = virtualIP) Then
                    'IPs stimmt überein
                    hostOrNot = True
                Else
                    'IPs stimmt nicht überein
                End If
            Else
                'Hostmodus bleibt aus
            End If
        Catch ex As Exception
            LogError(ex, False, False)
            hostOrNot = False
        End Try
        _RdLogger.LogInfo("should i be host? : " & hostOrNot.ToString)
        Return hostOrNot
    End Function
    ''' <summary>
    ''' Persists the flag as 1 or 0 through the DataKonfig in IsRedundancyMasterDK, stamped with the
    ''' current time. The value sits in the same argument position the _Bool branch in TextFrame
    ''' uses. Errors are only logged, so a caller's following reload still runs.
    ''' </summary>
    Public Sub SetRedundancyMaster(amIRedundancyMaster As Boolean)
        Try
            Dim websocketCache = _WebsocketCache
            Dim rdinfo = websocketCache.RedundancyInfo

            'Call Dieses DataWert 2 DB Schreiben, DataKonfig nötig
            Dim dk = rdinfo.IsRedundancyMasterDK

            Dim value As Integer = If(amIRedundancyMaster = True, 1, 0)
            _DbHandler.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(dk, 2, Date.Now, 0, value, 0, "", False, False, Nothing, Date.MinValue)
        Catch ex As Exception
            LogError(ex, False, False)
        End Try
    End Sub

    ' 1. Implementierung des Lade-Systems:
    Public Overrides Async Function LoadModuleAsync(ByVal ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        ' The load runs on the thread pool. The result is success in every case, because
        ' CopiedLoad catches and logs its own errors.
        Await Task.Run(AddressOf CopiedLoad)
        Return SiMonModuleResult.success
    End Function

    ' 2. Implementierung des Lade-Systems:
    Public Overrides Async Function UnloadModuleAsync(ByVal ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedUnLoad)
        Return SiMonModuleResult.success
    End Function


    ''' <summary>
    ''' Fires only if no open event stopped the timer within 10 seconds of the first dial. The
    ''' machine then assumes no partner answers, marks itself master and reloads as host. As an
    ''' Async Sub on a timer thread, it relies on the Try to keep reload errors from escaping.
    ''' </summary>
    Async Sub FirstInitTimer_Elapsed(sender As Object, e As EventArgs)
        Try
            Dim cacheinstance = HostCacheInstance
            _RdLogger.LogInfo("Hit FirstInitTimer_Elapsed")
            'wir starten nochmal neu
            _FirstInitTimer.Stop()
            'set ISREDUNDANZMASTER in Datenbank auf true
            SetRedundancyMaster(True)
            'starte modStartUp neu
            Await _HostReloadService.FullReloadForRedundanz(False)

        Catch ex As Exception
            LogError(ex, False, False)
        End Try
    End Sub
    ''' <summary>
    ''' After a disconnect, a machine that is already master only stops the timer. Otherwise it
    ''' takes over the master role and reloads as host.
    ''' </summary>
    Async Sub ReconnectTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs)
        Try
            Dim websocketCache = _WebsocketCache
            Dim redundancyInfo = websocketCache.RedundancyInfo
            _RdLogger.LogInfo("hit ReconnectTimer_Elapsed")
            If redundancyInfo.IsRedundancyMaster = True Then
                _ReconnectTimer.Stop()
            Else
                'wir starten nochmal neu
                _ReconnectTimer.Stop()
                'set ISREDUNDANZMASTER in Datenbank auf true
                SetRedundancyMaster(True)
                'starte modStartUp neu
                Await _HostReloadService.FullReloadForRedundanz(False)
            End If
        Catch ex As Exception
            LogError(ex, False, False)
        End Try
    End Sub
    ''' <summary>
    ''' A cancelled init is treated like a missing partner: the machine marks itself master and
    ''' reloads.
    ''' </summary>
    Async Sub redundanzClient_InitCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Try
            Dim cacheinstance = HostCacheInstance
            _RdLogger.LogInfo("hit initcompleted")
            If e.Cancelled = True Then
                'wir starten nochmal neu
                SetRedundancyMaster(True)
                'starte modStartUp neu
                Await _HostReloadService.FullReloadForRedundanz(False)
            End If
        Catch ex As Exception
            LogError(ex, False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Each frame is JSON whose "m" field, compared in lower case, selects the action; other
    ''' messages are ignored. Invalid JSON or a missing "m" throws and is only logged.
    ''' </summary>
    Async Sub redundanzClient_TextFrame(sender As Object, e As TextFrameEventArgs)
        Try
            Dim cacheinstance = HostCacheInstance
            Dim websocketCache = _WebsocketCache
            Dim redundancyInfo = websocketCache.RedundancyInfo
            Dim redundanzClient = redundancyInfo.Client

            Dim jo As JObject = JObject.Parse(e.Text)
            If jo IsNot Nothing Then
                Dim containedMessage As String = jo.GetValue("m").ToString.ToLower
                Select Case containedMessage
                    Case "redundanzrequest"
                        ' "value" has the form success|starttime. The start time is converted by
                        ' the host culture service.
                        Dim msg As String = jo.GetValue("value").ToString
                        Dim arr = msg.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
                        Dim success = Integer.Parse(arr(0))
                        Dim startzeit As Date = _HostCultureService.ConvertToDate(arr(1), Nothing)

                        'erhalte startzeit des anderen Rechners
                        'entscheide, ob ich host sein soll
                        Dim shouldIhost As Boolean = False

                        ' Combines the partner's flag with this machine's master state. For
                        ' example, partner 1 and me master means comparing start times; partner 0
                        ' and me master means keep hosting; partner 1 and me not master means stay
                        ' client. A success value other than 0 or 1 leaves shouldIhost False.
                        If success = 0 AndAlso redundancyInfo.IsRedundancyMaster() = False Then

                            shouldIhost = ShouldIBeHost(startzeit)
                        ElseIf success = 0 AndAlso redundancyInfo.IsRedundancyMaster() = True Then
                            shouldIhost = True
                        ElseIf success = 1 AndAlso redundancyInfo.IsRedundancyMaster() = False Then
                            shouldIhost = False
                        ElseIf success = 1 AndAlso redundancyInfo.IsRedundancyMaster() = True Then
                            shouldIhost = ShouldIBeHost(startzeit)
                        End If

                        ' A machine that is already master and stays host only re-enables pings.
                        ' Otherwise the flag is written first, then the reload runs with False.
                        If shouldIhost = True Then
                            If redundancyInfo.IsRedundancyMaster() = True Then
                                redundanzClient.skipPingTimer = False
                            Else
                                'mache Vorbereitung
                                SetRedundancyMaster(True)

                                'starte modStartUp neu
                                'init Hostmodus
                                Await _HostReloadService.FullReloadForRedundanz(False)
                            End If
                        Else
                            'ich soll nicht Host sein
                            redundanzClient.skipPingTimer = False
                            ' Stepping down writes 0 and reloads with True. A non-master told not
                            ' to host changes nothing beyond enabling pings.
                            If redundancyInfo.IsRedundancyMaster() = True Then

                                If HostSettings.DebuggerVersion Then Console.WriteLine("[Redundanz] do unload")
                                'fahre host runter (modStartup)
                                'client auf false setzen
                                'Fahre Module runter
                                SetRedundancyMaster(False)
                                Await _HostReloadService.FullReloadForRedundanz(True)
                            End If
                        End If
                    Case "realtimedk"
                        Dim msg As String = jo.GetValue("d").ToString

                        'parse json
                        Dim dk As clsDataKonfig = Nothing
                        Dim messageinhalt As String = Nothing
                        Dim arrarr As String() = Nothing 'ohne Funktion 
                        Dim timestamp As Date
                        ' ParseRealTimeDK fills dk, messageinhalt and timestamp by reference. Only
                        ' on success is the value written to the local database.
                        Dim success As Boolean = WebsocketDKParser.ParseRealTimeDK(msg, cacheinstance, dk, messageinhalt, timestamp, arrarr)

                        If success = True Then
                            'in Datenbank schreiben()
                            Select Case dk.valuetyp
                                Case clsDataKonfig.DataKonfigTyp._Bool
                                    cacheinstance.xNetDB.SchreibeDataWert2DB_ByDataKonfig(dk, dk.valuetyp, timestamp, 0, messageinhalt, 0, "", True, False, Nothing, Date.MinValue)
                                Case clsDataKonfig.DataKonfigTyp._Integer
                                    cacheinstance.xNetDB.SchreibeDataWert2DB_ByDataKonfig(dk, dk.valuetyp, timestamp, messageinhalt, 0, 0, "", True, False, Nothing, Date.MinValue)
                                Case clsDataKonfig.DataKonfigTyp._Numeric
                                    cacheinstance.xNetDB.SchreibeDataWert2DB_ByDataKonfig(dk, dk.valuetyp, timestamp, 0, 0, messageinhalt, "", True, False, Nothing, Date.MinValue)
                                Case clsDataKonfig.DataKonfigTyp._String
                                    cacheinstance.xNetDB.SchreibeDataWert2DB_ByDataKonfig(dk, dk.valuetyp, timestamp, 0, 0, 0, messageinhalt, True, False, Nothing, Date.MinValue)
                                Case clsDataKonfig.DataKonfigTyp._String
                                    cacheinstance.xNetDB.SchreibeDataWert2DB_ByDataKonfig(dk, dk.valuetyp, timestamp, 0, 0, 0, messageinhalt, True, False, Nothing, Date.MinValue)
                                Case clsDataKonfig.DataKonfigTyp._DateTime
                                    cacheinstance.xNetDB.SchreibeDataWert2DB_ByDataKonfig(dk, dk.valuetyp, timestamp, 0, 0, 0, "", True, False, Nothing, CDate(messageinhalt))
                            End Select
                        End If


                    Case "routerhostpingansw"
                        ' Stores the arrival time of the ping answer as total seconds since
                        ' DateTime.MinValue, taken from the current local ticks.
                        redundanzClient.lastreceivedPing = TimeSpan.FromTicks(DateTime.Now.Ticks).TotalSeconds
                End Select
            End If
        Catch ex As Exception
            LogError(ex, False, False)
        End Try
    End Sub

End Class
