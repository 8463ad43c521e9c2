' Keeps a set of calendar and clock data points in step with the host clock. A threading timer
' writes the current time as text into the cached "@DateTime" data point about every 10 ms while
' the run flag is set. The ValueChanged handler registered on that data point parses the text
' back, stores each component that differs in its own data point and then raises change
' notifications for those. The first notification after construction or OnReload only primes the
' stored values. Reloads call OnReload and then FinishReload: the first cancels the delayed
' startup triggers, and the second restarts them and registers the handler again.
Imports PrinoMex_Classes
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading

''' <summary>
''' Every data point comes from the cache passed to the constructor, and the properties read the
''' cache afresh on each access, so cache entries replaced by a reload are picked up without
''' creating a new service.
''' </summary>
Public Class HostTimeService
    Implements IHostTimeService


    ''' <summary>
    ''' Re-arm delay and period in milliseconds used by the timer callback; StartTimeBasedTriggers
    ''' starts with a 100 ms period, which the first callback replaces with this value.
    ''' </summary>
    Private Const _TimerTick As Integer = 10
    ''' <summary>
    ''' The writer in ThreadingTimerDate_Tick and the parser in DateTime_Changed share this format,
    ''' so the text round-trips with millisecond precision and the Millisecond component reaches
    ''' MillisecondsDK.
    ''' </summary>
    Private Const _DateTimeFormat As String = "dd.MM.yyyy HH:mm:ss.fff"
    Private _CurrentTimeDK As clsDataKonfig
    ''' <summary>
    ''' True after construction and after OnReload; DateTime_Changed clears it on its first run,
    ''' which stores the components without raising notifications.
    ''' </summary>
    Private _FirstTrigger As Boolean = True
    Private _StartupTriggerCancellationTokenSource As System.Threading.CancellationTokenSource = Nothing
    ''' <summary>
    ''' Tasks from the last StartOnStartupTriggers call, kept so a reload can cancel them and wait
    ''' for them before a new set starts.
    ''' </summary>
    Private ReadOnly _CurrentStartupTriggerTasks As New List(Of Task)
    Private _HostThreadingTimer As Timer
    ''' <summary>
    ''' Guards reads and swaps of _HostThreadingTimer between the timer callback and
    ''' Start/StopTimeBasedTriggers.
    ''' </summary>
    Private ReadOnly _TimerLock As New Object

    Private _Cache As clsCache


    Public Sub New(cacheInstance As clsCache)
        _Cache = cacheInstance

    End Sub

    Public Sub RegisterTimeDK(Optional dk As clsDataKonfig = Nothing) Implements IHostTimeService.RegisterTimeDK
        If dk Is Nothing Then dk = Me.DateTimeDK
        If dk Is Nothing Then Return
        AddHandler dk.ValueChanged, AddressOf DateTime_Changed
        _CurrentTimeDK = dk
    End Sub

    Public Sub UnregisterTimeDK() Implements IHostTimeService.UnregisterTimeDK
        Dim currentDK = _CurrentTimeDK
        If currentDK Is Nothing Then Return
        RemoveHandler currentDK.ValueChanged, AddressOf DateTime_Changed
    End Sub

    ''' <summary>
    ''' Runs on the thread that sets the data point's value, normally the timer callback. Parsing
    ''' tries the exact format first and falls back to Convert.ToDateTime for values in another
    ''' form; if both fail, the exception is logged and nothing is stored.
    ''' </summary>
    Private Sub DateTime_Changed(sender As Object, e As PropertyChangedEventArgs)
        Try
            ' Throws exception if sender is not a dk
            Dim dkValue = DirectCast(sender, clsDataKonfig).LastValue
            Dim currentTime As DateTime
            If Not DateTime.TryParseExact(Convert.ToString(dkValue, CultureInfo.InvariantCulture), _DateTimeFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, currentTime) Then
                currentTime = Convert.ToDateTime(dkValue)
            End If

            ' Evaluation runs before the first-trigger check, so even the suppressed first call
            ' records the current components and the next call reports only real changes.
            Dim changedTypes = EvaluateHostTimeChanges(currentTime)

            ' To avoid triggering all changes at startup
            If _FirstTrigger Then
                _FirstTrigger = False
                Return
            End If

            TriggerChangedTypes(changedTypes)
        Catch ex As Exception
            LogError(ex, False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Each check compares and, on a difference, also stores the new value, so a second call with
    ''' the same time yields an empty set. The text values use current-culture formatting and change
    ''' whenever the formatted text changes; Ticks differ on practically every call.
    ''' </summary>
    Private Function EvaluateHostTimeChanges(currentTime As DateTime) As HashSet(Of HostTimeType)
        Dim changedTypes As New HashSet(Of HostTimeType)

        If EvaluateSingleHostTimeChange(JahrDK, currentTime.Year) Then
            changedTypes.Add(HostTimeType.Jahr)
        End If
        If EvaluateSingleHostTimeChange(MonatDK, currentTime.Month) Then
            changedTypes.Add(HostTimeType.Monat)
        End If
        If EvaluateSingleHostTimeChange(TagDK, currentTime.Day) Then
            changedTypes.Add(HostTimeType.Tag)
        End If
        If EvaluateSingleHostTimeChange(StundeDK, currentTime.Hour) Then
            changedTypes.Add(HostTimeType.Stunde)
        End If
        If EvaluateSingleHostTimeChange(MinuteDK, currentTime.Minute) Then
            changedTypes.Add(HostTimeType.Minute)
        End If
        If EvaluateSingleHostTimeChange(SekundeDK, currentTime.Second) Then
            changedTypes.Add(HostTimeType.Sekunde)
        End If
        ' The comparison uses the 0–999 component, not elapsed time: a stored 300 and a current
        ' 350 differ by 50, so the check returns False and stores nothing; a stored 950 and a
        ' current 20 differ by 930, so it returns True.
        If EvaluateSingleHostTimeChange(MillisecondsDK, currentTime.Millisecond, True, 100) Then ' Only trigger if difference is at least 100ms
            changedTypes.Add(HostTimeType.Millisekunde)
        End If

        If EvaluateSingleHostTimeChange(DatumDK, currentTime.Date.ToString()) Then
            changedTypes.Add(HostTimeType.Datum)
        End If
        If EvaluateSingleHostTimeChange(UhrzeitMinuteDK, currentTime.ToShortTimeString()) Then
            changedTypes.Add(HostTimeType.UhrzeitMinute)
        End If
        If EvaluateSingleHostTimeChange(UhrzeitSekundeDK, currentTime.ToLongTimeString()) Then
            changedTypes.Add(HostTimeType.UhrzeitSekunde)
        End If
        If EvaluateSingleHostTimeChange(TicksDK, currentTime.Ticks) Then
            changedTypes.Add(HostTimeType.Ticks)
        End If
        ' Minute-resolution counter, so this point changes once per minute while TicksDK changes
        ' on almost every tick.
        If EvaluateSingleHostTimeChange(MinutenTicksDK, GetTotalMinutesFromTicks(currentTime)) Then
            changedTypes.Add(HostTimeType.MinutenTicks)
        End If

        Return changedTypes
    End Function
    ''' <summary>
    ''' Raises notifications only for the types found changed, in a fixed order with the date first.
    ''' EvaluateHostTimeChanges has already stored the values, so the 0 or Nothing written here only
    ''' fires the change.
    ''' </summary>
    Private Sub TriggerChangedTypes(changedTypes As HashSet(Of HostTimeType))
        If changedTypes.Contains(HostTimeType.Datum) Then
            TriggerTextDK(DatumDK)
        End If
        If changedTypes.Contains(HostTimeType.Jahr) Then
            TriggerIntDK(JahrDK)
        End If
        If changedTypes.Contains(HostTimeType.Monat) Then
            TriggerIntDK(MonatDK)
        End If
        If changedTypes.Contains(HostTimeType.Tag) Then
            TriggerIntDK(TagDK)
        End If
        If changedTypes.Contains(HostTimeType.Stunde) Then
            TriggerIntDK(StundeDK)
        End If
        If changedTypes.Contains(HostTimeType.Minute) Then
            TriggerIntDK(MinuteDK)
        End If
        If changedTypes.Contains(HostTimeType.Sekunde) Then
            TriggerIntDK(SekundeDK)
        End If
        If changedTypes.Contains(HostTimeType.Millisekunde) Then
            TriggerIntDK(MillisecondsDK)
        End If
        If changedTypes.Contains(HostTimeType.UhrzeitMinute) Then
            TriggerIntDK(UhrzeitMinuteDK)
        End If
        If changedTypes.Contains(HostTimeType.UhrzeitSekunde) Then
            TriggerIntDK(UhrzeitSekundeDK)
        End If
        If changedTypes.Contains(HostTimeType.Ticks) Then
            TriggerIntDK(TicksDK)
        End If
        If changedTypes.Contains(HostTimeType.MinutenTicks) Then
            TriggerIntDK(MinutenTicksDK)
        End If
    End Sub

    ''' <summary>
    ''' Returns True and stores currentValue when the absolute difference from the stored value
    ''' reaches requiredDifference. With the default of 1 any change counts: a stored hour of 14 and
    ''' a current 15 give 1, which returns True. Passing compareCurrentValues as False stores the
    ''' value and returns True unconditionally.
    ''' </summary>
    Private Function EvaluateSingleHostTimeChange(timeDK As clsDataKonfig,
                                          currentValue As Long,
                                          Optional compareCurrentValues As Boolean = True,
                                          Optional requiredDifference As Long = 1) As Boolean
        Dim lastValue As Long = timeDK.lastvalueint(True, 1)
        If compareCurrentValues AndAlso Math.Abs((lastValue - currentValue)) < requiredDifference Then Return False
        ' The store uses the False flag, while TriggerIntDK uses True with the note that it just
        ' calls changed; the notifications come from TriggerChangedTypes after all components are
        ' stored.
        timeDK.lastvalueint(False, 1) = currentValue
        Return True
    End Function
    ''' <summary>
    ''' Text variant with plain equality and no threshold; under VB string comparison, Nothing and
    ''' an empty string compare equal.
    ''' </summary>
    Private Function EvaluateSingleHostTimeChange(timeDK As clsDataKonfig,
                                          currentValue As String,
                                          Optional compareCurrentValues As Boolean = True) As Boolean
        Dim lastValue As String = timeDK.lastvaluetext(True, 1)
        If compareCurrentValues AndAlso lastValue = currentValue Then Return False
        timeDK.lastvaluetext(False, 1) = currentValue
        Return True
    End Function

    Private Sub TriggerIntDK(dk As clsDataKonfig)
        dk.lastvalueint(True, Nothing) = 0 ' value does not matter, just call changed
    End Sub
    Private Sub TriggerTextDK(dk As clsDataKonfig)
        dk.lastvaluetext(True, Nothing) = Nothing ' value does not matter, just call changed
    End Sub

    ''' <summary>
    ''' Every 10ms a thread is started from the responsible timer. This thread sets the current time to "DateTime" data point.
    ''' </summary>
    ''' <param name="sender"></param>
    Public Sub ThreadingTimerDate_Tick(sender As Object) Implements IHostTimeService.ThreadingTimerDate_Tick
        Dim currentTimer As Timer
        SyncLock _TimerLock
            currentTimer = _HostThreadingTimer
            If currentTimer Is Nothing Then Return
            ' Stops the timer while this callback runs, so a slow write cannot overlap the next tick.
            ' The Finally block restarts it with a 10 ms period, even on the early returns, unless
            ' the timer was stopped or replaced meanwhile.
            currentTimer.Change(Timeout.Infinite, _TimerTick)
        End SyncLock

        Try
            ' With the run flag off, the tick writes nothing but still re-arms in Finally, so
            ' setting the flag again resumes updates within about 10 ms.
            Dim runIsActive As Boolean = (TimeTriggerActiveDK.lastvaluebool(True, 1) <> 0)
            If Not runIsActive Then Return

            Dim timeDateDK = DateTimeDK
            If timeDateDK Is Nothing Then Return

            ' DateTime_Changed reads this text back with the same format, so the format must
            ' stay parseable there.
            timeDateDK.lastvaluetext(True, 1) = DateTime.Now.ToString(_DateTimeFormat, CultureInfo.InvariantCulture)
        Catch ex As Exception
            LogError(ex, False, False)
        Finally
            SyncLock _TimerLock
                If _HostThreadingTimer Is currentTimer Then currentTimer.Change(_TimerTick, _TimerTick)
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' First half of a reload: setting _FirstTrigger makes the next time change only prime the
    ''' stored components, and the startup triggers are cancelled and awaited for up to 2 seconds.
    ''' </summary>
    Public Sub OnReload() Implements IHostTimeService.OnReload
        Try
            _FirstTrigger = True
            CancelOnStartupTriggers()
        Catch ex As Exception
            LogError(ex, False, False)
        End Try
    End Sub
    Public Sub FinishReload() Implements IHostTimeService.FinishReload
        Try
            StartOnStartupTriggers()
            Thread.Sleep(100) ' Well this is weird, but we need to wait a little; otherwise the trigger of timeservice is cancelled by the timer hooks in timeservice;

            ' Registering again looks up "@DateTime" afresh, so a data point replaced by the
            ' reload gets the handler.
            UnregisterTimeDK()
            RegisterTimeDK()
        Catch ex As Exception
            LogError(ex, False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Blocks without a timeout until the previous tasks end. If CancelOnStartupTriggers was not
    ''' called first, this can take up to 300 seconds, and Task.WaitAll throws if any of those tasks
    ''' faulted or ended cancelled.
    ''' </summary>
    Public Sub StartOnStartupTriggers() Implements IHostTimeService.StartOnStartupTriggers
        Const cWaitTime10 = 10
        Const cWaitTime30 = 30
        Const cWaitTime60 = 60
        Const cWaitTime300 = 300

        'Just to be sure, we wait for all running tasks of the current trigger
        Task.WaitAll(_CurrentStartupTriggerTasks.ToArray())
        _CurrentStartupTriggerTasks.Clear()

        _StartupTriggerCancellationTokenSource = New CancellationTokenSource()
        Dim cancelToken = _StartupTriggerCancellationTokenSource.Token
        ' The plain OnStartUp point is written at once with the current date-time value; the four
        ' delayed points follow after 10, 30, 60 and 300 seconds.
        _Cache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(_Cache.xNetDKOnStartUp, 1, _Cache.xNetDKDateTime.LastValue, 1, 0, 0, "", False, False, Nothing, DateTime.MinValue)

        ' All four tasks share one token, so a single Cancel stops every pending delay.
        _CurrentStartupTriggerTasks.Add(Task.Run(Function() StartupTriggerInX(_Cache.xNetDKOnStartUp10, cWaitTime10, cancelToken), cancelToken))
        _CurrentStartupTriggerTasks.Add(Task.Run(Function() StartupTriggerInX(_Cache.xNetDKOnStartUp30, cWaitTime30, cancelToken), cancelToken))
        _CurrentStartupTriggerTasks.Add(Task.Run(Function() StartupTriggerInX(_Cache.xNetDKOnStartUp60, cWaitTime60, cancelToken), cancelToken))
        _CurrentStartupTriggerTasks.Add(Task.Run(Function() StartupTriggerInX(_Cache.xNetDKOnStartUp300, cWaitTime300, cancelToken), cancelToken))
    End Sub

    ''' <summary>
    ''' Returns True only if every task finishes within 2 seconds; if a task faulted, Task.WaitAll
    ''' throws, the exception is logged and the result is False. Before any start the source is
    ''' Nothing, and the empty list returns True at once.
    ''' </summary>
    Public Function CancelOnStartupTriggers() As Boolean Implements IHostTimeService.CancelOnStartupTriggers
        Try
            ' Cancel all running tasks of the current trigger:
            _StartupTriggerCancellationTokenSource?.Cancel()

            Dim allTasksDone = Task.WaitAll(_CurrentStartupTriggerTasks.ToArray(), TimeSpan.FromSeconds(2))
            Return allTasksDone
        Catch ex As Exception
            LogError(ex, False, False)
        End Try
        Return False
    End Function

    Public Sub StartTimeBasedTriggers() Implements IHostTimeService.StartTimeBasedTriggers
        StopTimeBasedTriggers()

        ' Start new timer. Timer is rescheduled manually in timer callback function.
        _HostThreadingTimer = New Timer(AddressOf Me.ThreadingTimerDate_Tick, Nothing, 0, 100)
    End Sub
    ''' <summary>
    ''' Clearing the field under the lock makes a callback already running see a different timer in
    ''' its Finally and skip re-arming; disposal happens outside the lock.
    ''' </summary>
    Public Sub StopTimeBasedTriggers() Implements IHostTimeService.StopTimeBasedTriggers
        Dim currentTimer As Timer
        SyncLock _TimerLock
            currentTimer = _HostThreadingTimer
            _HostThreadingTimer = Nothing
        End SyncLock
        ' Releases the timer. StartTimeBasedTriggers creates a new instance.
        currentTimer?.Dispose()
    End Sub

    ''' <summary>
    ''' Whole minutes since DateTime.MinValue. A tick is 100 ns, so 600,000,000 ticks make one
    ''' minute, and 1,500,000,000 ticks give 2.5 minutes, truncated to 2.
    ''' </summary>
    Private Shared Function GetTotalMinutesFromTicks(currentTime As DateTime) As Long
        Return CLng(Math.Truncate(TimeSpan.FromTicks(currentTime.Ticks).TotalMinutes))
    End Function

#Region "Data Points"
    Public ReadOnly Property TimeTriggerActiveDK As clsDataKonfig Implements IHostTimeService.TimeTriggerActiveDK
        Get
            Return _Cache.xNetTimerDateRun
        End Get
    End Property

    Public ReadOnly Property DateTimeDK As clsDataKonfig Implements IHostTimeService.DateTimeDK
        Get
            Dim dkTime As clsDataKonfig = Nothing
            ' Returns Nothing when "@DateTime" is not cached.
            _Cache.NewDKCacheDictionary.TryGetValue("@DateTime", dkTime)
            Return dkTime
        End Get
    End Property
    Public ReadOnly Property JahrDK As clsDataKonfig Implements IHostTimeService.JahrDK
        Get
            Return _Cache.xNetDKJahr
        End Get
    End Property
    Public ReadOnly Property MonatDK As clsDataKonfig Implements IHostTimeService.MonatDK
        Get
            Return _Cache.xNetDKMonat
        End Get
    End Property
    Public ReadOnly Property TagDK As clsDataKonfig Implements IHostTimeService.TagDK
        Get
            Return _Cache.xNetDKTag
        End Get
    End Property
    Public ReadOnly Property StundeDK As clsDataKonfig Implements IHostTimeService.StundeDK
        Get
            Return _Cache.xNetDKStunde
        End Get
    End Property
    Public ReadOnly Property MinuteDK As clsDataKonfig Implements IHostTimeService.MinuteDK
        Get
            Return _Cache.xNetDKMinute
        End Get
    End Property
    Public ReadOnly Property SekundeDK As clsDataKonfig Implements IHostTimeService.SekundeDK
        Get
            Return _Cache.xNetDKSekunde
        End Get
    End Property
    Public ReadOnly Property MillisecondsDK As clsDataKonfig Implements IHostTimeService.MillisecondsDK
        Get
            Return _Cache.xNetDK100Ms
        End Get
    End Property
    Public ReadOnly Property DatumDK As clsDataKonfig Implements IHostTimeService.DatumDK
        Get
            Return _Cache.xNetDKDatum
        End Get
    End Property
    Public ReadOnly Property UhrzeitMinuteDK As clsDataKonfig Implements IHostTimeService.UhrzeitMinuteDK
        Get
            Return _Cache.xNetDKUhrzeitMinute
        End Get
    End Property
    Public ReadOnly Property UhrzeitSekundeDK As clsDataKonfig Implements IHostTimeService.UhrzeitSekundeDK
        Get
            Return _Cache.xNetDKUhrzeitSekunde
        End Get
    End Property
    Public ReadOnly Property TicksDK As clsDataKonfig Implements IHostTimeService.TicksDK
        Get
            Return _Cache.xNetDKTicks
        End Get
    End Property
    Public ReadOnly Property MinutenTicksDK As clsDataKonfig Implements IHostTimeService.MinutenTicksDK
        Get
            Return _Cache.xNetDKTicksMinuten
        End Get
    End Property
#End Region

    ''' <summary>
    ''' The delay's cancellation exception is swallowed and the token is checked afterwards, so a
    ''' cancelled task ends normally instead of as cancelled, and Task.WaitAll in the callers does
    ''' not throw for it.
    ''' </summary>
    Private Async Function StartupTriggerInX(targetdk As clsDataKonfig, waitTimeInSeconds As Integer, cancelToken As CancellationToken) As Task
        Dim ex As Exception
        Try
            Await Task.Delay(waitTimeInSeconds * 1000, cancelToken)
        Catch ex
        End Try
        If cancelToken.IsCancellationRequested Then Return

        Trace.TraceInformation($"Starting Trigger @OnStartUp+{waitTimeInSeconds}")
        ' If "@DateTime" is not cached at this point, DateTimeDK is Nothing and the task faults,
        ' which makes the next WaitAll over the task list throw.
        _Cache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(targetdk, 1, DateTimeDK.LastValue, 1, 0, 0, "", False, False, Nothing, DateTime.MinValue)
    End Function
End Class
