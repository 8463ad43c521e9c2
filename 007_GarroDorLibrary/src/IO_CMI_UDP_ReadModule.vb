' Receives UDP datagrams on a configured port, decodes 14-byte packets into digital bits or signed
' 16-bit analog values, and writes the values of matching configured data points to the database
' through the host cache. Loading reloads the data-point configuration and binds the UdpClient. If
' the module is enabled, loading also starts ListenAsync on the thread pool and a BackgroundWorker
' running UDPRead_doWork. ListenAsync queues each datagram with its sender address in a concurrent
' queue, and UDPRead_doWork drains that queue and passes each entry to UDPRead_DataReceive.
' Unloading clears isWorking, cancels the token, waits a bounded time for the listener and then
' disposes the client.
Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Tasks
Imports SiMon_Classes

Partial Public Class IO_CMI_UDP_ReadModule
    Inherits SiMonModuleBase

    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.CMI_UDP_Read
    Public Overrides Property InitOrderNumber As Long = 9
    Public Overrides Property ShutDownOrderNumber As Long = 7
    ''' <summary>
    ''' Prefix put in front of every log message written by this module.
    ''' </summary>
    Public Overrides Property SystemName As String = "[CMI UDP-Read]"

    ''' <summary>
    ''' Created only when no client exists. Unloading disposes it and sets it to Nothing, so the
    ''' next load binds a new socket to the configured port.
    ''' </summary>
    Dim myUDPReceiver As UdpClient
    ''' <summary>
    ''' Shared between the load/unload path and the worker thread. It is set True only when the
    ''' module is enabled; UDPRead_doWork loops while it is True, and unloading clears it to end
    ''' that loop.
    ''' </summary>
    Dim isWorking As Boolean = False
    ''' <summary>
    ''' Hand-off between ListenAsync, which enqueues, and UDPRead_doWork, which dequeues, on
    ''' different threads. A new empty queue is assigned on each load.
    ''' </summary>
    Dim empfangList As System.Collections.Concurrent.ConcurrentQueue(Of UDPRead_doWork_Data)

    ''' <summary>
    ''' Worker whose DoWork handler is UDPRead_doWork. It is attached in CopiedLoad and detached on
    ''' unload.
    ''' </summary>
    Dim CMI_UDP_Read_BackGroundWorker As BackgroundWorker

    Dim _System As String = "CMIUDPRead"

    ' Fields for the listener lifecycle
    ''' <summary>
    ''' The central kill-switch controlling the background network task lifecycle.
    ''' </summary>
    Private currentCancellationTokenSource As CancellationTokenSource

    ''' <summary>
    ''' Extracted token used by the listening task.
    ''' </summary>
    Private currentCancellationToken As CancellationToken

    ''' <summary>
    ''' The asynchronous packet listening task running on the ThreadPool loop.
    ''' </summary>
    Private currentListenTask As Task

    Public Sub New(cacheinstance As SiMon_Classes.clsCacheBase)
        MyBase.New(cacheinstance)
    End Sub


    ''' <summary>
    ''' Order matters: the token source is created before the listener task so the task gets a live
    ''' token, and the configuration is read before listening starts so the first packet already
    ''' finds its data points. Any exception is logged here and not rethrown, so LoadModuleAsync
    ''' still reports success.
    ''' </summary>
    Private Sub CopiedLoad()
        Try

            Dim cache = HostCacheInstance

            LogInfoForHostStartUpAndPush($"{SystemName} init")

            ' INITIALIZE CANCELLATION SOURCES ON LOAD
            currentCancellationTokenSource = New CancellationTokenSource()
            ' Kept in a field because ListenAsync passes this field, not its parameter, to
            ' ReceiveAsync.
            currentCancellationToken = currentCancellationTokenSource.Token

            CMI_UDP_Read_BackGroundWorker = New BackgroundWorker()
            ' Binding to a port that is already in use throws; the catch below logs that and the
            ' rest of the load is skipped.
            If IsNothing(myUDPReceiver) Then
                myUDPReceiver = New UdpClient(cache.ConfigUDPCMIRead_port)
            End If

            empfangList = New System.Collections.Concurrent.ConcurrentQueue(Of UDPRead_doWork_Data)

            ' Setzen aller Geräte-Datenpunkte auf ungültig, damit nach einem Programmstart zunächst immer ein Wert erfasst wird.
            readConfigUDPCMIREADfromDB()

            ' Logs the count only when at least one valid data point was loaded.
            If cache.ConfigUDPCMIRead_Collect.Count > 0 Then LogInfoForHostStartUpAndPush($"{SystemName} Count Datapoints: {cache.ConfigUDPCMIRead_Collect.Count}")

            ' Hier wird der Event Listener des Background Workers initialisiert und zugewiesen.
            ' Der Background Worker wird benötigt um die UDP Daten aus dem Buffer zu holen
            ' um somit UDP Nachrichten auch ohne Wartezeit hintereinander abzuarbeiten.

            AddHandler CMI_UDP_Read_BackGroundWorker.DoWork, AddressOf UDPRead_doWork

            ' With ConfigUDPCMIRead_aktiv other than 1, the configuration is loaded but no
            ' listener or worker runs, so nothing is received.
            If cache.ConfigUDPCMIRead_aktiv = 1 Then
                ' Must be True before RunWorkerAsync, otherwise the worker's outer loop ends at
                ' once.
                isWorking = True

                ' Start listening to UDPClient incoming events

                ' Launch the asynchronous ReceiveAsync listener on the ThreadPool.

                currentListenTask = Task.Run(Function() ListenAsync(currentCancellationToken), currentCancellationToken)

                ' Starte BackgroundWorker
                CMI_UDP_Read_BackGroundWorker.RunWorkerAsync()

                If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPREAD Then LogInfoForHostStartUpAndPush($"{SystemName} Thread started")
            End If

            LogInfoForHostStartUpAndPush($"{SystemName} init done")
        Catch ex As Exception
            LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Polling consumer: drains every queued datagram, then sleeps and checks again. Testing
    ''' isWorking inside the inner loop lets an unload stop processing partway through a backlog.
    ''' </summary>
    Public Sub UDPRead_doWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Try
            While isWorking
                ' Wenn Datenempfangen wurden, werden die in der Empfangsliste
                ' vorhandenen Daten hier ausgewertet.
                While empfangList.Count > 0
                    Dim empfang As New UDPRead_doWork_Data
                    If empfangList.TryDequeue(empfang) Then
                        If Not IsNothing(empfang) Then
                            UDPRead_DataReceive(empfang._data, empfang._senderIP)
                        End If
                    End If

                    If Not isWorking Then
                        LogInfo($"{SystemName} EXIT While isWorking=False")
                        Exit While
                    End If
                End While

                ' Pause so the outer loop does not spin while the queue is empty. A new datagram
                ' can therefore wait up to about 50 ms before it is handled.
                Thread.Sleep(50)

            End While
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Bereitet die via UDP empfangenen Nachrichten auf, wandelt diese in Pseudo-physikalische Werte um. Der Dekrementierungswert und Faktor 
    ''' wird danach als Kalibrierungsanpassung angewendet.
    ''' </summary>
    ''' <param name="_data"></param>
    ''' <param name="_senderIP"></param>
    ''' <remarks></remarks>
    Public Sub UDPRead_DataReceive(ByVal _data() As Byte, ByVal _senderIP As String)

        ' Only 14-byte datagrams are decoded. Byte 0 is the node number and byte 1 the command: 0
        ' fills digital slots 0–15, 9 fills digital slots 16–31, and 1..8 each fill four analog
        ' slots. The decoded node is then checked against every configured data point, and more
        ' than one entry may match the same packet.
        Try
            Dim cache = HostCacheInstance

            ' Hier der Umbau von Bytes auf Analogwerte wie in VB
            If _data.Length = 14 Then
                Dim UDPcmd As Integer = -1
                'CMI-Umwandlung
                Dim cmiKnoten As New CANKnoten

                ' Compared later with each configuration entry's knoten.
                cmiKnoten.Knoten = _data(0)
                UDPcmd = _data(1)      '0=Digital Ausgänge, 1..8=analoge Messwerter1..r8,9=digitale messwerte

                If UDPcmd = 0 Then
                    ' Digitale Ausgänge
                    If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPREAD Then LogInfo($"{SystemName} {DateAndTime.Now.ToString}-{_senderIP}:orgDigital:/{_data(0)}{_data(1)}/{_data(2)}/{_data(3)}")

                    ' Little-endian word: byte 2 is the low byte and byte 3 the high byte. For
                    ' example, bytes 2=5 and 3=1 give 261, which sets bits 0, 2 and 8.
                    Dim digitalWord As Integer = _data(3) * 256 + _data(2)

                    ' Tests bit i with the mask 2^i. digitalSet marks the slots this packet
                    ' filled, so the matching step below only uses those slots.
                    For i As Integer = 0 To 15
                        cmiKnoten.digitalSet(i) = True
                        If (digitalWord And CInt(2 ^ i)) = 2 ^ i Then
                            cmiKnoten.digital(i) = 1S
                        Else
                            cmiKnoten.digital(i) = 0S
                        End If
                    Next
                ElseIf UDPcmd = 9 Then
                    ' Digitale Eingänge

                    If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPREAD Then LogInfo($"{SystemName} {DateAndTime.Now.ToString}-{_senderIP}:orgDigital:/{_data(0)}{_data(1)}/{_data(2)}/{_data(3)}")
                    Dim digitalWord As Integer = _data(3) * 256 + _data(2)

                    For i As Integer = 0 To 15
                        ' Offset 16 keeps inputs in slots 16–31, so they never overwrite the
                        ' outputs held in slots 0–15.
                        cmiKnoten.digitalSet(16 + i) = True
                        If (digitalWord And CInt(2 ^ i)) = 2 ^ i Then
                            cmiKnoten.digital(16 + i) = 1S
                        Else
                            cmiKnoten.digital(16 + i) = 0S
                        End If
                    Next
                ElseIf UDPcmd >= 1 AndAlso UDPcmd <= 8 Then
                    Dim index As Integer = 0
                    ' Maps each command to its own block of four slots: command 1 gives slots 0–3,
                    ' command 3 gives slots 8–11 and command 8 gives slots 28–31.
                    index = (UDPcmd - 1) * 4                                 'UDPcmd von 1..8 gesetzt

                    ' Analoge Eingänge
                    cmiKnoten.analogSet(index) = True
                    ' Bytes 2..9 form four low-byte-first pairs, and PutSign turns each pair into
                    ' a signed value. For example, bytes 2=254 and 3=255 give 65534, which becomes
                    ' -2. Bytes 10..13 are not read.
                    cmiKnoten.analog(index) = PutSign(_data(3) * 256 + _data(2))

                    cmiKnoten.analogSet(index + 1) = True
                    cmiKnoten.analog(index + 1) = PutSign(_data(5) * 256 + _data(4))

                    cmiKnoten.analogSet(index + 2) = True
                    cmiKnoten.analog(index + 2) = PutSign(_data(7) * 256 + _data(6))

                    cmiKnoten.analogSet(index + 3) = True
                    cmiKnoten.analog(index + 3) = PutSign(_data(9) * 256 + _data(8))
                End If

                If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPREAD Then LogInfo($"{SystemName} {DateAndTime.Now.ToString}-{_senderIP}:{cmiKnoten.valueString}")

                ' Test ob einer der eingehenden Knoten im Datensatz ConfigUDPCMI vorkommt
                For Each myConfUDP In cache.ConfigUDPCMIRead_Collect
                    ' An entry matches when its node equals byte 0 and its address equals the
                    ' sender's address or is the wildcard "*".
                    If myConfUDP.knoten = cmiKnoten.Knoten AndAlso (myConfUDP.ipadresse = _senderIP OrElse myConfUDP.ipadresse = "*") Then

                        ' For analog points, pdo is 1-based, so pdo-1 is the analog slot index.
                        ' Only packets that filled that slot are used.
                        If myConfUDP.analogdigital = clsConfigUDPCMI.CMIvalueType.analog Then
                            ' Analogwerte verarbeiten
                            If cmiKnoten.analogSet(myConfUDP.pdo - 1) = True Then

                                ' The write happens only if neither the change check nor the
                                ' minimum-interval check clears go.
                                Dim go As Boolean = True

                                ' The factor is applied only for the numeric type; integer and
                                ' bool points store the raw signed value.
                                Dim faktor As Double = myConfUDP.Faktor
                                Dim datum As DateTime = DateAndTime.Now

                                If myConfUDP.DataKonfig.onlyOnChange = 1 Then
                                    'Nur bei einer Wertänderung schreiben.

                                    Select Case myConfUDP.DataKonfig.valuetyp
                                        Case clsDataKonfig.DataKonfigTyp._Integer
                                            ' Example: last value 100, new value 103,
                                            ' onlyOnChangeLevel 5. The difference 3 is below 5, so
                                            ' nothing is written.
                                            If Math.Abs(myConfUDP.DataKonfig.lastvalueint(True) - cmiKnoten.analog(myConfUDP.pdo - 1)) < myConfUDP.DataKonfig.onlyOnChangeLevel Then go = False
                                        Case clsDataKonfig.DataKonfigTyp._Bool
                                            If myConfUDP.DataKonfig.lastvaluebool(True) = cmiKnoten.analog(myConfUDP.pdo - 1) Then go = False
                                        Case clsDataKonfig.DataKonfigTyp._Numeric
                                            ' Compares the scaled value. Example: faktor 0.1 and
                                            ' raw 215 give 21.5; with a last value of 21.4 and a
                                            ' level of 0.5, the difference 0.1 is too small and
                                            ' the value is skipped.
                                            If Math.Abs(myConfUDP.DataKonfig.lastvaluenumeric(True) - (cmiKnoten.analog(myConfUDP.pdo - 1) * faktor)) < myConfUDP.DataKonfig.onlyOnChangeLevel Then go = False
                                        Case clsDataKonfig.DataKonfigTyp._Numeric
                                    End Select
                                End If

                                ' Rate limit: at least time2change seconds must have passed since
                                ' lastvalueupdate. Example: time2change 60 with the last write 30
                                ' s ago means skip. A value of 0 disables this check.
                                If go AndAlso myConfUDP.DataKonfig.time2change > 0 Then
                                    If Math.Abs(PortingFromFramework.DateDiff(PortingFromFramework.DateInterval.Second, datum, myConfUDP.DataKonfig.lastvalueupdate(True))) < myConfUDP.DataKonfig.time2change Then go = False
                                End If

                                If go Then
                                    'Nur eintragen wenn time2change abgelaufen
                                    Select Case myConfUDP.DataKonfig.valuetyp

                                        Case clsDataKonfig.DataKonfigTyp._Integer
                                            ' Type codes 1/2/3 select the integer, bool or numeric
                                            ' argument position. The last value and timestamp are
                                            ' updated only when the write returns 0, so the change
                                            ' check compares against the last successful write.
                                            If cache.xNetDB.schreibeDataWert2DB(myConfUDP.DataKonfig.ID, 1, datum, cmiKnoten.analog(myConfUDP.pdo - 1), 0, 0, "") = 0 Then
                                                If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPREAD Then LogInfo($"{SystemName} schreibeDB-Int:" & myConfUDP.refSName & "," & cmiKnoten.analog(myConfUDP.pdo - 1).ToString)
                                                myConfUDP.DataKonfig.lastvalueupdate(True) = datum
                                                myConfUDP.DataKonfig.lastvalueint(True) = cmiKnoten.analog(myConfUDP.pdo - 1)
                                            End If
                                        Case clsDataKonfig.DataKonfigTyp._Bool
                                            If cache.xNetDB.schreibeDataWert2DB(myConfUDP.DataKonfig.ID, 2, datum, 0, cmiKnoten.analog(myConfUDP.pdo - 1), 0, "") = 0 Then
                                                If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPREAD Then LogInfo($"{SystemName} schreibeDB-Bool:" & myConfUDP.refSName & "," & cmiKnoten.analog(myConfUDP.pdo - 1).ToString)
                                                myConfUDP.DataKonfig.lastvalueupdate(True) = datum
                                                myConfUDP.DataKonfig.lastvaluebool(True) = cmiKnoten.analog(myConfUDP.pdo - 1)
                                            End If
                                        Case clsDataKonfig.DataKonfigTyp._Numeric
                                            ' The numeric value is stored after scaling, and the
                                            ' same scaled value becomes lastvaluenumeric for the
                                            ' next change comparison.
                                            If cache.xNetDB.schreibeDataWert2DB(myConfUDP.DataKonfig.ID, 3, datum, 0, 0, cmiKnoten.analog(myConfUDP.pdo - 1) * faktor, "") = 0 Then
                                                If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPREAD Then LogInfo($"{SystemName} schreibeDB-Numeric:" & myConfUDP.refSName & "," & (cmiKnoten.analog(myConfUDP.pdo - 1) * faktor).ToString)
                                                myConfUDP.DataKonfig.lastvalueupdate(True) = datum
                                                myConfUDP.DataKonfig.lastvaluenumeric(True) = cmiKnoten.analog(myConfUDP.pdo - 1) * faktor
                                            End If
                                        Case clsDataKonfig.DataKonfigTyp._Numeric
                                    End Select

                                End If
                            End If
                        Else
                            ' Digitalwerte verarbeiten
                            For i As Integer = 0 To 31
                                ' Finds the slot whose 1-based pdo equals i+1: pdo 1–16 are
                                ' outputs (command 0) and pdo 17–32 are inputs (command 9).
                                ' Because digitalSet is required, an output packet never writes an
                                ' input data point.
                                If cmiKnoten.digitalSet(i) = True AndAlso myConfUDP.pdo = i + 1 Then

                                    Dim go As Boolean = True
                                    Dim datum As DateTime = DateAndTime.Now

                                    If myConfUDP.DataKonfig.onlyOnChange = 1 Then

                                        Select Case myConfUDP.DataKonfig.valuetyp
                                            Case clsDataKonfig.DataKonfigTyp._Integer
                                                If myConfUDP.DataKonfig.lastvalueint(True) = cmiKnoten.digital(i) Then go = False
                                            Case clsDataKonfig.DataKonfigTyp._Bool
                                                If myConfUDP.DataKonfig.lastvaluebool(True) = cmiKnoten.digital(i) Then go = False
                                            Case clsDataKonfig.DataKonfigTyp._Numeric
                                                If myConfUDP.DataKonfig.lastvaluenumeric(True) = cmiKnoten.digital(i) Then go = False
                                            Case clsDataKonfig.DataKonfigTyp._Numeric
                                        End Select
                                    End If

                                    ' Same minimum-interval rule as for analog points.
                                    If go AndAlso myConfUDP.DataKonfig.time2change > 0 Then
                                        If Math.Abs(PortingFromFramework.DateDiff(PortingFromFramework.DateInterval.Second, datum, myConfUDP.DataKonfig.lastvalueupdate(True))) < myConfUDP.DataKonfig.time2change Then go = False
                                    End If

                                    If go Then
                                        'Nur eintragen wenn time2change abgelaufen
                                        Select Case myConfUDP.DataKonfig.valuetyp
                                            Case clsDataKonfig.DataKonfigTyp._Integer
                                                ' Uses the same type codes and argument positions as
                                                ' the analog branch, with the 0/1 bit as the value.
                                                cache.xNetDB.schreibeDataWert2DB(myConfUDP.DataKonfig.ID, 1, datum, cmiKnoten.digital(i), 0, 0, "")
                                            Case clsDataKonfig.DataKonfigTyp._Bool
                                                cache.xNetDB.schreibeDataWert2DB(myConfUDP.DataKonfig.ID, 2, datum, 0, cmiKnoten.digital(i), 0, "")
                                            Case clsDataKonfig.DataKonfigTyp._Numeric
                                                cache.xNetDB.schreibeDataWert2DB(myConfUDP.DataKonfig.ID, 3, datum, 0, 0, cmiKnoten.digital(i), "")
                                            Case clsDataKonfig.DataKonfigTyp._Numeric
                                        End Select
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next        'Aus der Schleife for config.cmi.count
            Else
                ' Datagrams of any other length are dropped; they are logged only when debug
                ' logging is on.
                If HostSettings.DebugTA OrElse HostSettings.DebugTAUDPREAD Then LogInfo($"{SystemName} {DateAndTime.Now.ToString}:Datensatz mit NICHT 14 Bytes empfangen")
            End If

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the cached data-point list from the database. The list is cleared first, so a
    ''' Nothing result or an exception leaves it empty or only partly filled.
    ''' </summary>
    Private Sub readConfigUDPCMIREADfromDB()
        Try
            Dim cache = HostCacheInstance
            ' Bisherige Datenpunkkte auf initialisieren stellen
            cache.ConfigUDPCMIRead_Collect.Clear()
            Dim myCollect = cache.xNetDB.readConfigUDPCMIREADfromDB()
            If myCollect Is Nothing Then Exit Sub

            For Each conf In myCollect
                ' Entries without a DataKonfig are left out because UDPRead_DataReceive reads
                ' DataKonfig for every matched entry.
                If IsNothing(conf.DataKonfig) Then
                    LogError(New Exception($"{SystemName} init: ungültige DataKonfig " & conf.refSName))
                Else
                    cache.ConfigUDPCMIRead_Collect.Add(conf)
                End If
            Next
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Vorzeichenumwandlung
    ''' </summary>
    ''' <param name="number"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function PutSign(ByVal number As UInteger) As Int16
        ' Two's-complement conversion of a 16-bit word: 65535 becomes -1, 32768 becomes -32768,
        ' and 32767 stays 32767.
        If number >= 32768 Then
            Return CShort((65536 - number) * -1)
        Else
            Return number
        End If
    End Function

    ''' <summary>
    ''' Thin wrappers that route this module's messages and errors through the base class's
    ''' log-and-push methods.
    ''' </summary>
    Private Sub LogInfo(ByVal info As String)
        LogInfoAndPush(info)
    End Sub

    Private Sub LogError(ByVal ex As Exception)
        LogErrorAndPush(ex)
    End Sub

    ''' <summary>
    ''' Runs CopiedLoad on the thread pool. It returns success in every case, because CopiedLoad
    ''' catches and logs its own errors.
    ''' </summary>
    Public Overrides Async Function LoadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedLoad)
        Return SiMonModuleResult.success
    End Function

    ''' <summary>
    ''' Task.Run awaits the task returned by CopiedUnLoadAsync, which runs with its default 5-second
    ''' wait.
    ''' </summary>
    Public Overrides Async Function UnloadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedUnLoadAsync)
        Return SiMonModuleResult.success
    End Function

    ''' <summary>
    ''' Order: stop the worker, cancel the listener, wait for it, then dispose the client.
    ''' Cancelling makes ReceiveAsync throw, and ListenAsync logs that and closes the client itself.
    ''' If the wait runs out, WaitAsync throws TimeoutException, which the catch logs.
    ''' </summary>
    Private Overloads Async Function CopiedUnLoadAsync(Optional cnclToken As CancellationToken = Nothing, Optional waitTimeoutInSeconds As Integer = 5) As Task
        Try
            LogInfo($"{SystemName} Unloading...")

            ' Stop the processing activities immediately
            isWorking = False
            ' Detaching the handler does not stop a worker that is already running; clearing
            ' isWorking above does that.
            If CMI_UDP_Read_BackGroundWorker IsNot Nothing Then RemoveHandler CMI_UDP_Read_BackGroundWorker.DoWork, AddressOf UDPRead_doWork

            ' Tell the background ThreadPool listening loop to exit
            If currentCancellationTokenSource IsNot Nothing Then
                currentCancellationTokenSource.Cancel()
            End If

            ' Wait for the task executions to fully complete their framework exit
            If currentListenTask IsNot Nothing AndAlso Not currentListenTask.IsCompleted Then
                ' Bounded wait: waitTimeoutInSeconds, or cnclToken if it is signalled first.
                Await currentListenTask.WaitAsync(New TimeSpan(0, 0, waitTimeoutInSeconds), cnclToken)
            End If

            ' Close and clean up the UDP client
            myUDPReceiver?.Dispose()
            ' Cleared so the next CopiedLoad creates and binds a new client.
            myUDPReceiver = Nothing

            LogInfo($"{SystemName} Unloaded")
        Catch ex As Exception
            LogError(ex)
        End Try
    End Function

    ''' <summary>
    ''' One queued datagram: its payload and the sender's address as text.
    ''' </summary>
    Public Structure UDPRead_doWork_Data
        Public _data() As Byte
        Public _senderIP As String
    End Structure

    ''' <summary>
    ''' Producer loop: awaits each datagram and queues it until the token is cancelled. Cancellation
    ''' ends ReceiveAsync with an exception, which is logged, and the client is then closed.
    ''' </summary>
    Public Async Function ListenAsync(cnclToken As CancellationToken) As Task
        Try
            Dim result As UdpReceiveResult
            Dim dataread As UDPRead_doWork_Data

            While Not cnclToken.IsCancellationRequested

                ' 1. ASYNCHRONOUS NON-BLOCKING AWAIT
                ' Yields safely, pausing execution at zero cost without hijacking ThreadPool slots.
                result = Await myUDPReceiver.ReceiveAsync(currentCancellationToken)

                dataread = New UDPRead_doWork_Data
                dataread._data = result.Buffer
                ' Only the address is kept, without the port, because configuration entries match
                ' on ipadresse.
                dataread._senderIP = result.RemoteEndPoint.Address.ToString

                'den empfang an Empfangsliste anfügen
                ' Push into the thread-safe queue buffer
                empfangList.Enqueue(dataread)

            End While

        Catch ex As Exception
            ' This block captures clean closure signals
            LogError(ex)
        End Try

        ' Close the client once the loop has ended
        myUDPReceiver.Close()
    End Function

End Class
