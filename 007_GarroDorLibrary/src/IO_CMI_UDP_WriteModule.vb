' Turns configured data point values into fixed 14-byte UDP frames for CAN nodes and sends them to
' each node's IP address. Loading reads the active write configuration, builds one CANKnoten per
' distinct node/IP pair and one send queue per IP. If the write function is active, loading then
' starts two 100 ms timers. One timer (createUDPData2Send) recomputes every data point, marks
' changed or stale slots on its node and enqueues one frame per marked digital group or analog
' block; the other (mytimerSendUDP_tick) dequeues at most one frame per IP queue, sends it and
' skips its next tick. The config collection, the node list and the queue dictionary are shared by
' both timer threads, and unloading stops both timers and detaches the handlers.
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Timers
Imports SiMon_Classes
Imports System.Net
Imports System.Net.Sockets
Imports System.ComponentModel
Imports System.Collections.ObjectModel


Public Class IO_CMI_UDP_WriteModule
    Inherits SiMonModuleBase


    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.CMI_UDP_Write
    Public Overrides Property InitOrderNumber As Int64 = 10
    Public Overrides Property ShutDownOrderNumber As Int64 = 8
    Public Overrides Property SystemName As String = "[CMI UDP-Write]"

    ''' <summary>
    ''' Distinct nodes keyed by the pair of node number and IP address; each holds the last queued
    ''' values, per-pass set flags and last-send times that createUDPData2Send compares against.
    ''' </summary>
    Private myCANKnoten As New ObservableCollection(Of CANKnoten)

    ''' <summary>
    ''' One FIFO queue per target IP; several nodes on the same IP share one queue, so their frames
    ''' go out in enqueue order, one per send tick.
    ''' </summary>
    Private myUDPData2Send As New Concurrent.ConcurrentDictionary(Of String, Concurrent.ConcurrentQueue(Of clsUDPData2Send))

    Private myTimerSendUDP As New Timers.Timer
    Private myTimerCreateSendData As New Timers.Timer
    ''' <summary>
    ''' Read once when the instance is constructed (field initializers run after MyBase.New), so a
    ''' later change in the cache does not reach this field. A slot is resent when more whole
    ''' seconds than this have passed since its group was last enqueued.
    ''' </summary>
    Private myResendIntervalSeconds As Integer = HostCacheInstance.ConfigUDPCMIWrite_ResendIntervalSeconds
    Private CMI_UDP_Write_BackGroundWorker As New BackgroundWorker


    Public Sub New(cacheinstance As clsCacheBase)
        MyBase.New(cacheinstance)
    End Sub

    ''' <summary>
    ''' Builds the runtime state in order: config first, then the nodes and queues derived from it,
    ''' then the timers. Any exception is logged for startup and ends the load, so timers are not
    ''' started if it happens before them.
    ''' </summary>
    Private Sub CopiedLoad()
        Try
            Dim myHostCache As clsCache = HostCacheInstance

            LogInfoForHostStartUpAndPush(String.Format("{0} init", Me.SystemName))


            ' Must run before the node loop, because it clears and refills
            ' ConfigUDPCMIWrite_Collect.
            readConfigUDPCMIWRITEfromDB()

            If myHostCache.ConfigUDPCMIWrite_Collect.Count > 0 Then
                LogInfo(String.Format("{0} Count Datapoints: {1}", Me.SystemName, myHostCache.ConfigUDPCMIWrite_Collect.Count))
            End If

            ' Clearing makes a repeated load rebuild the node list instead of appending
            ' duplicates; queues already in myUDPData2Send are kept.
            myCANKnoten.Clear()

            Dim xResult As Boolean


            ' Linear duplicate check: two config rows with node 3 at the same IP yield one
            ' CANKnoten, while node 3 at two different IPs yields two.
            For Each xKonfig As clsConfigUDPCMI In myHostCache.ConfigUDPCMIWrite_Collect
                xResult = False
                For Each xKnoten As CANKnoten In myCANKnoten
                    If xKnoten.Knoten = xKonfig.knoten AndAlso xKnoten.ipadresse = xKonfig.ipadresse Then
                        xResult = True
                        Exit For
                    End If
                Next
                If Not xResult Then
                    Dim xNewKnoten As New CANKnoten
                    xNewKnoten.Knoten = xKonfig.knoten
                    xNewKnoten.ipadresse = xKonfig.ipadresse
                    myCANKnoten.Add(xNewKnoten)

                    ' The queue is keyed by IP only, so a second node on an already known IP
                    ' reuses the existing queue.
                    If Not myUDPData2Send.ContainsKey(xKonfig.ipadresse) Then
                        Dim xVorhanden As Boolean
                        xVorhanden = myUDPData2Send.TryAdd(xKonfig.ipadresse, New Concurrent.ConcurrentQueue(Of clsUDPData2Send))
                        If Not xVorhanden Then
                            If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPWRITE Then LogInfo(String.Format("{0} problem creating entry in UDPData2Send Dictionary", Me.SystemName))
                        End If
                    End If

                End If
            Next

            AddHandler CMI_UDP_Write_BackGroundWorker.DoWork, AddressOf doWork

            ' Timers run only when the write function is configured as 1; otherwise nodes and
            ' queues exist but nothing is computed or sent.
            If myHostCache.ConfigUDPCMIWrite_aktiv = 1 Then
                ' Both timers fire every 100 ms on thread-pool threads (System.Timers.Timer), so
                ' their handlers can run alongside each other.
                myTimerSendUDP.Interval = New TimeSpan(0, 0, 0, 0, 100).TotalMilliseconds
                AddHandler myTimerSendUDP.Elapsed, AddressOf mytimerSendUDP_tick
                myTimerSendUDP.Start()

                myTimerCreateSendData.Interval = New TimeSpan(0, 0, 0, 0, 100).TotalMilliseconds
                AddHandler myTimerCreateSendData.Elapsed, AddressOf myTimerCreateSendData_tick
                myTimerCreateSendData.Start()
            End If
            LogInfoForHostStartUpAndPush(String.Format("{0} init done", Me.SystemName))
        Catch ex As Exception
            LogErrorForHostStartUpAndPush(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Stopping the timers prevents new ticks, but a handler already running is not waited for and
    ''' may still enqueue or send once more. Queued frames and node state are left in place.
    ''' </summary>
    Private Sub CopiedUnLoad()
        Try
            LogInfo(String.Format("{0} Unloading...", Me.SystemName))

            myTimerSendUDP.Stop()
            myTimerCreateSendData.Stop()
            RemoveHandler CMI_UDP_Write_BackGroundWorker.DoWork, AddressOf doWork
            RemoveHandler myTimerSendUDP.Elapsed, AddressOf mytimerSendUDP_tick
            RemoveHandler myTimerCreateSendData.Elapsed, AddressOf myTimerCreateSendData_tick

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Sub doWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
    End Sub

    Private Sub myTimerCreateSendData_tick(sender As Object, e As EventArgs)
        Try
            createUDPData2Send()
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sends at most one frame per IP queue in each tick; with the 100 ms interval and the skip
    ''' below, each IP receives at most one frame about every 200 ms. For every frame a new
    ''' UdpClient is created, connected to the configured port, used for one datagram and closed.
    ''' </summary>
    Private Sub mytimerSendUDP_tick(sender As Object, e As EventArgs)
        Dim myHostCache As clsCache = HostCacheInstance

        ' Static, so it survives between ticks of this instance: set to 1 after a send, it makes
        ' the following tick return without sending.
        Static mySkip As Integer = 0
        Try
            If mySkip > 0 Then
                mySkip -= 1
                Exit Sub
            End If

            If myUDPData2Send.Count > 0 Then
                Dim xData As String = ""
                For Each xKnotenQueue As KeyValuePair(Of String, Concurrent.ConcurrentQueue(Of clsUDPData2Send)) In myUDPData2Send
                    If xKnotenQueue.Value.Count > 0 Then
                        Dim myNextWrite As clsUDPData2Send = Nothing
                        ' If another tick emptied the queue between the Count check and here,
                        ' TryDequeue returns False and this IP is skipped for the tick.
                        If xKnotenQueue.Value.TryDequeue(myNextWrite) Then
                            Dim udpc As UdpClient = Nothing
                            Try
                                udpc = New UdpClient
                                If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPWRITE Then LogInfo(String.Format("{0} try connect {1}", Me.SystemName, myNextWrite.ipadresse))
                                ' IPAddress.Parse throws on a malformed address; the catch below
                                ' logs it, and the frame already dequeued is not put back.
                                udpc.Connect(IPAddress.Parse(myNextWrite.ipadresse), myHostCache.ConfigUDPCMIWrite_port)
                                Dim ret As Integer = udpc.Send(myNextWrite.data, myNextWrite.data.Length)
                                udpc.Close()
                                udpc = Nothing
                                If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPWRITE Then LogInfo(String.Format("{0} dispose sender", Me.SystemName))

                                ' Set only after Send returned, so a failed send does not delay
                                ' the next tick.
                                mySkip = 1
                                If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPWRITE Then
                                    xData = "(" & ret.ToString & ") " + myNextWrite.ipadresse & " -"
                                    ' Debug trace prints all 14 bytes of the frame, prefixed by
                                    ' the byte count Send returned.
                                    For index1 As Integer = 0 To 13
                                        xData = xData & " " & myNextWrite.data(index1).ToString
                                    Next
                                    LogInfo(String.Format("{0} {1}-Write:{2}", Me.SystemName, Date.Now, xData))
                                End If
                            Catch ex As Exception
                                LogError(ex)
                            Finally
                                ' Closes the client on the error path; after a successful send
                                ' udpc is already Nothing, so nothing happens here.
                                If udpc IsNot Nothing Then udpc.Close()
                            End Try
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' One queued datagram: its own 14-byte copy of the frame (data(13) declares indices 0 to 13)
    ''' and the IP it goes to.
    ''' </summary>
    Public Class clsUDPData2Send
        Public data(13) As Byte
        Public ipadresse As String
    End Class

    ''' <summary>
    ''' Replaces the cached write configuration with the database rows whose aktiv is 1. Rows
    ''' without a DataKonfig are logged with their refSName and left out.
    ''' </summary>
    Public Sub readConfigUDPCMIWRITEfromDB()
        Try
            Dim myHostCache As clsCache = HostCacheInstance
            ' Cleared first, so if the database read throws, the collection stays empty and no
            ' data points are written.
            myHostCache.ConfigUDPCMIWrite_Collect.Clear()

            Dim xtemp As ObservableCollection(Of clsConfigUDPCMI) =
                myHostCache.xNetDB.readConfigUDPCMIWRITEfromDB
            xtemp = New ObservableCollection(Of clsConfigUDPCMI)(xtemp.Where(Function(x) x.aktiv = 1))

            For Each xcmi As clsConfigUDPCMI In xtemp
                If SiMon_Classes.PortingFromFramework.IsNothing(xcmi.DataKonfig) Then


                    LogError(New Exception(String.Format("{0} init: wrong DataKonfig ", Me.SystemName) & xcmi.refSName))
                Else
                    myHostCache.ConfigUDPCMIWrite_Collect.Add(xcmi)
                End If
            Next

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs one pass over every data point: clear all set flags, compute each point's integer
    ''' value, apply raw overrides, mark node slots that changed or are due for resend, then turn
    ''' the marked groups into 14-byte frames on the node's IP queue. Groups with no marked slot
    ''' produce no frame, so an unchanged value is repeated only after the resend interval has
    ''' passed.
    ''' </summary>
    Private Sub createUDPData2Send()

        Dim myHostCache As clsCache = HostCacheInstance

        ' Static reentrancy guard: a tick that arrives while a previous pass is still running
        ' returns at once instead of running a second pass on the same node state.
        Static xSkipOnBusy As Boolean = False
        If xSkipOnBusy Then Exit Sub
        xSkipOnBusy = True

        Try
            ' Set flags describe only this pass; the stored analog and digital values are kept, so
            ' the pass can compare against what was last queued.
            For Each xknoten As CANKnoten In myCANKnoten

                For index As Integer = 0 To 31
                    xknoten.analogSet(index) = False
                    xknoten.digitalSet(index) = False
                Next

            Next


            For Each xcmiDatapoint As clsConfigUDPCMI In myHostCache.ConfigUDPCMIWrite_Collect
                If SiMon_Classes.PortingFromFramework.IsNothing(xcmiDatapoint.DataKonfig) Then Continue For


                Dim xCalcedWertOK As Boolean = False
                Dim xCalcedWertInt As Integer
                Dim xFaktor As Double
                ' Only three types produce a value; String, DateTime and _nix leave xCalcedWertOK
                ' False, and the point is skipped after the raw step. Example: an integer 215 with
                ' Faktor 10 gives 2150, and a numeric 21.57 with Faktor 10 gives CInt(215.7) =
                ' 216. CInt rounds halves to even, so 2.5 gives 2.
                Select Case xcmiDatapoint.DataKonfig.valuetyp
                    Case clsDataKonfig.DataKonfigTyp._Integer
                        xFaktor = xcmiDatapoint.Faktor
                        ' Integer and bool results are clamped at 0; the numeric result below is
                        ' not clamped, so it can be negative.
                        xCalcedWertInt = CInt(Math.Max(xcmiDatapoint.DataKonfig.lastvalueint * xFaktor, 0))
                        xCalcedWertOK = True
                    Case clsDataKonfig.DataKonfigTyp._Bool
                        xCalcedWertInt = Math.Max(xcmiDatapoint.DataKonfig.lastvaluebool, 0)
                        xCalcedWertOK = True
                    Case clsDataKonfig.DataKonfigTyp._Numeric
                        xFaktor = xcmiDatapoint.Faktor
                        xCalcedWertInt = CInt(xcmiDatapoint.DataKonfig.lastvaluenumeric * xFaktor)
                        xCalcedWertOK = True
                    Case clsDataKonfig.DataKonfigTyp._String
                    Case clsDataKonfig.DataKonfigTyp._DateTime
                    Case clsDataKonfig.DataKonfigTyp._nix

                End Select

                ' With raw = 1 the configured raw_value replaces the point's last value and is
                ' written to the database only when it differs. This runs after xCalcedWertInt was
                ' computed, so the override is sent on the next pass, about 100 ms later.
                If xcmiDatapoint.raw = 1 Then
                    Select Case xcmiDatapoint.DataKonfig.valuetyp
                        Case clsDataKonfig.DataKonfigTyp._Integer
                            If xcmiDatapoint.DataKonfig.lastvalueint <> CInt(xcmiDatapoint.raw_value) Then
                                xcmiDatapoint.DataKonfig.lastvalueint = CInt(xcmiDatapoint.raw_value)
                                myHostCache.xNetDB.schreibeDataWert2DB(
                                    xcmiDatapoint.DataKonfig.ID, CInt(xcmiDatapoint.DataKonfig.valuetyp), Now, CInt(xcmiDatapoint.DataKonfig.lastvalueint),
                                    0, 0, "", False, False, Nothing)
                            End If
                        Case clsDataKonfig.DataKonfigTyp._Bool
                            If xcmiDatapoint.DataKonfig.lastvaluebool <> CInt(xcmiDatapoint.raw_value) Then
                                xcmiDatapoint.DataKonfig.lastvaluebool = CInt(xcmiDatapoint.raw_value)
                                myHostCache.xNetDB.schreibeDataWert2DB(
                                    xcmiDatapoint.DataKonfig.ID, CInt(xcmiDatapoint.DataKonfig.valuetyp), Now,
                                    0, xcmiDatapoint.DataKonfig.lastvaluebool, 0, "", False, False, Nothing)
                            End If

                        Case clsDataKonfig.DataKonfigTyp._Numeric
                            If xcmiDatapoint.DataKonfig.lastvaluenumeric <> xcmiDatapoint.raw_value Then
                                xcmiDatapoint.DataKonfig.lastvaluenumeric = xcmiDatapoint.raw_value
                                myHostCache.xNetDB.schreibeDataWert2DB(
                                    xcmiDatapoint.DataKonfig.ID, CInt(xcmiDatapoint.DataKonfig.valuetyp), Now,
                                    0, 0, xcmiDatapoint.DataKonfig.lastvaluenumeric, "", False, False, Nothing)
                            End If

                        Case clsDataKonfig.DataKonfigTyp._String
                        Case clsDataKonfig.DataKonfigTyp._DateTime
                        Case clsDataKonfig.DataKonfigTyp._nix

                    End Select
                End If

                If Not xCalcedWertOK Then Continue For

                For Each xknoten As CANKnoten In myCANKnoten
                    If xknoten.ipadresse <> xcmiDatapoint.ipadresse Then Continue For
                    If xknoten.Knoten <> xcmiDatapoint.knoten Then Continue For

                    ' pdo is 1-based; only 1 to 32 map onto the 32 slots of a node, and any other
                    ' value is ignored.
                    If xcmiDatapoint.pdo < 1 Then Continue For
                    If xcmiDatapoint.pdo > 32 Then Continue For

                    If xcmiDatapoint.analogdigital = clsConfigUDPCMI.CMIvalueType.analog Then
                        ' Four analog slots form one block numbered 1 to 8: pdo 6 gives (5 \ 4) +
                        ' 1 = 2, so slots 4 to 7 go out together and share lastBlockSent(2).
                        Dim myAnalogBlock As Integer = (xcmiDatapoint.pdo - 1) \ 4 + 1
                        Dim analogTimeDiff As Int64 = PortingFromFramework.DateDiff(PortingFromFramework.DateInterval.Second, xknoten.lastBlockSent(myAnalogBlock), Date.Now)
                        If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPWRITE Then
                            LogInfo(String.Format("{0} {1} a{2} - {3} - {4} - {5}/{6}", Me.SystemName, xcmiDatapoint.ipadresse, myAnalogBlock, xknoten.lastBlockSent(myAnalogBlock), Date.Now, analogTimeDiff, myResendIntervalSeconds))
                        End If
                        ' A slot is marked when its value differs from what was last queued, or
                        ' when more whole seconds than myResendIntervalSeconds have passed since
                        ' its block was enqueued. Marking one slot makes the whole block go out.
                        If xknoten.analog(xcmiDatapoint.pdo - 1) <> xCalcedWertInt OrElse analogTimeDiff > myResendIntervalSeconds Then
                            If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPWRITE Then LogInfo(String.Format("{0} Wert analog {1}/{2}-{3}-{4}", Me.SystemName, xcmiDatapoint.pdo, xknoten.analog(xcmiDatapoint.pdo - 1), xCalcedWertInt, analogTimeDiff))
                            xknoten.analogSet(xcmiDatapoint.pdo - 1) = True
                            xknoten.analog(xcmiDatapoint.pdo - 1) = xCalcedWertInt
                        End If
                    ElseIf xcmiDatapoint.analogdigital = clsConfigUDPCMI.CMIvalueType.digital Then
                        ' Digital slots form two groups, pdo 1 to 16 and 17 to 32, and each group
                        ' has its own last-send time.
                        If xcmiDatapoint.pdo <= 16 Then
                            Dim digitalTimeDiff As Int64 = PortingFromFramework.DateDiff(PortingFromFramework.DateInterval.Second, xknoten.lastDigitalSent, Date.Now)
                            If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPWRITE Then
                                LogInfo(String.Format("{0} {1} d - {2} - {3} - {4}/{5}", Me.SystemName, xcmiDatapoint.ipadresse, xknoten.lastDigitalSent, Date.Now, digitalTimeDiff, myResendIntervalSeconds))
                            End If


                            ' The new value is compared as a byte with the stored state; when the
                            ' frame is built, a bit is set only where the stored value is exactly
                            ' 1.
                            If xknoten.digital(xcmiDatapoint.pdo - 1) <> CByte(xCalcedWertInt) OrElse digitalTimeDiff > myResendIntervalSeconds Then
                                If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPWRITE Then LogInfo(String.Format("{0} Wert digital {1}/{2}-{3}-{4}", Me.SystemName, xcmiDatapoint.pdo, xknoten.digital(xcmiDatapoint.pdo - 1), xCalcedWertInt, digitalTimeDiff))
                                xknoten.digitalSet(xcmiDatapoint.pdo - 1) = True
                                xknoten.digital(xcmiDatapoint.pdo - 1) = xCalcedWertInt
                            End If

                        Else
                            Dim digitalTimeDiff As Int64 = PortingFromFramework.DateDiff(PortingFromFramework.DateInterval.Second, xknoten.lastDigitalSent2, Date.Now)
                            If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPWRITE Then
                                LogInfo(String.Format("{0} {1} d - {2} - {3} - {4}/{5}", Me.SystemName, xcmiDatapoint.ipadresse, xknoten.lastDigitalSent2, Date.Now, digitalTimeDiff, myResendIntervalSeconds))
                            End If
                            If xknoten.digital(xcmiDatapoint.pdo - 1) <> CByte(xCalcedWertInt) OrElse digitalTimeDiff > myResendIntervalSeconds Then
                                If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPWRITE Then LogInfo(String.Format("{0} Wert digital {1}/{2}-{3}-{4}", Me.SystemName, xcmiDatapoint.pdo, xknoten.digital(xcmiDatapoint.pdo - 1), xCalcedWertInt, digitalTimeDiff))

                                xknoten.digitalSet(xcmiDatapoint.pdo - 1) = True
                                xknoten.digital(xcmiDatapoint.pdo - 1) = xCalcedWertInt
                            End If
                        End If
                    End If
                Next
            Next

            ' Scratch buffer shared by all frames of this pass; each packet copies its 14 bytes,
            ' so later writes to senddata do not change queued frames. Byte 0 is the node number;
            ' byte 1 selects the group: 0 for digital 1 to 16, 9 for digital 17 to 32, and 1 to 8
            ' for analog blocks.
            Dim senddata(13) As Byte


            For Each xknoten As CANKnoten In myCANKnoten
                senddata(0) = xknoten.Knoten
                Dim xFound As Boolean


                ' digital pdo 1-16
                xFound = False
                Dim xDigitalSend1 As Integer = 0
                ' Bit idx is set when slot idx holds 1: with slots 0 and 9 set the sum is 1 + 512
                ' = 513, sent as byte 2 = 1 and byte 3 = 2, low byte first. The frame is built
                ' only if a slot in the group was marked this pass, but it always carries all 16
                ' current states.
                For idx As Integer = 0 To 15
                    If xknoten.digitalSet(idx) Then xFound = True
                    If xknoten.digital(idx) = 1 Then
                        xDigitalSend1 += CInt(2 ^ idx)
                    End If
                Next
                If xFound Then

                    senddata(1) = 0
                    senddata(2) = CByte(xDigitalSend1 And &HFF)
                    senddata(3) = CByte((xDigitalSend1 And &HFF00&) >> 8)
                    senddata(4) = 0
                    senddata(5) = 0
                    senddata(6) = 0
                    senddata(7) = 0
                    senddata(8) = 0
                    senddata(9) = 0
                    senddata(10) = 0
                    senddata(11) = 0
                    senddata(12) = 0
                    senddata(13) = 0
                    Dim packet As New clsUDPData2Send
                    For index As Integer = 0 To 13
                        packet.data(index) = senddata(index)
                    Next
                    packet.ipadresse = xknoten.ipadresse

                    ' The queue is normally created at load; this adds it if it is missing. The
                    ' later Enqueue calls for the same IP rely on it existing.
                    If Not myUDPData2Send.ContainsKey(xknoten.ipadresse) Then
                        Dim xVorhanden As Boolean
                        xVorhanden = myUDPData2Send.TryAdd(xknoten.ipadresse, New Concurrent.ConcurrentQueue(Of clsUDPData2Send))
                        If Not xVorhanden Then
                            If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPWRITE Then LogInfo(String.Format("{0} problem creating entry in UDPData2Send Dictionary", Me.SystemName))
                        End If
                    End If
                    myUDPData2Send(xknoten.ipadresse).Enqueue(packet)
                    If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPWRITE Then LogInfo(String.Format("{0} enqueued d1 - {1}", Me.SystemName, xknoten.ipadresse))
                    ' The send time is recorded at enqueue, not when the datagram actually leaves,
                    ' and the resend check counts from here.
                    xknoten.lastDigitalSent = Date.Now

                End If
                xFound = False
                Dim xDigitalSend2 As Integer = 0
                For idx As Integer = 0 To 15
                    If xknoten.digitalSet(idx + 16) Then xFound = True
                    If xknoten.digital(idx + 16) = 1 Then
                        xDigitalSend2 += CInt(2 ^ idx)
                    End If
                Next
                If xFound Then

                    senddata(1) = 9
                    senddata(2) = CByte(xDigitalSend2 And &HFF)
                    senddata(3) = CByte((xDigitalSend2 And &HFF00&) >> 8)
                    senddata(4) = 0
                    senddata(5) = 0
                    senddata(6) = 0
                    senddata(7) = 0
                    senddata(8) = 0
                    senddata(9) = 0
                    senddata(10) = 0
                    senddata(11) = 0
                    senddata(12) = 0
                    senddata(13) = 0
                    Dim packet As New clsUDPData2Send
                    For index As Integer = 0 To 13
                        packet.data(index) = senddata(index)
                    Next
                    packet.ipadresse = xknoten.ipadresse

                    myUDPData2Send(xknoten.ipadresse).Enqueue(packet)
                    If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPWRITE Then LogInfo(String.Format("{0} enqueued d2 - {1}", Me.SystemName, xknoten.ipadresse))
                    xknoten.lastDigitalSent2 = Date.Now
                End If

                'analog
                For idxb As Integer = 1 To 8 '1-32
                    Dim isAnyAnalogset As Boolean = False
                    For idx As Integer = 0 To 3 '1-4
                        If xknoten.analogSet((idxb - 1) * 4 + idx) Then isAnyAnalogset = True
                        ' Each slot goes out as a 16-bit little-endian value at bytes 2+2*idx and
                        ' 3+2*idx, and bits above 16 are dropped. Example: -5 gives low byte 251
                        ' and high byte 255 (0xFFFB).
                        senddata((idx + 1) * 2) = CByte(xknoten.analog(((idxb - 1) * 4) + idx) And &HFF)
                        senddata((idx + 1) * 2 + 1) = CByte((xknoten.analog(((idxb - 1) * 4) + idx) And &HFF00&) >> 8)
                    Next
                    If isAnyAnalogset Then
                        senddata(1) = CByte(idxb)
                        senddata(10) = 0
                        senddata(11) = 0
                        senddata(12) = 0
                        senddata(13) = 0

                        Dim packet As New clsUDPData2Send
                        For index As Integer = 0 To 13
                            packet.data(index) = senddata(index)
                        Next
                        packet.ipadresse = xknoten.ipadresse
                        myUDPData2Send(xknoten.ipadresse).Enqueue(packet)
                        If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPWRITE Then LogInfo(String.Format("{0} enqueued a{1} - {2}", Me.SystemName, idxb, xknoten.ipadresse))
                        xknoten.lastBlockSent(idxb) = Date.Now
                    End If
                Next
            Next
            ' The guard is released only here and in the catch, so it stays set for the whole
            ' pass.
            xSkipOnBusy = False
        Catch ex As Exception
            LogError(ex)
            xSkipOnBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' These wrappers route this module's log entries through the base class push helpers, always
    ''' passing False as the second argument.
    ''' </summary>
    Private Sub LogInfo(info As String)
        LogInfoAndPush(info, False)
    End Sub

    Private Sub LogError(ex As Exception)
        LogErrorAndPush(ex, False)
    End Sub

    ''' <summary>
    ''' Runs the synchronous load on the thread pool and always reports success, because CopiedLoad
    ''' catches and logs its own exceptions.
    ''' </summary>
    Public Overrides Async Function LoadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedLoad)
        Return SiMonModuleResult.success
    End Function

    ''' <summary>
    ''' Runs the unload on the thread pool and reports success on the same terms as the load.
    ''' </summary>
    Public Overrides Async Function UnloadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedUnLoad)
        Return SiMonModuleResult.success
    End Function

    ''' <summary>
    ''' Value type that pairs a frame payload with its target IP string.
    ''' </summary>
    Public Structure UDPWrite_doWork_Data
        Public _data() As Byte
        Public _targetIP As String
    End Structure
End Class
