' Runs a UDP discovery exchange between instances on the local network. Loading an XNSystem
' instance builds a "name|type" prefix, starts a ten-second timer that broadcasts a hello carrying
' the host websocket port, and opens listeners on port 18977. Received datagrams are decoded,
' decrypted and queued under a lock, and a background loop drains the queue once a second. The
' loop then records hello senders in the cache's SiMonUDPList and answers "@requesthello" with an
' immediate hello. Sends are encrypted, ASCII-encoded and go to both the host port and the viewer
' port.
Option Strict On
Option Explicit On
Imports System.Collections.Generic
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports SiMon_Classes
Imports SiMon_Common
Imports SiMon_Common.Web
Imports GarroDor.Instance.Library

Public Class SiMonUDPModule : Inherits SiMonModuleBase

    ''' <summary>
    ''' Outgoing messages always go to both ports, but this class only listens on the host port.
    ''' </summary>
    Public Const UDP_Viewer_ListenPort As Integer = 18978
    Public Const UDP_Host_ListenPort As Integer = 18977

    ''' <summary>
    ''' Pause in milliseconds between two drains of the received-data queue.
    ''' </summary>
    Private Const _DataCollectionTaskDelay As Integer = 1000

    Private Const _UDPListenerStartedOnIPFormat As String = "UDP listener started listening on ip {0}"
    Private Const _CurrentDataFormat As String = "UDP listener: Current data: {0}"

    ''' <summary>
    ''' One listener per bound address, all sharing the cancellation token created in
    ''' StartUdpListener.
    ''' </summary>
    Private ReadOnly _UdpListener As List(Of UdpListener) = New List(Of UdpListener)

    Private ReadOnly _UdpListenerTasks As List(Of Task) = New List(Of Task)
    ''' <summary>
    ''' Written by receive callbacks and emptied by DataCollectionTask. Every access is guarded by
    ''' _UdpDataLock.
    ''' </summary>
    Private ReadOnly _UdpListenerData As List(Of UdpListenerData) = New List(Of UdpListenerData)
    ''' <summary>
    ''' Filled from the pipe-separated cached IP setting. It is only read as a possible receiver
    ''' list for directed sends.
    ''' </summary>
    Private ReadOnly _CachedUdpTargetAddresses As List(Of Net.IPAddress) = New List(Of Net.IPAddress)

    Private ReadOnly _UdpDataLock As New Object
    Private ReadOnly _Encoding As Text.ASCIIEncoding = New Text.ASCIIEncoding
    Private ReadOnly _SendHelloTimer As Timers.Timer = New Timers.Timer

    ''' <summary>
    ''' Encrypts outgoing and decrypts incoming messages, so peers only understand each other when
    ''' they are built with the same key and salt.
    ''' </summary>
    Private ReadOnly _Crypt As CryptoLib.ICrypt = New CryptoLib.CryptWithSalt(clsCacheBase.AES_Pass, clsCacheBase.AES_Salt)

    Private ReadOnly _LocalHostPort As Integer
    Private _InstanceName As String
    Private _InstanceType As clsSiMonInstanz.InstanzTyp
    ''' <summary>
    ''' Holds "name|type", for example "Host1|XNSystem". SendUdp puts it in front of every message,
    ''' and ParseCurrentUdpData relies on these being the first two fields.
    ''' </summary>
    Private _UdpMessagePrefix As String = ""

    Private _DataCollectionTask As Task
    Private _CancellationTokenSource As Threading.CancellationTokenSource

    ''' <summary>
    ''' Set only after a full load and cleared on unload. It makes a second load return before
    ''' listeners and timer handlers are added twice.
    ''' </summary>
    Private _CurrentlyWorking As Boolean = False

    Private ReadOnly _HostBroadcastEndpoint As Net.IPEndPoint = New Net.IPEndPoint(Net.IPAddress.Broadcast, UDP_Host_ListenPort)
    Private ReadOnly _ViewerBroadcastEndpoint As Net.IPEndPoint = New Net.IPEndPoint(Net.IPAddress.Broadcast, UDP_Viewer_ListenPort)

    Private ReadOnly _WebsocketCache As Simon_MobileAppWebsocketVBHandler.IHostWebsocketCache
    Private ReadOnly _HostModules As IHostModuleFactory

    ' a property on purpose, so _HostModules.Modules_TryGetSingle() is executed on every access
    Public ReadOnly Property HostWebsocket As WebSocketModule
        Get
            Return CType(_HostModules.Modules_TryGetSingle(SiMonModuleID.HostWebSocket), WebSocketModule)
        End Get
    End Property

#Region "Overrides of SiMonModuleBase"
    Public Sub New(cacheinstance As clsCacheBase, websocketCache As Simon_MobileAppWebsocketVBHandler.IHostWebsocketCache, hostModules As IHostModuleFactory)
        MyBase.New(cacheinstance)
        ModuleID = SiMonModuleID.SiMon_UDP
        InitOrderNumber = 25
        ShutDownOrderNumber = 21
        SystemName = "[SiMon-UDP]"
        _WebsocketCache = websocketCache
        _HostModules = hostModules
    End Sub

    Public Overrides Property ModuleID As SiMonModuleID

    Public Overrides Property InitOrderNumber As Int64

    Public Overrides Property ShutDownOrderNumber As Long

    Public Overrides Property SystemName As String

    Private Sub CopiedLoad()
        Try
            Dim handler As Simon_MobileAppWebsocketVBHandler.IHostWebsocketCache = _WebsocketCache

            LogInfoForHostStartUpAndPush($"{SystemName} init")

            If _CurrentlyWorking Then
                LogInfoForHostStartUpAndPush($"{SystemName} already initialised")
                Return
            End If

            _InstanceType = handler.InstanceType
            ' Only XNSystem instances take part in UDP discovery; any other type leaves the module
            ' idle.
            If Not _InstanceType = clsSiMonInstanz.InstanzTyp.XNSystem Then
                LogInfoForHostStartUpAndPush($"{SystemName} cannot init, no valid instance type")
                Return
            End If

            _InstanceName = handler.InstanceName
            If String.IsNullOrEmpty(_InstanceName) Then
                LogInfoForHostStartUpAndPush($"{SystemName} cannot init, no valid instance name")
                Return
            End If

            _UdpMessagePrefix = $"{_InstanceName}|{_InstanceType}"

            EvaluateXNSystemUdpTargets()

            InitialiseHelloSender()

            StartUdpListener()

            _CurrentlyWorking = True

            LogInfoForHostStartUpAndPush($"{SystemName} init done")

        Catch ex As Exception
            LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub

    Private Sub EvaluateXNSystemUdpTargets()
        Dim cache = HostCacheInstance()
        Dim cachedTargetIPStrings = _WebsocketCache.UDPInfo.CachedIPs

        If String.IsNullOrWhiteSpace(cachedTargetIPStrings) Then Return

        Dim cachedIPs = New List(Of Net.IPAddress)
        Dim s = cachedTargetIPStrings.Split("|", StringSplitOptions.RemoveEmptyEntries)

        For Each ipString In s
            Dim ip As Net.IPAddress = Nothing
            If Not Net.IPAddress.TryParse(ipString, ip) OrElse ip Is Nothing Then
                Continue For
            End If

            cachedIPs.Add(ip)
        Next

        _CachedUdpTargetAddresses.Clear()
        _CachedUdpTargetAddresses.AddRange(cachedIPs)

    End Sub

    Private Sub StartUdpListener()
        Try
            ' One token source stops the listeners and the collection loop together. It is kept in
            ' a field so OnUpdReceived can drop datagrams after cancellation.
            Dim tokenSource = New Threading.CancellationTokenSource
            Dim ct As Threading.CancellationToken = tokenSource.Token
            _CancellationTokenSource = tokenSource

            ' There is one listener per local IPv4 address, all on the host port; the setting
            ' udplisten names one address instead (0.0.0.0, its default, stands for all).
            Dim listenIP As Net.IPAddress = Nothing
            Dim listenOnIPs = If(Net.IPAddress.TryParse(_WebsocketCache.UDPInfo.ListenIP, listenIP) AndAlso Not listenIP.Equals(Net.IPAddress.Any),
                                 New List(Of Net.IPAddress) From {listenIP}, GetLocalIPv4Addresses())
            For Each ip In listenOnIPs
                Dim listener = New UdpListener(ip, UDP_Host_ListenPort)
                _UdpListener.Add(listener)

                Dim listenerTask = listener.StartListening(AddressOf OnUpdReceived, ct)
                _UdpListenerTasks.Add(listenerTask)

                Dim s = _UDPListenerStartedOnIPFormat
                Dim echoString = String.Format(s, ip)

                Debug.WriteLine(echoString)

            Next

            ' The collection loop starts only after every listener, so datagrams queued by early
            ' callbacks are picked up on its first pass.
            _DataCollectionTask = Task.Run(Function() DataCollectionTask(ct), ct)

        Catch ex As Exception
            LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the listener's receive path, so it only decodes, decrypts and queues; all parsing
    ''' happens later on the collection loop. When no token source exists yet, the nullable check
    ''' counts as false and the datagram is processed.
    ''' </summary>
    Private Sub OnUpdReceived(listener As UdpListener, result As UdpReceiveResult)
        If _CancellationTokenSource?.IsCancellationRequested Then Return

        Dim ipEndPoint As Net.IPEndPoint = result.RemoteEndPoint
        Dim rawData() As Byte = result.Buffer

        ' 1. decode
        Dim encodedData As String = DecodeMessage(rawData)

        ' 2. decrypt
        Dim decryptedData As String = Decrypt(encodedData)
        ' Empty datagrams and anything decrypting to an empty string are dropped here.
        If String.IsNullOrEmpty(decryptedData) Then Return

        Dim listenerData = New UdpListenerData(listener, ipEndPoint, decryptedData)

        SyncLock _UdpDataLock
            _UdpListenerData.Add(listenerData)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Writes a two-column table to the debug output. The first column is padded to 21 characters
    ''' to match the "{0,-21}" format, and the dashes cover that column plus the longest message.
    ''' For example, a longest message of 40 characters gives 21 + 1 + 40 + 1 = 63 dashes.
    ''' </summary>
    Private Sub PrintCurrentUdpData(currentData As List(Of UdpListenerData))
        If currentData.Count = 0 Then Return

        Dim sb = New Text.StringBuilder

        Dim maxDataLength = currentData.Select(Function(x) x.Data.Length).Max()

        Dim maxStringLength = 21 + 1 + maxDataLength + 1

        sb.AppendLine("###### NEW UDP-DATA ######")
        sb.Append(New String("-"c, maxStringLength)).AppendLine()

        sb.AppendFormat("{0, -21} | {1}", "Receiver IP+Port", "Message").AppendLine()

        sb.Append(New String("-"c, maxStringLength)).AppendLine()

        For Each dataItem In currentData

            sb.AppendFormat("{0,-21}", dataItem.Listener.ListenerInfo).Append(" | ").Append(dataItem.Data).AppendLine()

        Next

        Debug.WriteLine(String.Format(_CurrentDataFormat, sb.ToString()))

    End Sub

    Private Sub ParseCurrentUdpData(currentData As List(Of UdpListenerData))
        If currentData Is Nothing OrElse currentData.Count = 0 Then Return

        For Each dataItem In currentData
            ParseCurrentUdpData(dataItem)
        Next

    End Sub

    Private Sub ParseCurrentUdpData(dataItem As UdpListenerData)
        If dataItem Is Nothing Then Return

        Dim rawData As String = dataItem.Data
        If String.IsNullOrWhiteSpace(rawData) Then Return

        ' Empty entries are removed, so an empty field shifts every later field one position left.
        ' A message with fewer than three remaining parts is ignored.
        Dim splittedData = rawData.Split("|", StringSplitOptions.RemoveEmptyEntries)

        If splittedData.Length < 3 Then Return

        Dim instanceName As String = splittedData(0)
        Dim instanceType As String = splittedData(1)
        Dim rawUDPData As String = splittedData(2)

        ' Broadcasts also reach this machine's own listeners. Messages carrying this instance's
        ' own name and type are skipped, so an instance never registers or answers itself.
        If String.Equals(instanceName, _InstanceName) AndAlso instanceType = _InstanceType.ToString() Then
            Return
        End If

        ' The command is matched case-insensitively; unknown commands are ignored silently.
        Select Case rawUDPData.ToLower
            Case "@hello"
                HandleHelloSignal(splittedData, dataItem.Sender)

            Case "@requesthello"
                HandleRequestHelloSignal(splittedData)
        End Select

    End Sub

    ''' <summary>
    ''' Enters or refreshes the sender in the cache's SiMonUDPList, keyed by name and address.
    ''' Example: "Host2|XNSystem|@hello|SiMon|8080" from 10.0.0.5 gives Host2, 10.0.0.5, port 8080.
    ''' </summary>
    Private Sub HandleHelloSignal(splittedData() As String, sender As Net.IPEndPoint)
        If splittedData Is Nothing Then Return
        Dim list = HostCacheInstance().SiMonUDPList
        Dim ip = sender.Address.ToString()
        ' An entry is matched by name and sender address together, so the same name arriving from
        ' two addresses produces two entries.
        Dim instanz = list.FirstOrDefault(Function(x) x.Name = splittedData(0) AndAlso x.IP = ip)
        If instanz Is Nothing Then
            instanz = New clsSiMonInstanz With {.Name = splittedData(0), .IP = ip}
            list.Add(instanz)
        End If
        ' Fields follow the layout built by SendHello: 0 name, 1 type, 2 "@hello", 3 "SiMon", 4
        ' port. Both TryParse calls write back through the property, so a value that fails to
        ' parse stores the type's default rather than keeping the old value.
        [Enum].TryParse(splittedData(1), instanz.Typ)
        If splittedData.Length > 4 Then Integer.TryParse(splittedData(4), instanz.Port)
        ' LastSeen is refreshed on every hello, including repeats from an already known instance.
        instanz.LastSeen = Date.Now
    End Sub

    Private Sub HandleRequestHelloSignal(splittedData() As String)
        If splittedData Is Nothing Then Return
        SendHello()
    End Sub

    Private Sub InitialiseHelloSender()
        ' Ten seconds, expressed in milliseconds as the timer expects.
        _SendHelloTimer.Interval = New TimeSpan(0, 0, 0, 10, 0).TotalMilliseconds
        AddHandler _SendHelloTimer.Elapsed, AddressOf SendHelloTickHandler
        _SendHelloTimer.Start()
    End Sub

    ''' <summary>
    ''' The timer object is kept, so only the handler is detached. A later load can attach the
    ''' handler again and restart the timer.
    ''' </summary>
    Private Sub TearDownHelloSender()
        Dim t = _SendHelloTimer
        If t Is Nothing Then Return
        t.Stop()
        RemoveHandler _SendHelloTimer.Elapsed, AddressOf SendHelloTickHandler
    End Sub

    ''' <summary>
    ''' Elapsed fires on a thread-pool thread, so exceptions are caught here and go through
    ''' LogError, which only records them when DebugUDP is on.
    ''' </summary>
    Private Sub SendHelloTickHandler(sender As Object, e As EventArgs)
        Try
            SendHello()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub SendHello()
        ' With port 8080 the body is "@hello|SiMon|8080". After SendUdp adds the prefix it
        ' becomes, for example, "Host1|XNSystem|@hello|SiMon|8080".
        Dim m = BuildMessage("@hello", "SiMon", HostWebsocket.Port.ToString())
        SendUdp(m)
    End Sub

    Private Function BuildMessage(ParamArray messageParams() As String) As String
        If messageParams Is Nothing Then Return ""

        ' Blank parameters are dropped rather than kept as empty fields. For example, ("@hello",
        ' "", "8080") gives "@hello|8080", which moves the port to index 3 for receivers.
        Dim nonEmptyParams = messageParams.Where(Function(x) Not String.IsNullOrWhiteSpace(x))
        Dim singleParamSeperator = "|"
        Return String.Join(singleParamSeperator, nonEmptyParams)
    End Function

    ''' <summary>
    ''' Broadcast is the default. Directed sending happens only when broadcast is false and the
    ''' receiver list has entries; a Nothing list makes the comparison false, so nothing is sent.
    ''' </summary>
    Private Sub SendUdp(message As String, Optional broadcast As Boolean = True, Optional messageReceiver As List(Of Net.IPAddress) = Nothing)
        If String.IsNullOrWhiteSpace(message) Then Return

        Dim fullMessage As String = $"{_UdpMessagePrefix}|{message}"

        If broadcast Then
            BroadcastMessage(fullMessage)
        ElseIf messageReceiver?.Count > 0 Then
            SendMessageToReceiver(fullMessage, messageReceiver)
        End If

    End Sub

    Private Sub BroadcastMessage(message As String)
        Try
            If String.IsNullOrWhiteSpace(message) Then Return

            Dim encryptedMessage As String = EncryptMessage(message)

            Dim messageBytes() As Byte = EncodeMessage(encryptedMessage)

            ' EncodeMessage returns this same cached empty array for empty input, so the reference
            ' comparison catches exactly that case.
            If messageBytes Is Array.Empty(Of Byte)() Then Return

            Dim broadcastAddressInformations As List(Of IPAddressInfo) = SiMon_Classes.modNetwork.GetBroadcastAddressInformation()
            Dim allBroadcastAddressesString = String.Join(", ", broadcastAddressInformations.Select(Function(x) x.Broadcast))

            LogInfo($"Available broadcast addresses: {allBroadcastAddressesString}")

            For Each addressInfo In broadcastAddressInformations
                Dim ip As Net.IPAddress = addressInfo.IP
                Dim broadcastAddress As Net.IPAddress = addressInfo.Broadcast

                ' Port 0 lets the system pick a free source port. Binding to the interface address
                ' makes the datagram leave through that interface.
                Dim senderEndPoint As Net.IPEndPoint = New Net.IPEndPoint(ip, 0)
                Using sender As Net.Sockets.UdpClient = New Net.Sockets.UdpClient(senderEndPoint)

                    If ip.AddressFamily = Net.Sockets.AddressFamily.InterNetworkV6 Then
                        ' IPv6 is not supported for broadcasts
                        Continue For
                    End If

                    sender.Client.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.Broadcast, 1)
                    ' DontRoute keeps the broadcast on the directly attached network instead of
                    ' handing it to a gateway.
                    sender.Client.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.DontRoute, 1)
                    sender.Client.SetSocketOption(Net.Sockets.SocketOptionLevel.IP, Net.Sockets.SocketOptionName.IpTimeToLive, True)
                    sender.EnableBroadcast = True


                    Dim messageSent As Boolean = False

                    Dim ipAndReceiver = $"{senderEndPoint} => {broadcastAddress}"

                    ' A socket error on one interface is logged, and the loop moves on to the next
                    ' broadcast address.
                    Try
                        sender.Send(messageBytes, messageBytes.Length, GetHostBroadcastEndpoint(broadcastAddress))
                        sender.Send(messageBytes, messageBytes.Length, GetViewerBroadcastEndpoint(broadcastAddress))
                        messageSent = True

                    Catch socketEx As SocketException
                        LogError($"{SystemName} {NameOf(SocketException)} while trying to broadcast message: '{message}' {ipAndReceiver}")
                        LogError(socketEx)
                    End Try

                    If Not messageSent Then Continue For

                    LogInfo($"Sent broadcast message: '{message}' ({ipAndReceiver})")

                End Using
            Next

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends from every local IPv4 address to every receiver on both ports. For example, two local
    ''' addresses and three receivers give 2 × 3 × 2 = 12 datagrams. A SocketException is caught
    ''' outside both loops, so it ends all remaining sends.
    ''' </summary>
    Private Sub SendMessageToReceiver(message As String, messageReceiver As List(Of Net.IPAddress))
        Try
            If String.IsNullOrWhiteSpace(message) Then Return

            Dim encryptedMessage As String = EncryptMessage(message)

            Dim messageBytes() As Byte = EncodeMessage(encryptedMessage)

            If messageBytes Is Array.Empty(Of Byte)() Then Return

            Dim localIps = GetLocalIPv4Addresses()

            For Each ip In localIps
                Dim senderEndPoint As Net.IPEndPoint = New Net.IPEndPoint(ip, 0)
                Using sender As Net.Sockets.UdpClient = New Net.Sockets.UdpClient(senderEndPoint)

                    If ip.AddressFamily = AddressFamily.InterNetworkV6 Then
                        Continue For
                    End If

                    sender.Client.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.DontRoute, 1)
                    sender.Client.SetSocketOption(Net.Sockets.SocketOptionLevel.IP, Net.Sockets.SocketOptionName.IpTimeToLive, True)

                    For Each ipReceiver In messageReceiver
                        Dim hostEndpoint As Net.IPEndPoint = New Net.IPEndPoint(ipReceiver, UDP_Host_ListenPort)
                        Dim viewerEndPoint As Net.IPEndPoint = New Net.IPEndPoint(ipReceiver, UDP_Viewer_ListenPort)
                        sender.Send(messageBytes, messageBytes.Length, hostEndpoint)
                        sender.Send(messageBytes, messageBytes.Length, viewerEndPoint)
                    Next
                End Using
            Next

        Catch socketEx As SocketException
            LogError($"{SystemName} {NameOf(SocketException)} while trying to send message: {message}")
            LogError(socketEx)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Function EncryptMessage(message As String) As String
        If String.IsNullOrEmpty(message) Then Return message

        Return _Crypt.Encrypt(message)
    End Function

    ''' <summary>
    ''' ASCII turns any non-ASCII character into '?', so a message survives only if the encrypted
    ''' text stays within ASCII.
    ''' </summary>
    Private Function EncodeMessage(message As String) As Byte()
        If String.IsNullOrEmpty(message) Then Return Array.Empty(Of Byte)()

        Return _Encoding.GetBytes(message)
    End Function

    Private Function DecodeMessage(data() As Byte) As String
        If data Is Nothing Then Return ""

        Return _Encoding.GetString(data)
    End Function

    ''' <summary>
    ''' Returns Nothing for blank input, which OnUpdReceived treats the same as an empty result.
    ''' </summary>
    Private Function Decrypt(message As String) As String
        If String.IsNullOrWhiteSpace(message) Then Return Nothing

        Return _Crypt.Decrypt(message)
    End Function


    Private Function GetHostBroadcastEndpoint(broadcastAddress As Net.IPAddress) As Net.IPEndPoint
        Return New Net.IPEndPoint(broadcastAddress, UDP_Host_ListenPort)
    End Function

    Private Function GetViewerBroadcastEndpoint(broadcastAddress As Net.IPAddress) As Net.IPEndPoint
        Return New Net.IPEndPoint(broadcastAddress, UDP_Viewer_ListenPort)
    End Function

    ''' <summary>
    ''' Without force, these helpers write nothing unless HostSettings.DebugUDP is on. Load and
    ''' unload messages pass force so they are always recorded.
    ''' </summary>
    Private Sub LogInfo(info As String, Optional force As Boolean = False)
        If Not force Then
            If Not HostSettings.DebugUDP Then Return
        End If

        LogInfoAndPush(info, False)
    End Sub

    Private Sub LogError(info As String, Optional force As Boolean = False)
        If Not force Then
            If Not HostSettings.DebugUDP Then Return
        End If

        LogErrorAndPush(New Exception(info), False)
    End Sub

    Private Sub LogError(ex As Exception, Optional force As Boolean = False)
        If Not force Then
            If Not HostSettings.DebugUDP Then Return
        End If

        LogErrorAndPush(ex, False)
    End Sub


    ''' <summary>
    ''' Always reports success, even when CopiedLoad returned early or logged an error; the real
    ''' outcome shows only in the log and in _CurrentlyWorking.
    ''' </summary>
    Public Overrides Async Function LoadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedLoad)
        Return SiMonModuleResult.success
    End Function

    Public Overrides Async Function UnloadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        ' Task.Run with an async delegate unwraps the inner task, so this awaits the full unload
        ' and not just its start.
        Await Task.Run(AddressOf CopiedUnLoadAsync)
        Return SiMonModuleResult.success
    End Function

    Private Async Function CopiedUnLoadAsync() As Task
        Try
            LogInfo($"{SystemName} Closing...", True)
            Await StopModule()
            ' Cleared even if StopModule logged an error, which allows the module to be loaded
            ' again.
            _CurrentlyWorking = False
            LogInfo($"{SystemName} Closing done", True)
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' a resource-disposing method.
    ''' </summary>
    Public Async Function StopModule() As Task
        ' The hello timer is detached before the listener is stopped, so no further broadcast
        ' starts while the listener shuts down.
        Try
            TearDownHelloSender()

            ' first is first, yes, stopping the listener
            ' this will disrupt all communication 'from the outside'
            Await StopUdpListener()
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Function

    Private Async Function StopUdpListener() As Task

        Dim watch = Stopwatch.StartNew()

    End Function

    ''' <summary>
    ''' Copies the queue and clears it inside the lock, then prints and parses outside it. This
    ''' keeps receive callbacks blocked only for the copy, not while hellos are sent.
    ''' </summary>
    Private Async Function DataCollectionTask(token As Threading.CancellationToken) As Task
        Try
            While Not token.IsCancellationRequested

                ' iterate current data. This is a fast collection op
                Dim currentData As List(Of UdpListenerData) = New List(Of UdpListenerData)
                SyncLock _UdpDataLock
                    If _UdpListenerData.Count > 0 Then
                        currentData.AddRange(_UdpListenerData)
                        _UdpListenerData.Clear()
                    End If
                End SyncLock

                PrintCurrentUdpData(currentData)

                ParseCurrentUdpData(currentData)

                ' Cancelling the token makes the delay throw TaskCanceledException. The catch
                ' below treats that as a normal end of the loop and only traces it.
                Await Task.Delay(_DataCollectionTaskDelay, token)

            End While
        Catch ex As TaskCanceledException
            Trace.WriteLine(ex)
        End Try

    End Function

End Class
