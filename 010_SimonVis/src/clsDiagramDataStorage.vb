' Keeps a per-datakonfig cache of values for simonDiagramm2 instances and keeps subscribed
' diagrams supplied with data. When a diagram subscribes, it is registered by settings hash and by
' DK name, and each DK is added to the cache. It then either reuses cached data for an equal
' settings hash or requests its date range from the host through the cache's websocket sender.
' Each DK value change is appended to the cache and pushed to diagrams that show live changes or
' only the last value. Two dispatcher timers drive periodic refreshes and cleanup, and wherever
' both locks are held, _SubscriberLock is taken before _DKLock.
Imports System.Collections.Concurrent
Imports System.Collections.Immutable
Imports System.ComponentModel
Imports System.Text
Imports System.Threading
Imports System.Windows.Threading
Imports ICSharpCode.AvalonEdit.Utils
Imports SiMon_Classes
Imports SiMon_Languages
Imports SiMon_ValueViewer.Controls

''' <summary>
''' Subscription state lives under _SubscriberLock, cached values under _DKLock, and the refresh
''' list under _RefreshingDiagramsLock, so each public entry point takes only the locks it needs.
''' </summary>
Public Class clsDiagramDataStorage
    ''' <summary>
    ''' Shared by all dump output so dates in the log tables line up in one fixed form.
    ''' </summary>
    Const _DateTimeFormat As String = "dd.MM.yyyy HH:mm:ss"
    ''' <summary>
    ''' Guards _SubscribedDiagrams, both subscription dictionaries and _UnsubscribedDiagramHashes.
    ''' </summary>
    Private ReadOnly _SubscriberLock As New Object
    Private ReadOnly _SubscribedDiagrams As List(Of simonDiagramm2)
    ''' <summary>
    ''' Maps a settings hash to the diagrams that currently share it. A list emptied by
    ''' unsubscribing stays in the dictionary, which is why the stored-hash dump allows a count of
    ''' zero.
    ''' </summary>
    Private ReadOnly _SubscribedSettingsHashesDiagramDict As Dictionary(Of Integer, List(Of simonDiagramm2))
    ''' <summary>
    ''' Maps a DK name to the diagrams that display it, so a value change can be routed without
    ''' scanning every diagram. An entry is removed as soon as its list becomes empty.
    ''' </summary>
    Private ReadOnly _SubscribedDKToDiagramDictionary As Dictionary(Of String, List(Of simonDiagramm2))
    ''' <summary>
    ''' Maps a settings hash to the time the last diagram with that hash unsubscribed. Data for the
    ''' hash survives until this time plus _DeleteDataTimespan, so a diagram that comes back in that
    ''' window can reuse it.
    ''' </summary>
    Private ReadOnly _UnsubscribedDiagramHashes As Dictionary(Of Integer, Date)
    Private ReadOnly _DeleteDataTimespan As TimeSpan = TimeSpan.FromMinutes(5)
    ''' <summary>
    ''' Diagrams whose settings have a refresh timer set; the refresh tick decides per diagram
    ''' whether a refresh is due.
    ''' </summary>
    Private ReadOnly _RefreshingDiagrams As List(Of simonDiagramm2)
    Private ReadOnly _RefreshingDiagramsLock As New Object
    ''' <summary>
    ''' One clsDKDiagramData per DK name. Entries are added on first subscription of a DK, and
    ''' per-diagram data inside them is cleared by hash during cleanup.
    ''' </summary>
    Private ReadOnly _DKDataDictionary As Dictionary(Of String, clsDKDiagramData)
    Private ReadOnly _DKLock As New Object
    Private ReadOnly _Cache As clsCache
    Private ReadOnly _RefreshTimer As DispatcherTimer
    Private ReadOnly _CleanUpTimer As DispatcherTimer
    ''' <summary>
    ''' Starts at the default Date value, so the first cleanup tick always passes the five-minute
    ''' check and runs the full diagram cleanup.
    ''' </summary>
    Private _LastCleanUpTick As Date
    ''' <summary>
    ''' Makes StartTimers and StopTimers idempotent, so repeated calls neither restart nor
    ''' double-stop the timers.
    ''' </summary>
    Private _TimersHaveStarted As Boolean

    ''' <summary>
    ''' Both timers are always created and wired so that StartTimers can start them later.
    ''' noDiagramDataStorageTimers only skips the initial start. Being DispatcherTimers, their ticks
    ''' run on the dispatcher of the creating thread.
    ''' </summary>
    Public Sub New(cache As clsCache, Optional noDiagramDataStorageTimers As Boolean = False)
        _Cache = cache
        _DKDataDictionary = New Dictionary(Of String, clsDKDiagramData)
        _SubscribedDiagrams = New List(Of simonDiagramm2)
        _SubscribedSettingsHashesDiagramDict = New Dictionary(Of Integer, List(Of simonDiagramm2))
        _SubscribedDKToDiagramDictionary = New Dictionary(Of String, List(Of simonDiagramm2))
        _UnsubscribedDiagramHashes = New Dictionary(Of Integer, Date)

        _RefreshingDiagrams = New List(Of simonDiagramm2)
        _RefreshTimer = New DispatcherTimer
        ' A one-second tick sets the resolution of refresh checks: a diagram becomes due at most
        ' about a second after its RefreshTimerTimespan has elapsed.
        _RefreshTimer.Interval = TimeSpan.FromSeconds(1)
        AddHandler _RefreshTimer.Tick, AddressOf RefreshTimerTickHandler

        _CleanUpTimer = New DispatcherTimer
        ' Cleanup of unsubscribed hashes is checked every 30 seconds, while the heavier
        ' per-diagram cleanup is throttled separately to once every five minutes.
        _CleanUpTimer.Interval = TimeSpan.FromSeconds(30)
        AddHandler _CleanUpTimer.Tick, AddressOf CleanUpTimerTickHandler

        If noDiagramDataStorageTimers Then Return
        StartTimers()
    End Sub
    Public Sub StartTimers()
        If _TimersHaveStarted Then Return
        _RefreshTimer.Start()
        _CleanUpTimer.Start()
        _TimersHaveStarted = True
    End Sub

    Public Sub StopTimers()
        If Not _TimersHaveStarted Then Return
        _RefreshTimer.Stop()
        _CleanUpTimer.Stop()
        _TimersHaveStarted = False
    End Sub

    ''' <summary>
    ''' Works on a snapshot of _RefreshingDiagrams, so the lock is not held while updates are
    ''' started and the list can change meanwhile. A diagram is due once LastDataUpdate plus
    ''' RefreshTimerTimespan lies before now. For example, with a last update at 10:00:00 and a 30 s
    ''' span, a tick at 10:00:20 skips it and a tick at 10:00:31 starts an update.
    ''' </summary>
    Private Sub RefreshTimerTickHandler(sender As Object, e As EventArgs)
        Dim now = Date.Now
        Dim refreshingDiagramsCopy As List(Of simonDiagramm2) = Nothing
        SyncLock _RefreshingDiagramsLock
            If _RefreshingDiagrams Is Nothing OrElse _RefreshingDiagrams.Count = 0 Then
                Return
            Else
                refreshingDiagramsCopy = New List(Of simonDiagramm2)(_RefreshingDiagrams)
            End If
        End SyncLock
        ' The copy is never Nothing after the lock block, since the empty case already returned.
        If refreshingDiagramsCopy Is Nothing Then Return
        For Each diagram In refreshingDiagramsCopy
            Dim settings = diagram.DiagramSettings
            If settings Is Nothing Then Continue For
            If Not settings.RefreshTimerHasBeenSet Then Continue For
            If settings.DisableRefreshTimer Then Continue For
            ' LastDataUpdate is only advanced after a successful fetch, so a failed refresh is
            ' retried on the next tick.
            If settings.LastDataUpdate.Add(settings.RefreshTimerTimespan) >= now Then Continue For

            Dim refreshBehaviour = settings.RefreshTimerBehaviour
            ' Fire-and-forget: the tick does not wait for the host, and overlapping refreshes of
            ' one diagram are rejected inside RequestDiagramValuesAsync.
            StartUpdateTaskAsync(diagram, settings, refreshBehaviour)
        Next
    End Sub

    ''' <summary>
    ''' Runs in two phases. The first, on every tick, drops cached data for hashes unsubscribed more
    ''' than _DeleteDataTimespan ago. The second, at most every five minutes, trims old data of
    ''' subscribed diagrams. Both phases take _SubscriberLock before _DKLock, matching
    ''' SubscribeWithDiagram's order.
    ''' </summary>
    Private Sub CleanUpTimerTickHandler(sender As Object, e As EventArgs)
        Dim now = Date.Now

        DumpCurrentStorageInformation()

        Trace.WriteLine(Resources.cleanup_old_data)
        'Clean up information in _DKDataDictionary for diagrams that no longer exist
        'Clean up entries from _UnsubscribedDiagramHashes that are older than _DeleteDataTimespan
        SyncLock _SubscriberLock
            SyncLock _DKLock
                ' Hashes are collected first and removed after the loop, because removing from a
                ' dictionary while enumerating it would throw.
                Dim diagramHashesToDelete As New List(Of Integer)
                For Each kvp In _UnsubscribedDiagramHashes
                    Dim deleteDate = kvp.Value
                    ' Example: a hash unsubscribed at 10:00 is kept by a tick at 10:04:30 and
                    ' cleared by the first tick after 10:05.
                    If deleteDate.Add(_DeleteDataTimespan) >= now Then Continue For
                    ' Clear diagram data cache to remove data for outdated diagrams
                    Dim deleteHash = kvp.Key
                    For Each dk In _DKDataDictionary
                        dk.Value.ClearDataForHash(deleteHash)
                    Next
                    diagramHashesToDelete.Add(deleteHash)
                Next

                For Each deleteHash In diagramHashesToDelete
                    _UnsubscribedDiagramHashes.Remove(deleteHash)
                    Dim msg = Resources.cleanup_hash_finished
                    Dim msg2 = String.Format(msg, deleteHash)
                    Console.WriteLine(msg2)
                Next
            End SyncLock
        End SyncLock

        Trace.WriteLine("Done cleaning old data")

        ' Throttles the second phase: with 30-second ticks it runs roughly on every tenth tick,
        ' measured from _LastCleanUpTick.
        Dim minCleanUpTimespan = TimeSpan.FromMinutes(5)
        Dim timespanSinceLastCleanUp As TimeSpan = now - _LastCleanUpTick
        If timespanSinceLastCleanUp <= minCleanUpTimespan Then Return

        Logging.LogInfo("Initiating diagram cleanup")
        'Get diagram data cleanup information
        'Perform data cleanup on currently subscribed diagrams
        SyncLock _SubscriberLock
            SyncLock _DKLock

                Dim cleanupInfo = CollectCleanupDataForSubscribedDiagrams()

                If AppSettings._DebuggerVersion AndAlso cleanupInfo IsNot Nothing AndAlso cleanupInfo.Count <> 0 Then
                    Dim cleanUpStringBuilder = GetSubscribedDiagramCleanUpInformationDump(cleanupInfo)
                    Logging.LogInfo(cleanUpStringBuilder.ToString)
                End If

                If cleanupInfo IsNot Nothing Then
                    For Each item In cleanupInfo
                        Dim dksName = item.DKSName
                        Dim diagram = item.Diagram
                        Dim cleanUpTo = item.CleanUpTo

                        Dim dkData As clsDKDiagramData = Nothing
                        ' A DK named in diagram settings may not be in the cache; such entries are
                        ' skipped instead of failing the cleanup.
                        If Not _DKDataDictionary.TryGetValue(dksName, dkData) Then Continue For
                        dkData.ClearOldDataForDiagram(diagram, cleanUpTo)
                    Next
                End If
            End SyncLock
        End SyncLock
        Logging.LogInfo("Daily diagram cleanup has finished")

        ' Only set after the second phase has run, so returning early in the throttle check leaves
        ' the previous time in place.
        _LastCleanUpTick = now
    End Sub

    ''' <summary>
    ''' Builds the cleanup list per pair of DK name and settings hash. Diagrams that override their
    ''' date ranges or have no FromDate protect their pairs from cleanup. Every other diagram
    ''' proposes FromDate minus two minutes, and equal pairs keep the earliest proposal. Example:
    ''' two diagrams with the same hash on one DK, FromDates 08:00 and 07:30, give one entry up to
    ''' 07:28. If a third diagram with that hash overrides its ranges, the pair is dropped entirely.
    ''' </summary>
    Private Function CollectCleanupDataForSubscribedDiagrams() As List(Of clsDiagramCleanUpInformation)
        Dim result As New List(Of clsDiagramCleanUpInformation)

        Dim cleanupDict As New Dictionary(Of clsGenericKeyVal(Of String, simonDiagramm2), Date)
        Dim subscribedDatakonfigs As New List(Of clsGenericKeyVal(Of String, simonDiagramm2))
        For Each diagram In _SubscribedDiagrams
            ' Captures the current diagram, so each pair records which diagram instance it came
            ' from.
            Dim createGKVObject As Func(Of String, clsGenericKeyVal(Of String, simonDiagramm2)) =
                Function(dksname) New clsGenericKeyVal(Of String, simonDiagramm2)(dksname, diagram)

            Dim settings = diagram.DiagramSettings
            If settings Is Nothing Then Continue For
            If settings.OverwriteFromAndToDateRanges Then
                For Each dksname In settings.DatakonfigCollection.Select(Function(x) x.DKSName)
                    subscribedDatakonfigs.Add(createGKVObject(dksname))
                Next
                Continue For
            End If

            If Not settings.FromDateHasBeenSet Then
                For Each dksname In settings.DatakonfigCollection.Select(Function(x) x.DKSName)
                    subscribedDatakonfigs.Add(createGKVObject(dksname))
                Next
                Continue For
            End If

            ' The two-minute margin keeps values just before the visible start, so the first point
            ' of the range is not lost to the cleanup.
            Dim cleanUpTo As Date = settings.FromDate.AddMinutes(-2)

            For Each dksname In settings.DatakonfigCollection.Select(Function(x) x.DKSName)
                Dim gkv = createGKVObject(dksname)
                ' Looked up with AreEntriesEqual rather than dictionary key equality, so pairs
                ' from different diagram instances with an equal settings hash merge into the
                ' first one added.
                Dim existingEntry = cleanupDict.Keys.FirstOrDefault(Function(x) AreEntriesEqual(x, gkv))
                If existingEntry IsNot Nothing Then
                    Dim oldDate = cleanupDict(existingEntry)
                    Dim newDate = If(oldDate < cleanUpTo, oldDate, cleanUpTo)
                    cleanupDict(existingEntry) = newDate
                Else
                    cleanupDict.Add(gkv, cleanUpTo)
                End If
            Next
        Next

        For Each keyValuePair In cleanupDict
            ' A single protecting diagram with an equal pair outweighs any number of diagrams
            ' proposing a cleanup date.
            Dim identicalEntry = subscribedDatakonfigs.Find(Function(x) AreEntriesEqual(x, keyValuePair.Key))
            If identicalEntry IsNot Nothing Then
                'Don't clean up data for this diagramm
                Continue For
            End If

            Dim dksname = keyValuePair.Key.Key
            Dim diagram = keyValuePair.Key.Value
            Dim cleanUpTo = keyValuePair.Value

            Dim cuinfo As New clsDiagramCleanUpInformation(dksname, diagram, cleanUpTo)
            result.Add(cuinfo)
        Next

        CollectCleanupDataForSubscribedDiagrams = result
    End Function

    ''' <summary>
    ''' Two pairs match when the DK names are equal (ordinal) and the diagrams report equal settings
    ''' hashes via SettingsHashEqualTo. Diagram identity is deliberately not compared.
    ''' </summary>
    Private Shared Function AreEntriesEqual(entry1 As clsGenericKeyVal(Of String, simonDiagramm2),
                                            entry2 As clsGenericKeyVal(Of String, simonDiagramm2)) As Boolean
        Return String.Equals(entry1.Key, entry2.Key) AndAlso entry1.Value.SettingsHashEqualTo(entry2.Value)
    End Function

    ''' <summary>
    ''' Formats the cleanup list for the debugger-version log. Each row is keyed as "DKSName
    ''' (diagram hash)" with the cleanup date in _DateTimeFormat, and is merged with a title row
    ''' before being rendered by DictionaryAsTable.
    ''' </summary>
    Private Function GetSubscribedDiagramCleanUpInformationDump(cleanupInfo As List(Of clsDiagramCleanUpInformation)) As StringBuilder
        Dim infoBuilder As New StringBuilder

        infoBuilder.AppendLine
        infoBuilder.AppendLine("Subscribed diagram datakonfigs scheduled for cleanup:")
        Dim infoDict = New Dictionary(Of String, String) From {{"DataKonfig (Diagram)", "Cleaning values up to"}}
        Dim infoDict2 = cleanupInfo _
                        .ToImmutableDictionary(Function(x As clsDiagramCleanUpInformation) _
                                                   $"{x.DKSName} ({x.Diagram.GetDiagramHash()})",
                                               Function(x As clsDiagramCleanUpInformation) _
                                                   x.CleanUpTo.ToString(_DateTimeFormat))
        infoDict = New Dictionary(Of String, String)(infoDict.Concat(infoDict2))

        infoBuilder.Append(DictionaryAsTable(infoDict))
        Return infoBuilder
    End Function

    ''' <summary>
    ''' SyncLock is re-entrant for the same thread, so AddDKToDataCache and RemoveDKFromDataCache
    ''' can call this while already holding _DKLock.
    ''' </summary>
    Public Function DataCacheContainsDK(dksname As String) As Boolean
        SyncLock _DKLock
            DataCacheContainsDK = _DKDataDictionary.ContainsKey(dksname)
        End SyncLock
    End Function

    ''' <summary>
    ''' Keyed by sName, so a second DK object with the same name is ignored. In that case no second
    ''' ValueChanged handler is attached, and values of that object are never routed.
    ''' </summary>
    Public Sub AddDKToDataCache(dk As clsDataKonfig)
        SyncLock _DKLock
            If DataCacheContainsDK(dk.sName) Then Return

            Dim dkDiagramData As New clsDKDiagramData(dk)
            _DKDataDictionary.Add(dk.sName, dkDiagramData)
            AddHandler dk.ValueChanged, AddressOf DKPropertyChangedHandler
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes both the cached data and the value-change handler, so no further live values for
    ''' this DK reach the cache.
    ''' </summary>
    Public Sub RemoveDKFromDataCache(dk As clsDataKonfig)
        SyncLock _DKLock
            Dim dksname = dk.sName
            If Not DataCacheContainsDK(dksname) Then Return
            _DKDataDictionary.Remove(dksname)
            RemoveHandler dk.ValueChanged, AddressOf DKPropertyChangedHandler
        End SyncLock
    End Sub

    Public Sub ClearDiagramData()
        SyncLock _DKLock
            For Each dkvp In _DKDataDictionary
                Dim dkData = dkvp.Value
                dkData.ClearAllData()
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the cached values per DK name for the diagram. A DK missing from the cache yields an
    ''' empty list rather than a failure, unlike TryGetDiagramData. With onlyVisible, hidden
    ''' datakonfigs are left out.
    ''' </summary>
    Public Function GetDiagramData(diagram As simonDiagramm2, Optional onlyVisible As Boolean = False) As Dictionary(Of String, List(Of clsValueDate))
        If diagram Is Nothing Then Return Nothing
        Dim settings = diagram.DiagramSettings
        If settings Is Nothing Then Return Nothing

        Dim result = New Dictionary(Of String, List(Of clsValueDate))
        SyncLock _DKLock
            For Each datakonfig In settings.DatakonfigCollection
                If onlyVisible AndAlso datakonfig.IsHidden Then Continue For

                Dim dksname = datakonfig.DKSName
                Dim datalist = GetDataCacheData(dksname, diagram)
                result.Add(dksname, datalist)
            Next
        End SyncLock

        GetDiagramData = result
    End Function

    ''' <summary>
    ''' Same lookup as GetDiagramData, but keyed by the clsDiagramDataKonfig object, so callers keep
    ''' access to per-series settings alongside the values.
    ''' </summary>
    Public Function GetAdvancedDiagramData(diagram As simonDiagramm2,
                                           Optional onlyVisible As Boolean = False) _
        As Dictionary(Of clsDiagramDataKonfig, List(Of clsValueDate))
        If diagram Is Nothing Then Return Nothing
        Dim settings = diagram.DiagramSettings
        If settings Is Nothing Then Return Nothing

        Dim result = New Dictionary(Of clsDiagramDataKonfig, List(Of clsValueDate))
        SyncLock _DKLock
            For Each datakonfig In settings.DatakonfigCollection
                If onlyVisible AndAlso datakonfig.IsHidden Then Continue For

                Dim dksname = datakonfig.DKSName
                Dim datalist = GetDataCacheData(dksname, diagram)
                result.Add(datakonfig, datalist)
            Next
        End SyncLock

        GetAdvancedDiagramData = result
    End Function

    ''' <summary>
    ''' An unknown DK name yields a new empty list, so callers can always iterate the result.
    ''' </summary>
    Public Function GetDataCacheData(dksname As String, diagram As simonDiagramm2) As List(Of clsValueDate)
        SyncLock _DKLock
            If _DKDataDictionary.ContainsKey(dksname) Then
                Dim dKDiagramData = _DKDataDictionary(dksname)
                Return dKDiagramData.GetData(diagram)
            End If
        End SyncLock
        Return New List(Of clsValueDate)
    End Function

    ''' <summary>
    ''' All-or-nothing: if any DK of the diagram is missing from the cache, the whole result is
    ''' discarded and Nothing is returned. SubscribeWithDiagram relies on this to fall back to a
    ''' host request instead of showing partial data.
    ''' </summary>
    Public Function TryGetDiagramData(
        diagram As simonDiagramm2,
        ByRef diagramData As Dictionary(Of String, List(Of clsValueDate))) _
        As Boolean
        If diagram Is Nothing Then Return False
        Dim settings = diagram.DiagramSettings
        If settings Is Nothing Then Return False

        Dim result = New Dictionary(Of String, List(Of clsValueDate))
        Dim errorOccured As Boolean = False
        SyncLock _DKLock
            For Each datakonfig In settings.DatakonfigCollection
                Dim dksname = datakonfig.DKSName
                Dim data As List(Of clsValueDate) = Nothing
                If TryGetDataCacheData(dksname, diagram, data) Then
                    result.Add(dksname, data)
                Else
                    errorOccured = True
                    Exit For
                End If
            Next
        End SyncLock

        If errorOccured Then
            diagramData = Nothing
            Return False
        End If

        diagramData = result
        Return True
    End Function

    ''' <summary>
    ''' Distinguishes an unknown DK (False, data Nothing) from a known DK whose list for this
    ''' diagram may be empty (True).
    ''' </summary>
    Public Function TryGetDataCacheData(dksname As String,
                                        diagram As simonDiagramm2,
                                        ByRef data As List(Of clsValueDate)) As Boolean
        SyncLock _DKLock
            If _DKDataDictionary.ContainsKey(dksname) Then
                Dim dKDiagramData = _DKDataDictionary(dksname)
                data = dKDiagramData.GetData(diagram)
                Return True
            End If
        End SyncLock
        data = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Reverses SubscribeWithDiagram. The update-request handler is detached before the
    ''' subscription check, so even an unsubscribed diagram stops feeding requests here. The hash is
    ''' queued for delayed deletion only when the last diagram with that hash leaves. Cached DK
    ''' entries themselves stay in _DKDataDictionary.
    ''' </summary>
    Public Sub UnsubscribeWithDiagram(diagram As simonDiagramm2)
        SyncLock _SubscriberLock
            If diagram Is Nothing Then Return
            Dim settings As clsDiagramSettings = diagram.DiagramSettings
            If settings Is Nothing Then Return
            Console.WriteLine(Resources.unsubscribe_diagram_settings_hash,
                              settings.SettingsHash)

            RemoveHandler diagram.UpdateDataRangeRequest, AddressOf DiagramUpdateRequestHandler

            Dim settingsHash = settings.SettingsHash
            If Not _SubscribedDiagrams.Contains(diagram) Then Return

            'Remove diagram from _SubscribedDiagrams
            _SubscribedDiagrams.Remove(diagram)
            For Each datakonfig In settings.DatakonfigCollection
                Dim dksname = datakonfig.DKSName
                ' A DK name may already have been dropped when another diagram with the same DK
                ' left first.
                If Not _SubscribedDKToDiagramDictionary.ContainsKey(dksname) Then Continue For
                _SubscribedDKToDiagramDictionary(dksname).Remove(diagram)
                If _SubscribedDKToDiagramDictionary(dksname).Count = 0 Then
                    _SubscribedDKToDiagramDictionary.Remove(dksname)
                End If
            Next
            If Not _SubscribedSettingsHashesDiagramDict.ContainsKey(settingsHash) Then Return

            'Remove diagram from _SubscribedSettingsHashesDiagramDict
            _SubscribedSettingsHashesDiagramDict(settingsHash).Remove(diagram)
            ' While other diagrams still share the hash, their cached data must stay, so nothing
            ' is queued for deletion.
            If Not _SubscribedSettingsHashesDiagramDict(settingsHash).Count = 0 Then Return

            ' The time recorded here starts the _DeleteDataTimespan window checked by the cleanup
            ' tick. Subscribing again with this hash inside the window removes the entry.
            _UnsubscribedDiagramHashes.Add(settingsHash, Date.Now)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Converts the DK's latest value into a clsValueDate, with bool and integer values carried as
    ''' Double, and hands it to every subscribed diagram showing that DK. Exceptions are logged
    ''' instead of reaching the code that raised ValueChanged.
    ''' </summary>
    Private Sub DKPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        Try
            If TypeOf sender IsNot clsDataKonfig Then Exit Sub
            Dim dk As clsDataKonfig = CType(sender, clsDataKonfig)
            Dim dksname = dk.sName

            'Get last value
            Dim lastvalue As Double = 0
            Select Case dk.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    lastvalue = dk.lastvaluebool(True, 1)
                Case clsDataKonfig.DataKonfigTyp._Integer
                    lastvalue = dk.lastvalueint(True, 1)
                Case Else
                    lastvalue = dk.lastvaluenumeric(True, 1)
            End Select

            'Set last value
            Dim tempValuedate As New clsValueDate
            tempValuedate.Datum = dk.lastvalueupdate(True, 1)
            tempValuedate.refID = dk.ID
            tempValuedate.WertNumeric = lastvalue
            tempValuedate.DataType = dk.valuetyp
            Dim valueDate = tempValuedate

            ' The diagram list is copied under _SubscriberLock and processed afterwards, so
            ' _SubscriberLock is not held while UpdateNewLastValue takes _DKLock.
            Dim affectedDiagrams = New List(Of simonDiagramm2)
            SyncLock _SubscriberLock
                If _SubscribedDKToDiagramDictionary.ContainsKey(dksname) Then
                    affectedDiagrams.AddRange(_SubscribedDKToDiagramDictionary(dksname))
                End If
            End SyncLock

            For Each diagram In affectedDiagrams
                Dim diagramSettings = diagram.DiagramSettings
                If diagramSettings Is Nothing Then Continue For
                If diagramSettings.ShowLiveChanges OrElse diagramSettings.OnlyLastValue Then
                    ' Only update diagram control with new data if live changes are active or the diagram is used as 
                    ' a status display
                    UpdateNewLastValue(diagram, dk, valueDate)
                End If
            Next
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub HandleDiagramBehaviourChanges(diagram As simonDiagramm2, settings As clsDiagramSettings)
        If settings Is Nothing OrElse diagram Is Nothing Then Return
        HandleDiagramRefreshTimerSetting(diagram, settings)
    End Sub

    ''' <summary>
    ''' Keeps membership in _RefreshingDiagrams in step with RefreshTimerHasBeenSet.
    ''' DisableRefreshTimer and the timespan are only checked at tick time, so changing them needs
    ''' no call here.
    ''' </summary>
    Private Sub HandleDiagramRefreshTimerSetting(diagram As simonDiagramm2, settings As clsDiagramSettings)
        If settings Is Nothing OrElse diagram Is Nothing Then Return
        SyncLock _RefreshingDiagramsLock
            If settings.RefreshTimerHasBeenSet Then
                If Not _RefreshingDiagrams.Contains(diagram) Then _RefreshingDiagrams.Add(diagram)
            Else
                If _RefreshingDiagrams.Contains(diagram) Then _RefreshingDiagrams.Remove(diagram)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Appends the item to the diagram's cached data for this DK, then pushes that DK's whole
    ''' cached list, trimmed by MaxDataLimit, to the diagram control. Both steps run under _DKLock,
    ''' so no fetch can replace the cache between them.
    ''' </summary>
    Private Sub UpdateNewLastValue(diagram As simonDiagramm2,
                                   dk As clsDataKonfig, dataItem As clsValueDate)
        If diagram Is Nothing Then Return
        If dk Is Nothing Then Return
        If dataItem Is Nothing Then Return

        SyncLock _DKLock
            If _DKDataDictionary.ContainsKey(dk.sName) Then
                Dim dkDiagramData = _DKDataDictionary(dk.sName)
                If dkDiagramData Is Nothing Then Return
                dkDiagramData.AddSingleDataItem(diagram, dataItem)

                'Update values in diagram if diagrams are allowed to handle live changes and called to fulfill a status 
                'display role
                Dim data = dkDiagramData.GetData(diagram)
                UpdateDiagramControl(diagram, dk.sName, data)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Pushes one DK's list only when data is given. A diagram without a current control is
    ''' skipped, while the cache itself was already updated by the caller.
    ''' </summary>
    Private Sub UpdateDiagramControl(diagram As simonDiagramm2,
                                     Optional dksname As String = Nothing,
                                     Optional data As List(Of clsValueDate) = Nothing)
        If diagram Is Nothing Then Return
        Dim diagramControl = diagram.CurrentDiagramControl
        If diagramControl Is Nothing Then Return
        Dim settings = diagram.DiagramSettings
        If settings Is Nothing Then Return

        If data IsNot Nothing Then
            Dim adjustedData = AdjustMaxDataCount(data, settings)
            diagramControl.UpdateData(dksname, adjustedData, False)
        End If
    End Sub

    ''' <summary>
    ''' Pushes all DK lists at once after a host fetch, each trimmed by AdjustMaxDataCount. values
    ''' must not be Nothing.
    ''' </summary>
    Private Sub UpdateDiagramControl(
        diagram As simonDiagramm2, values As Dictionary(Of String, List(Of clsValueDate)))
        If diagram Is Nothing Then Return
        Dim diagramControl = diagram.CurrentDiagramControl
        If diagramControl Is Nothing Then Return
        Dim settings = diagram.DiagramSettings
        If settings Is Nothing Then Return

        Dim adjustedValues = values.ToDictionary(Function(x) x.Key, Function(x) AdjustMaxDataCount(x.Value, settings))

        diagramControl.UpdateData(adjustedValues)
    End Sub

    ''' <summary>
    ''' Keeps the newest MaxDataLimit items in their original order. Example: ten values with a
    ''' limit of 3 return items 8, 9 and 10. An unset limit, or one below 1, returns the same list
    ''' object unchanged.
    ''' </summary>
    Private Function AdjustMaxDataCount(values As List(Of clsValueDate), settings As clsDiagramSettings) As List(Of clsValueDate)
        If settings Is Nothing Then Return values
        If Not settings.MaxDataLimitHasBeenSet Then Return values
        If settings.MaxDataLimit < 1 Then Return values
        Return values.AsEnumerable.Reverse.Take(settings.MaxDataLimit).Reverse.ToList
    End Function

    ''' <summary>
    ''' Replaces this diagram's cached items per DK with freshly fetched lists. DKs absent from
    ''' either the fetch result or the cache are skipped, so the cache is never extended with new DK
    ''' names here.
    ''' </summary>
    Private Sub UpdateLastDiagramData(
        diagram As simonDiagramm2, data As Dictionary(Of String, List(Of clsValueDate)))
        If diagram Is Nothing OrElse data Is Nothing Then Return
        Dim datakonfigs = diagram.DiagramSettings.DatakonfigCollection.ToList

        SyncLock _DKLock
            For Each datakonfig In datakonfigs
                Dim dksname = datakonfig.DKSName
                If Not data.ContainsKey(dksname) Then Continue For
                If Not _DKDataDictionary.ContainsKey(dksname) Then Continue For
                Dim dkData = data(dksname)
                Dim diagramData = _DKDataDictionary(dksname)
                If diagramData Is Nothing Then Continue For
                diagramData.ReplaceDataItems(diagram, dkData, Nothing, Nothing)
            Next
        End SyncLock
    End Sub

#Region "Dump stuff"

    ''' <summary>
    ''' Output only appears in debugger builds, but the three sections are still built on every
    ''' cleanup tick.
    ''' </summary>
    Private Sub DumpCurrentStorageInformation()
        Dim stringBuilder As New StringBuilder
        Dim headerChar As Char = "-"c
        Dim headlineLength As Integer = 50
        Dim headerString As String = New String(headerChar, headlineLength)

        stringBuilder.AppendLine(Resources.dump_current_diagram_storage)

        stringBuilder.AppendLine()
        stringBuilder.Append(GetRefreshingDiagramDump())
        stringBuilder.Append(GetStoredDiagramSettingHashesDump())
        stringBuilder.Append(GetUnsubscriberDump())

        If AppSettings._DebuggerVersion Then Debug.WriteLine(stringBuilder.ToString)
    End Sub

    ''' <summary>
    ''' Lists each refreshing diagram by hash with the time it next becomes due, which is
    ''' LastDataUpdate plus RefreshTimerTimespan, the same sum the refresh tick compares against
    ''' now.
    ''' </summary>
    Private Function GetRefreshingDiagramDump() As StringBuilder
        Dim result As New StringBuilder
        result.AppendLine(Resources.diagram_refresh)

        Dim refreshingDiagramsCopy As List(Of simonDiagramm2) = Nothing

        SyncLock _RefreshingDiagramsLock
            If _RefreshingDiagrams Is Nothing OrElse _RefreshingDiagrams.Count = 0 Then
                result.AppendLine(Resources.has_no_refreshing_diagrams)
                result.AppendLine()
                Return result
            Else
                refreshingDiagramsCopy = New List(Of simonDiagramm2)(_RefreshingDiagrams)
            End If
        End SyncLock

        Dim infoDict = New Dictionary(Of String, String)
        infoDict.Add(Resources.diagram_hash, Resources.next_refresh)
        For Each diagram In refreshingDiagramsCopy
            Dim settings = diagram.DiagramSettings
            If settings Is Nothing Then Continue For

            Dim timespan = settings.RefreshTimerTimespan
            Dim lastRefreshDate = settings.LastDataUpdate
            Dim nextCleanUpDate = lastRefreshDate + timespan

            Dim hash = diagram.GetDiagramHash().ToString
            ' Diagrams with equal hashes share a row; only the first one found is listed.
            If infoDict.ContainsKey(hash) Then Continue For
            infoDict.Add(hash, nextCleanUpDate.ToString(_DateTimeFormat))
        Next

        result.Append(DictionaryAsTable(infoDict))
        Return result
    End Function

    ''' <summary>
    ''' One row per settings hash, showing how many diagrams share it and their Guids in brackets.
    ''' Zero-count rows come from lists emptied by UnsubscribeWithDiagram.
    ''' </summary>
    Private Function GetStoredDiagramSettingHashesDump() As StringBuilder
        Dim result As New StringBuilder
        result.AppendLine(Resources.stored_diagram_hashes)

        Dim infoDict As New Dictionary(Of String, String) From {
            {Resources.settings_hash, Resources.no_subscribed_diagram_count}}
        SyncLock _SubscriberLock
            If _SubscribedSettingsHashesDiagramDict.Count = 0 Then
                result.AppendLine(Resources.no_stored_hashes)
                result.AppendLine()
                Return result
            End If

            For Each kvp In _SubscribedSettingsHashesDiagramDict
                Dim settingsHash = kvp.Key
                Dim thisDiagramsList = kvp.Value
                Dim diagramGuidString As String
                If thisDiagramsList.Count = 0 Then
                    diagramGuidString = ""
                Else
                    diagramGuidString = String.Join(" ", thisDiagramsList.Select(Function(x) $"[{x.Guid}]"))
                End If
                Dim lineEndString = diagramGuidString
                infoDict.Add(settingsHash.ToString(), $"{thisDiagramsList.Count} {lineEndString}")
            Next
        End SyncLock

        result.Append(DictionaryAsTable(infoDict))

        GetStoredDiagramSettingHashesDump = result
    End Function

    ''' <summary>
    ''' Shows when each unsubscribed hash becomes eligible for deletion, which is the unsubscribe
    ''' time plus _DeleteDataTimespan. Both locks are taken in the usual order.
    ''' </summary>
    Private Function GetUnsubscriberDump() As StringBuilder
        Dim result As New StringBuilder
        result.AppendLine(Resources.unsubscribed_diagram_hashes)

        Dim infoDict = New Dictionary(Of String, String)
        infoDict.Add(Resources.diagram_hash, Resources.next_cleanup)
        SyncLock _SubscriberLock
            SyncLock _DKLock

                If _UnsubscribedDiagramHashes.Count = 0 Then
                    result.AppendLine(Resources.no_unsubscribed_diagrams)
                    result.AppendLine()
                    Return result
                End If

                For Each kvp In _UnsubscribedDiagramHashes
                    Dim hash = kvp.Key
                    Dim deletionDate = kvp.Value
                    Dim nextCleanUpDate = deletionDate + _DeleteDataTimespan

                    infoDict.Add(hash.ToString(), nextCleanUpDate.ToString(_DateTimeFormat))
                Next
            End SyncLock
        End SyncLock

        result.Append(DictionaryAsTable(infoDict))
        Return result
    End Function

    ''' <summary>
    ''' Renders key/value pairs as two padded columns in key order. The first row is followed by a
    ''' dashed separator: key width plus 2 dashes, then "| ", then value width plus 5 dashes, so a
    ''' 10-character key column gets 12 dashes.
    ''' </summary>
    Private Function DictionaryAsTable(infoDict As Dictionary(Of String, String)) As StringBuilder
        Dim result As New StringBuilder

        Dim columnWidth = GetSuggestedDumpColumnSize(infoDict)
        Dim columnWidthKey = columnWidth.Item1
        Dim columnWidthValue = columnWidth.Item2
        Dim headlineWritten As Boolean = False
        For Each infoLine In infoDict.OrderBy(Function(x) x.Key)
            Dim dictKey = infoLine.Key.SizeStringToLength(columnWidthKey, " "c, False)
            Dim dictValue = infoLine.Value.SizeStringToLength(columnWidthValue, " "c, False)
            If Not headlineWritten Then
                result.AppendLine($" {dictKey} | {dictValue}")
                result.AppendLine($"{New String("-"c, columnWidthKey + 2)}| {New String("-"c, columnWidthValue + 5)}")
                headlineWritten = True
            Else
                result.AppendLine($" {dictKey} | {dictValue}")
            End If
        Next

        result.AppendLine()
        Return result
    End Function

    ''' <summary>
    ''' Returns the longest key and the longest value. Max throws on an empty sequence, and every
    ''' caller seeds its dictionary with one row before calling DictionaryAsTable.
    ''' </summary>
    Private Function GetSuggestedDumpColumnSize(valueDictionary As Dictionary(Of String, String)) As (Integer, Integer)
        Dim maxKeyLength As Integer = valueDictionary.Select(Function(x) x.Key).Max(Function(x) x.Length)
        Dim maxValueLength As Integer = valueDictionary.Select(Function(x) x.Value).Max(Function(x) x.Length)

        Return (maxKeyLength, maxValueLength)
    End Function

#End Region

    ''' <summary>
    ''' Moves the refresh onto a pool thread, so the dispatcher tick that started it is not held up
    ''' by the host round trip.
    ''' </summary>
    Private Async Sub StartUpdateTaskAsync(diagram As simonDiagramm2,
                                           settings As clsDiagramSettings,
                                           refreshBehaviour As RefreshBehaviour)
        Await Task.Run(Sub() RefreshUpdateAsync(diagram, settings, refreshBehaviour))
    End Sub

    ''' <summary>
    ''' Only RefreshBehaviour.All triggers a fetch of the diagram's configured range. Errors are
    ''' logged here, since nothing awaits this method.
    ''' </summary>
    Private Async Sub RefreshUpdateAsync(
        diagram As simonDiagramm2, settings As clsDiagramSettings, refreshBehaviour As RefreshBehaviour)
        If diagram Is Nothing Then Return

        Dim dataChanged As Boolean
        Try
            Select Case refreshBehaviour
                Case RefreshBehaviour.All
                    dataChanged = Await UpdateAllDiagramValuesAsync(diagram, settings)
                Case RefreshBehaviour.Missing
                Case Else

            End Select
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Registers the diagram in all subscription maps and adds any newly seen DK to the cache. It
    ''' then either reuses cached data or requests it from the host. Cached data is tried when
    ''' another diagram with the same hash is already subscribed or the hash was still awaiting
    ''' deletion. Example: a hash unsubscribed at 10:00 and subscribed again at 10:03 reuses its
    ''' data; at 10:06 it would already have been cleared. A diagram that is already subscribed
    ''' returns without changes.
    ''' </summary>
    Public Async Sub SubscribeWithDiagram(diagram As simonDiagramm2)
        If diagram Is Nothing Then Return
        Dim settings As clsDiagramSettings = diagram.DiagramSettings
        If settings Is Nothing Then Return
        Dim settingsHash As Integer = settings.SettingsHash
        Dim subscribeString = Resources.subscribe_diagram_settings_hash
        Dim subscribeString2 = String.Format(subscribeString,
                                             settingsHash)
        Console.WriteLine(subscribeString2)
        Dim hashUnsubscribed = False
        Dim requestDiagramData As Boolean = False
        SyncLock _SubscriberLock
            If _SubscribedDiagrams.Contains(diagram) Then Return
            If _UnsubscribedDiagramHashes.ContainsKey(settingsHash) Then
                Console.WriteLine(Resources.diagram_already_subscribed)
                hashUnsubscribed = True
                _UnsubscribedDiagramHashes.Remove(settingsHash)
            End If

            _SubscribedDiagrams.Add(diagram)
            If _SubscribedSettingsHashesDiagramDict.ContainsKey(settingsHash) Then
                _SubscribedSettingsHashesDiagramDict(settingsHash).Add(diagram)
                ' A count of one means this diagram is the only holder of the hash, so no other
                ' diagram can have filled the cache for it.
                If _SubscribedSettingsHashesDiagramDict(settingsHash).Count > 1 Then requestDiagramData = True
            Else
                _SubscribedSettingsHashesDiagramDict.Add(settingsHash, New List(Of simonDiagramm2) From {diagram})
            End If

            AddHandler diagram.UpdateDataRangeRequest, AddressOf DiagramUpdateRequestHandler
            For Each datakonfig In settings.DatakonfigCollection
                Dim dksname = datakonfig.DKSName
                Dim dkActual = datakonfig.DK
                If _SubscribedDKToDiagramDictionary.ContainsKey(dksname) Then
                    _SubscribedDKToDiagramDictionary(dksname).Add(diagram)
                Else
                    _SubscribedDKToDiagramDictionary.Add(dksname, New List(Of simonDiagramm2) From {diagram})
                    ' Add the DK to the internal Datakonfig cache
                    AddDKToDataCache(dkActual)
                End If
            Next
        End SyncLock

        Dim placeholderDiagramData As Boolean = True
        Dim existingDiagramData As Dictionary(Of String, List(Of clsValueDate)) = Nothing
        If requestDiagramData OrElse hashUnsubscribed Then
            ' TryGetDiagramData fails if any DK of the diagram is not cached, and that case falls
            ' back to a full host request below.
            If TryGetDiagramData(diagram, existingDiagramData) Then placeholderDiagramData = False
        End If

        If placeholderDiagramData Then
            Console.WriteLine(Resources.request_host_data)
            Await UpdateAllDiagramValuesAsync(diagram, settings)
        Else
            Console.WriteLine(Resources.reuse_existing_data)
            UpdateDiagramControl(diagram, existingDiagramData)
        End If

        'Determine based on settings if a refresh timer should be started/stopped for this diagram
        HandleDiagramRefreshTimerSetting(diagram, settings)
    End Sub
    ''' <summary>
    ''' Data requests fetch the range given in the event arguments rather than the one in the
    ''' settings. Behaviour requests only update refresh-timer membership. Unset and
    ''' DataAndBehaviour trigger nothing here.
    ''' </summary>
    Private Async Sub DiagramUpdateRequestHandler(sender As Object, e As DiagramUpdateRequestEventArgs)
        Dim settings = e.DiagramSettings
        If settings Is Nothing Then Return
        If Not TypeOf sender Is simonDiagramm2 Then Return
        Dim diagram = CType(sender, simonDiagramm2)

        Select Case e.UpdateBehaviour
            Case DiagramDataUpdateBehaviour.Unset
            Case DiagramDataUpdateBehaviour.Data
                Dim fromDate = e.UpdateFromDate
                Dim toDate = e.UpdateToDate
                Await UpdateAllDiagramValuesAsync(diagram, settings, fromDate, toDate)
            Case DiagramDataUpdateBehaviour.Behaviour
                HandleDiagramBehaviourChanges(diagram, settings)
            Case DiagramDataUpdateBehaviour.DataAndBehaviour
        End Select
    End Sub

    ''' <summary>
    ''' Fetches the range stored in the settings. OnlyLastValue diagrams report success without a
    ''' fetch; they receive values only through DKPropertyChangedHandler.
    ''' </summary>
    Private Async Function UpdateAllDiagramValuesAsync(diagram As simonDiagramm2,
                                                       settings As clsDiagramSettings) As Task(Of Boolean)
        If settings Is Nothing OrElse diagram Is Nothing Then Return False
        If settings.OnlyLastValue Then Return True

        Dim fromDate = settings.FromDate
        Dim toDate = settings.ToDate

        Dim result = Await RequestDiagramValuesAsync(diagram, fromDate, toDate)
        Return result
    End Function

    ''' <summary>
    ''' Same as the overload above, but with an explicit range from an update request.
    ''' </summary>
    Private Async Function UpdateAllDiagramValuesAsync(diagram As simonDiagramm2,
                                                       settings As clsDiagramSettings,
                                                       fromDate As Date,
                                                       toDate As Date) As Task(Of Boolean)
        If settings Is Nothing OrElse diagram Is Nothing Then Return False
        If settings.OnlyLastValue Then Return True
        Dim result = Await RequestDiagramValuesAsync(diagram, fromDate, toDate)
        Return result
    End Function

    ''' <summary>
    ''' Requests every DK's values for the range in parallel and waits for all of them. It then
    ''' replaces the cache, pushes the data to the control and stamps LastDataUpdate. If any request
    ''' faults, the exception leaves before these steps, so neither cache, control nor timestamp
    ''' changes. Returns False when the diagram has no control, no sender is available, or an update
    ''' for this diagram is already running.
    ''' </summary>
    Private Async Function RequestDiagramValuesAsync(
        diagram As simonDiagramm2, fromDate As Date, toDate As Date) As Task(Of Boolean)

        If diagram Is Nothing OrElse diagram.DiagramSettings Is Nothing Then Return False

        'Build data dictionary for targets in current diagram settings' data range
        Dim settings = diagram.DiagramSettings
        Dim diagramControl = diagram.CurrentDiagramControl
        If settings Is Nothing OrElse diagramControl Is Nothing Then Return False

        ' Passed to each request as its upper wait limit, so one unanswered DK cannot hold the
        ' whole update indefinitely.
        Const maxSingleRequestTimeout As Double = 60 '60 secs per value request (at max)

        Dim cancellationTokenSource = New CancellationTokenSource
        Dim cancellationToken = cancellationTokenSource.Token
        Dim websocketSender = _Cache.WebsocketSender
        If websocketSender Is Nothing Then
            Logging.LogInfo($"{NameOf(RequestDiagramValuesAsync)}: Websocket sender was null")
            Return False
        End If

        SyncLock diagram.UpdateLock
            ' At most one update per diagram runs at a time; a second caller gets False instead of
            ' queueing behind the first.
            If diagram.DataUpdateActive Then Return False
            ' Any earlier token source is cancelled before being replaced, so requests tied to it
            ' can end.
            diagram.DataUpdateCancellationTokenSource?.Cancel()
            diagram.DataUpdateCancellationTokenSource = cancellationTokenSource
            diagram.DataUpdateActive = True
        End SyncLock

        Try
            Dim requestTasks As New Dictionary(Of String, Task(Of List(Of clsValueDate)))
            For Each datakonfig In settings.DatakonfigCollection
                Dim dksname = datakonfig.DKSName
                Dim task = System.Threading.Tasks.Task.Run(Function()
                                        Return websocketSender.
                                                   RequestDiagramDataAndWaitForResult(dksname,
                                                                                      fromDate, toDate,
                                                                                      cancellationToken,
                                                                                      maxSingleRequestTimeout)
                                    End Function, cancellationToken)
                requestTasks.Add(dksname, task)
            Next

            Await Task.WhenAll(requestTasks.Select(Function(x) x.Value))
            ' Result is safe to read here without blocking, because WhenAll has already completed
            ' every task.
            Dim values = requestTasks.ToDictionary(Function(x) x.Key, Function(x) x.Value.Result)

            ' The cache is replaced before the control is updated, so live values arriving
            ' afterwards are appended to the fresh data.
            UpdateLastDiagramData(diagram, values)
            UpdateDiagramControl(diagram, values)

            settings.LastDataUpdate = Date.Now

            Return True
        Finally
            SyncLock diagram.UpdateLock
                ' The flag is cleared only if no newer update installed its own token source
                ' meanwhile, so one update cannot release another's guard.
                If diagram.DataUpdateCancellationTokenSource Is cancellationTokenSource Then
                    diagram.DataUpdateActive = False
                End If
            End SyncLock
        End Try
    End Function
End Class

