' Drains a shared Dataflow BufferBlock of database write requests on a background consumer task
' and writes them to the config and history databases over two connections owned by this module.
' Loading builds the execution settings, creates the connections, starts BasicConsumer and
' subscribes to a data point's ValueChanged event. Unloading reverses this: it cancels and awaits
' the consumer before disposing the connections. Each round waits, then ConsumeData takes
' everything queued and either writes it item by item or lets GroupData reduce it per data point
' and requeue the leftovers. A one-slot semaphore keeps the timed loop and the event-triggered
' drain from running at once.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Threading.Tasks.Dataflow
Imports CommunityToolkit.Mvvm.ComponentModel
Imports SiMon_Classes
Imports SiMon_Classes.PortingFromFramework

Public Class DBStackModule
    Inherits SiMonModuleBase

    ''' <summary>
    ''' Supplies the shared BufferBlock that producers post to, and the cancellation source that is
    ''' cancelled at the end of unloading.
    ''' </summary>
    Private ReadOnly _DbStackCache As SIMON.IDBStackCache

    Public Sub New(ByVal cacheinstance As clsCacheBase, ByVal dbStackCache As SIMON.IDBStackCache)
        MyBase.New(cacheinstance)
        Me._DbStackCache = dbStackCache
    End Sub

#Region "properties"
    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.DBStack
    Public Overrides Property InitOrderNumber As Long = 2
    Public Overrides Property SystemName As String = "[DBSTACK]"
#End Region

    Private Sub CopiedLoad()
        Try
            Dim xCache As clsCache = Me.HostCacheInstance
            ' Settings and connections are set before the consumer task starts, because
            ' BasicConsumer reads ConsumerExecInfo and every write uses both connections.
            Me.ConsumerCancellationSource = New CancellationTokenSource()
            ' GroupDelayMS and ConsumeLoopDelayMS both take dbstack_ConsumeLoopDelayMS, so the
            ' wait per round is the same whether grouping is on or off.
            Me.ConsumerExecInfo = New strctDBStackExecutionInfo() With {
                .GroupData = xCache.dbstack_GroupData,
                .GroupDelayMS = xCache.dbstack_ConsumeLoopDelayMS,
                .ConsumeLoopDelayMS = xCache.dbstack_ConsumeLoopDelayMS,
                .WaitingForCancelDelayMS = xCache.dbstack_WaitingForCancelDelayMS,
                .UseExecuteBlocks = xCache.dbstack_UseExecuteBlocks
            }
            Me.stackConnectionHistory = xCache.xNetDB.GetNewConnection(DBConnectionType.History, True, "")
            Me.stackConnectionConfig = xCache.xNetDB.GetNewConnection(DBConnectionType.Config, True, "")
            Me.ConsumerTask = Task.Run(Function() BasicConsumer(Me.ConsumerCancellationSource.Token, Me.ConsumerExecInfo), Me.ConsumerCancellationSource.Token)
            ' Subscribed last, after the cancellation source and ConsumerExecInfo exist, since the
            ' handler dereferences both.
            AddHandler xCache.xNetDKDBStackExecute.ValueChanged, AddressOf Me.xNetDKDBStackExecute_ValueChanged
        Catch ex As Exception
            ' Any failure skips the remaining steps, yet LoadModuleAsync still reports success
            ' because the exception ends here.
            modLogWrapperHost.LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub
    Public Overrides Async Function LoadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        ' CopiedLoad handles its own exceptions, so success is returned even if loading stopped
        ' part way.
        Await Task.Run(AddressOf Me.CopiedLoad)
        Return SiMonModuleResult.success
    End Function

    Public Overrides Async Function UnloadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        ' CopiedUnLoadAsync logs its own exceptions, so success is returned even if unloading
        ' stopped early.
        Await Task.Run(AddressOf Me.CopiedUnLoadAsync)
        Return SiMonModuleResult.success
    End Function

    Private Async Function CopiedUnLoadAsync() As Task
        Dim xCache As clsCache
        Try
            xCache = Me.HostCacheInstance
            Me.LogInfo($"{Me.SystemName} unloading...")
            ' Unsubscribed first so no event-triggered drain starts while the consumer is being
            ' stopped.
            RemoveHandler xCache.xNetDKDBStackExecute.ValueChanged, AddressOf Me.xNetDKDBStackExecute_ValueChanged
            Me.ConsumerCancellationSource?.Cancel()
            ' Waits at most one minute; if the consumer is still running, WaitAsync throws a
            ' TimeoutException, the catch below logs it, and the stack cancellation and disposals
            ' are skipped.
            Await Me.ConsumerTask.WaitAsync(New TimeSpan(0, 1, 0))
            'Consumer wurde beendet, jetzt können die Items im Stack komplett abgearbeitet werden
            Me._DbStackCache.DBStackCancellationTokenSource.Cancel()
            ' The fields are disposed directly, because reading the properties would first try to
            ' reopen a connection that is not open.
            Me._stackConnectionHistory?.Dispose()
            Me._stackConnectionConfig?.Dispose()

        Catch ex As Exception
            Me.LogError(ex)
        End Try
    End Function

    ''' <summary>
    ''' GroupData moves the items to write now into lstWriteValues and leaves in DataList the items
    ''' to write in a later round. Those leftovers are posted back to the shared block, then the
    ''' execute delegate writes lstWriteValues. A Nothing delegate, as the event handler passes
    ''' before BasicConsumer has set one, means the grouped items are not written.
    ''' </summary>
    Private Sub ConsumeGroupData(ByVal DataList As IList(Of SIMON.DbDkWriteArgs), ByVal myExecuteFunction As DelGroupExecute, ByVal WriteHistory As Boolean)
        Dim xCache As clsCache = Me.HostCacheInstance
        Dim DBStack As BufferBlock(Of SIMON.DbDkWriteArgs) = Me._DbStackCache.DBStack

        Dim lstWriteValues As New List(Of SIMON.DbDkWriteArgs)

        ' Taken before GroupData changes DataList, so the debug line can compare the received and
        ' final execution counts.
        Dim originalCount As New DebugDBStackDataInfo(DataList)

        GroupData(DataList, lstWriteValues, WriteHistory)

        If DataList.Count > 0 Then If HostSettings.DebugDBStack Then Me.LogInfo($"{Me.SystemName} Number of DataPoints to process:{lstWriteValues.Count}, requeue datapoints:{DataList.Count}")

        ' Requeued items go to the back of the shared block, behind anything producers posted
        ' meanwhile.
        For Each item As SIMON.DbDkWriteArgs In DataList
            DBStack.Post(item)
        Next

        Dim finalCount As New DebugDBStackDataInfo(lstWriteValues)

        If HostSettings.DebugDBStack Then Me.LogInfo($"{Me.SystemName}<{DateTime.Now:HH:mm:ss.fff}>:DataExecutesReceived:{originalCount.ExecutionCount} FinalDataExecutes:{finalCount.ExecutionCount}")
        If myExecuteFunction IsNot Nothing Then myExecuteFunction(lstWriteValues)

        If HostSettings.DebugDBStack Then Me.LogInfo($"{Me.SystemName}<{DateTime.Now:HH:mm:ss.fff}>:Execution done")

    End Sub
    ''' <summary>
    ''' Used when grouping is off: every received item is written in order over the module's two
    ''' connections, with no merging or dropping.
    ''' </summary>
    Private Sub ConsumeSingleData(ByVal DataList As IList(Of SIMON.DbDkWriteArgs))
        Dim clock As New Stopwatch
        Dim xCache As clsCache = Me.HostCacheInstance
        Try
            If HostSettings.DebugDBStack Then
                'Die Elemente, die in die DB gesichert werden sollen
                Me.LogInfo($"{Me.SystemName}<{DateTime.Now:HH:mm:ss.fff}>:Writing {DataList.Count} single items to database")
                clock.Start()
            End If
            For Each item In DataList
                ' Each call reads both connection properties, and each read reopens a connection
                ' that is not open.
                xCache.xNetDB.ExecuteDBStackItem(item, Me.stackConnectionConfig, Me.stackConnectionHistory, False)
            Next
            If HostSettings.DebugDBStack Then Me.LogInfo($"{Me.SystemName}<{DateTime.Now:HH:mm:ss.fff}>:Done writing {DataList.Count} values, took: {clock.ElapsedMilliseconds}ms")
            ' Clear is reached only after every item was written. If a write throws, the
            ' received batch is not requeued, and the exception propagates to BasicConsumer,
            ' which logs it and starts the next round after a delay.
            DataList.Clear()
        Finally
            clock.Stop()
        End Try
    End Sub
    ''' <summary>
    ''' Same per-item write as ConsumeSingleData, shaped as a DelGroupExecute for grouped output;
    ''' the list itself is left unchanged.
    ''' </summary>
    Private Sub ExecuteAsSingle(ByVal Input As List(Of SIMON.DbDkWriteArgs))
        Dim clock As New Stopwatch
        Dim xCache As clsCache = Me.HostCacheInstance
        Try
            If HostSettings.DebugDBStack Then
                'Die Elemente, die in die DB gesichert werden sollen
                Me.LogInfo($"{Me.SystemName}<{DateTime.Now:HH:mm:ss.fff}>:Writing {Input.Count} single items to database")
                clock.Start()
            End If
            For Each item In Input
                xCache.xNetDB.ExecuteDBStackItem(item, Me.stackConnectionConfig, Me.stackConnectionHistory, False)
            Next
            If HostSettings.DebugDBStack Then Me.LogInfo($"{Me.SystemName}<{DateTime.Now:HH:mm:ss.fff}>:Done writing {Input.Count} values, took: {clock.ElapsedMilliseconds}ms")
        Finally
            clock.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Splits the items by the DbDkWriteTypeInfo attribute of their write type and makes one block
    ''' call per database. An item whose attribute targets both databases is in both subsets, and
    ''' one that targets neither is not written.
    ''' </summary>
    Private Sub ExecuteAsBlocks(ByVal Input As List(Of SIMON.DbDkWriteArgs))
        Dim xCache As clsCache = Me.HostCacheInstance

        Dim lstConfig = From x In Input Where x.myType.GetEnumAttribute(Of SIMON.DbDkWriteTypeInfoAttribute).TargetsConfigDB
        Dim lstHistory = From x In Input Where x.myType.GetEnumAttribute(Of SIMON.DbDkWriteTypeInfoAttribute).TargetsHistoryDB

        ' The queries are lazy, so Any and the block call each enumerate Input again.
        If lstConfig.Any Then xCache.xNetDB.ExecuteDBStackConfigBlock(lstConfig, Me.stackConnectionConfig, True)
        If lstHistory.Any Then xCache.xNetDB.ExecuteDBStackHistoryBlock(lstHistory, Me.stackConnectionHistory, True)
    End Sub

    Private Class DebugDBStackDataInfo
        Public DataString As String = ""
        Public Count As Integer = 0
        Public ExecutionCount As Integer = 0
        Public Sub New(ByVal inputList As IEnumerable(Of SIMON.DbDkWriteArgs))
            ' OrderBy is a stable sort, so the second OrderBy makes Datum the primary key and the
            ' data point name only breaks ties.
            Me.DataString = String.Join(Environment.NewLine, inputList.OrderBy(Function(x) x.MyDK.sName).OrderBy(Function(x) x.Datum).Select(Function(x) x.ToString))
            Me.Count = inputList.Count
            ' Sums the attribute Count of each item's write type, so one item can stand for
            ' several executions; for example, two items whose attributes give 1 and 2 yield 3.
            Me.ExecutionCount = inputList.Select(Function(x) x.myType.GetEnumAttribute(Of SIMON.DbDkWriteTypeInfoAttribute).Count).Sum
        End Sub
    End Class

    ''' <summary>
    ''' For each data point, grouped by sName, it picks op: the newest item by CreationDate whose
    ''' type is doLastValue, pwritewerte or revisionsave, which supplies the last value. With
    ''' WriteHistory it also keeps one history write per distinct Datum. Output items are written
    ''' now, items removed from input without being output are dropped, and what stays in input is
    ''' requeued. An exception is logged and ends grouping, leaving both lists as far as they got.
    ''' </summary>
    Private Sub GroupData(ByRef input As IList(Of SIMON.DbDkWriteArgs), ByRef output As List(Of SIMON.DbDkWriteArgs), Optional ByVal WriteHistory As Boolean = True)
        Try
            If IsNothing(output) Then output = New List(Of SIMON.DbDkWriteArgs)
            Dim groups = input.GroupBy(Function(x) x.MyDK.sName)
            For Each group In groups
                Dim xDK = group.First.MyDK
                Dim lstDatums As New List(Of DateTime)
                Dim lstHashCodes As New List(Of Int32)
                Dim lstOrdered = group.OrderByDescending(Function(x) x.CreationDate)
                'Prüfen ob Items geschreiben werden sollen (also letztes Item mit Konfigschreiben))
                Dim op = lstOrdered.FirstOrDefault(Function(x) x.myType = SIMON.DbDkWriteType.doLastValue OrElse x.myType = SIMON.DbDkWriteType.pwritewerte OrElse x.myType = SIMON.DbDkWriteType.revisionsave)
                If op IsNot Nothing Then
                    ' Revision-safe point: a doLastValue clone of op is written now. op itself
                    ' stays in input, so with WriteHistory the history pass below handles it
                    ' again.
                    If xDK.Revisionssicher = 1 Then
                        Dim writeOp = op.Clone
                        writeOp.myType = SIMON.DbDkWriteType.doLastValue
                        output.Add(writeOp)
                        If Not WriteHistory Then op.myType = SIMON.DbDkWriteType.revisionsaveWOL
                    Else
                        If WriteHistory Then
                            ' Recording op's Datum makes the history pass drop older items with
                            ' the same Datum.
                            If op.myType = SIMON.DbDkWriteType.pwritewerte OrElse op.myType = SIMON.DbDkWriteType.revisionsave Then lstDatums.Add(op.Datum)
                            output.Add(op)
                            input.Remove(op)
                            ' Recording op's hash code lets the history pass skip op, which is
                            ' already in output.
                            lstHashCodes.Add(op.GetHashCode)
                        Else
                            ' Without history, only the last value is written now. A
                            ' history-bearing op becomes its WOL variant and stays in input for a
                            ' later round, while a doLastValue clone of it is written.
                            If op.myType = SIMON.DbDkWriteType.doLastValue Then
                                output.Add(op)
                                input.Remove(op)
                            Else
                                Dim adjustedOp = op.Clone
                                If op.myType = SIMON.DbDkWriteType.pwritewerte Then
                                    op.myType = SIMON.DbDkWriteType.pwritewerteWOL
                                    adjustedOp.myType = SIMON.DbDkWriteType.doLastValue
                                ElseIf op.myType = SIMON.DbDkWriteType.revisionsave Then
                                    op.myType = SIMON.DbDkWriteType.revisionsaveWOL
                                    adjustedOp.myType = SIMON.DbDkWriteType.doLastValue
                                End If
                                output.Add(adjustedOp)
                            End If
                        End If
                    End If
                    ' Older doLastValue items are dropped, since op already carries the last
                    ' value; older history items become WOL variants and are requeued.
                    If Not WriteHistory Then
                        For Each older In lstOrdered.Where(Function(x) x IsNot op).ToList()
                            Select Case older.myType
                                Case SIMON.DbDkWriteType.doLastValue
                                    input.Remove(older)
                                Case SIMON.DbDkWriteType.pwritewerte
                                    older.myType = SIMON.DbDkWriteType.pwritewerteWOL
                                Case SIMON.DbDkWriteType.revisionsave
                                    older.myType = SIMON.DbDkWriteType.revisionsaveWOL
                            End Select
                        Next
                    End If
                End If

                ' Example, a point that is not revision-safe, with WriteHistory, newest first:
                ' pwritewerte D2 (op), pwritewerte D2, pwritewerte D1, doLastValue. The pass drops
                ' op by hash and the second D2 item by Datum. It writes a pwritewerteWOL clone of
                ' the D1 item and drops the doLastValue, leaving input empty.
                If WriteHistory Then
                    'Prüfen ob Items als History geschrieben werden sollen
                    Dim ordered = lstOrdered
                    ' Revision-safe points are walked oldest first, so for a repeated Datum the
                    ' earliest created item is the one kept.
                    If xDK.Revisionssicher = 1 Then ordered = group.OrderBy(Function(x) x.CreationDate)
                    For Each item In ordered
                        ' These types are never written as history; any last value among them has
                        ' already been handled through op.
                        If item.myType = SIMON.DbDkWriteType.doLastValue OrElse item.myType = SIMON.DbDkWriteType.unknown Then
                            input.Remove(item)
                        Else
                            'Addiertes Item wurde schon addiert
                            If lstHashCodes.Contains(item.GetHashCode) Then
                                input.Remove(item)
                                'Datum wurde schon addiert
                            ElseIf lstDatums.Contains(item.Datum) Then
                                input.Remove(item)
                            Else
                                lstDatums.Add(item.Datum)
                                Dim adjusted = item.Clone
                                ' Only pwritewerte and revisionsave are converted to WOL variants;
                                ' other types are written with their own type.
                                Select Case adjusted.myType
                                    Case SIMON.DbDkWriteType.pwritewerte
                                        adjusted.myType = SIMON.DbDkWriteType.pwritewerteWOL
                                    Case SIMON.DbDkWriteType.revisionsave
                                        adjusted.myType = SIMON.DbDkWriteType.revisionsaveWOL
                                End Select
                                output.Add(adjusted)
                                input.Remove(item)
                                lstHashCodes.Add(item.GetHashCode)
                            End If
                        End If
                    Next
                End If
                ' Cleared per group so that hash and Datum deduplication apply only within one
                ' data point.
                lstHashCodes.Clear()
                lstDatums.Clear()
            Next
        Catch ex As Exception
            Me.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Each read tries to open the connection if it is not open. A failed Open is ignored, and the
    ''' connection is returned in whatever state it is in.
    ''' </summary>
    Public Property stackConnectionHistory As IDbConnection
        Get
            If Not _stackConnectionHistory.State = ConnectionState.Open Then
                Try
                    _stackConnectionHistory.Open()
                Catch ex As Exception
                End Try
            End If
            Return _stackConnectionHistory
        End Get
        Set
            _stackConnectionHistory = Value
        End Set
    End Property
    Private _stackConnectionHistory As IDbConnection
    ''' <summary>
    ''' Same open-on-read behaviour as stackConnectionHistory, for the config database.
    ''' </summary>
    Public Property stackConnectionConfig As IDbConnection
        Get
            If Not _stackConnectionConfig.State = ConnectionState.Open Then
                Try
                    _stackConnectionConfig.Open()
                Catch ex As Exception
                End Try
            End If
            Return _stackConnectionConfig
        End Get
        Set
            _stackConnectionConfig = Value
        End Set
    End Property
    Private _stackConnectionConfig As IDbConnection

    Private Sub LogInfo(ByVal info As String)
        modLogWrapperHost.LogInfoAndPush(info, False)
    End Sub

    Private Sub LogError(ByVal ex As Exception)
        modLogWrapperHost.LogErrorAndPush(ex, False)
    End Sub

#Region "Consumer"

    ''' <summary>
    ''' Starts as a completed task so unloading can await it even when loading never started the
    ''' consumer.
    ''' </summary>
    Private ConsumerTask As Task = Task.CompletedTask
    Private ConsumerCancellationSource As CancellationTokenSource
    ''' <summary>
    ''' One slot: ConsumeData holds it for each drain, so the timed loop and the event-triggered
    ''' drain never receive from the block at the same time.
    ''' </summary>
    Private ConsumerSemaphoreSlim As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Set by BasicConsumer; until then the event handler passes Nothing and grouped items are not
    ''' written.
    ''' </summary>
    Private ConsumerExecFunction As DelGroupExecute = Nothing
    Private ConsumerExecInfo As strctDBStackExecutionInfo = Nothing
    ''' <summary>
    ''' When the watched data point turns true, drains the block once without history writes, then
    ''' writes the data point's value back with the time parsed from xNetDKDateTime's last value. As
    ''' an Async Sub it catches and logs its own exceptions.
    ''' </summary>
    Private Async Sub xNetDKDBStackExecute_ValueChanged(sender As Object, e As PropertyChangedEventArgs)
        Try
        Dim xCache As clsCache = Me.HostCacheInstance
        If xCache.xNetDKDBStackExecute.lastvaluebool Then
            Dim DataBlock As BufferBlock(Of SIMON.DbDkWriteArgs) = Me._DbStackCache.DBStack
            Await Me.ConsumeLastValues(Me.ConsumerExecInfo, DataBlock, Me.ConsumerExecFunction, Me.ConsumerCancellationSource.Token)
            Me.LogInfo($"xNetDKDBStackExecute changed to 1 = for some reason the loop got lost. There are {DataBlock.Count} items in the stack")
            Dim Ret = xCache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(xCache.xNetDKDBStackExecute, xCache.xNetDKDBStackExecute.valuetyp, Date.Parse(xCache.xNetDKDateTime.LastValue))
        End If
        Catch ex As Exception
            Me.LogError(ex)
        End Try
    End Sub


    Private Delegate Sub DelGroupExecute(Input As List(Of SIMON.DbDkWriteArgs))
    ''' <summary>
    ''' Chooses the execute function once, then reruns ConsumeDataLoop until cancelled. An exception
    ''' from a round is logged, and after WaitingForCancelDelayMS the loop starts again.
    ''' </summary>
    Private Async Function BasicConsumer(_ct As CancellationToken, execInfo As strctDBStackExecutionInfo) As Task
        Try
            Dim xCache As clsCache = Me.HostCacheInstance

            Dim DataBlock As IReceivableSourceBlock(Of SIMON.DbDkWriteArgs) = Me._DbStackCache.DBStack
            Me.ConsumerExecFunction = AddressOf ExecuteAsSingle
            If execInfo.UseExecuteBlocks Then Me.ConsumerExecFunction = AddressOf ExecuteAsBlocks

            Do Until _ct.IsCancellationRequested
                Try
                    Await Me.ConsumeDataLoop(execInfo, DataBlock, Me.ConsumerExecFunction, _ct)
                Catch ex As Exception When Not _ct.IsCancellationRequested
                    Me.LogError(ex)
                End Try

                Await Task.Delay(execInfo.WaitingForCancelDelayMS)
            Loop
        Catch ex As Exception
            Me.LogError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Each pass waits GroupDelayMS or ConsumeLoopDelayMS, then drains once. A cancelled delay is
    ''' swallowed, so ConsumeData is still called, and with the token already cancelled its
    ''' semaphore wait throws.
    ''' </summary>
    Private Async Function ConsumeDataLoop(execInfo As strctDBStackExecutionInfo, DataBlock As IReceivableSourceBlock(Of SIMON.DbDkWriteArgs), myExecuteFunction As DelGroupExecute, _ct As CancellationToken) As Task(Of Boolean)
        Do Until _ct.IsCancellationRequested
            Try
                If execInfo.GroupData Then
                    Await Task.Delay(execInfo.GroupDelayMS, _ct)
                Else
                    Await Task.Delay(execInfo.ConsumeLoopDelayMS, _ct)
                End If
            Catch ex As TaskCanceledException
            End Try
            Await Me.ConsumeData(execInfo, DataBlock, myExecuteFunction, _ct, True)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Takes the semaphore, waits at most 1000 ms for data, and receives everything queued with one
    ''' TryReceiveAll for the grouped or single path. It returns without writing if no data arrives
    ''' in that second, if the block is completed, or on cancellation. The Finally always releases
    ''' the semaphore and disposes both token sources.
    ''' </summary>
    Private Async Function ConsumeData(execInfo As strctDBStackExecutionInfo, DataBlock As IReceivableSourceBlock(Of SIMON.DbDkWriteArgs), myExecuteFunction As DelGroupExecute, _ct As CancellationToken, Optional WriteHistory As Boolean = True) As Task
        Await Me.ConsumerSemaphoreSlim.WaitAsync(_ct)
        Dim delayMS As Int32 = 1000
        Dim localTokenSource As New CancellationTokenSource(delayMS)
        ' Linked so that either module cancellation or the one-second timeout ends the wait for
        ' data.
        Dim linkedTokenSource As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(_ct, localTokenSource.Token)
        Try
            Try
                If Not Await DataBlock.OutputAvailableAsync(linkedTokenSource.Token) Then Return
            Catch ex As TaskCanceledException
            Catch ex As Exception
                Me.LogError(ex)
            End Try

            ' A swallowed cancellation from the wait lands here, so the round ends without
            ' receiving.
            If linkedTokenSource.IsCancellationRequested Then Return

            Dim lstValues As IList(Of SIMON.DbDkWriteArgs) = New List(Of SIMON.DbDkWriteArgs)

            If HostSettings.DebugDBStack Then Me.LogInfo($"[DBSTACK]<{DateTime.Now.ToString("HH:mm:ss.fff")}>:Receiving Data")
            If Not DataBlock.TryReceiveAll(lstValues) Then
                If HostSettings.DebugDBStack Then Me.LogInfo($"[DBSTACK]<{DateTime.Now:HH:mm:ss.fff}>:No data received")
                ' Exit Try still runs the Finally, so the semaphore is released.
                Exit Try
            Else
                If HostSettings.DebugDBStack Then Me.LogInfo($"[DBSTACK]<{DateTime.Now.ToString("HH:mm:ss.fff")}>:Data receive done")
                If execInfo.GroupData Then
                    Me.ConsumeGroupData(lstValues, myExecuteFunction, WriteHistory)
                Else
                    Me.ConsumeSingleData(lstValues)
                End If
            End If
        Finally
            Me.ConsumerSemaphoreSlim.Release()
            linkedTokenSource.Dispose()
            localTokenSource.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Event-triggered drain: the same as a loop round but with WriteHistory False, so GroupData
    ''' writes only last values and requeues history items as WOL variants.
    ''' </summary>
    Private Async Function ConsumeLastValues(execInfo As strctDBStackExecutionInfo, DataBlock As IReceivableSourceBlock(Of SIMON.DbDkWriteArgs), myExecuteFunction As DelGroupExecute, _ct As CancellationToken) As Task
        Await Me.ConsumeData(execInfo, DataBlock, myExecuteFunction, _ct, False)
    End Function
#End Region

End Class
