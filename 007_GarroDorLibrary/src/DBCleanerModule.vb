Imports GarroDor.SIMON_Common
Imports GarroDor.Common
Imports SIMON
Imports SiMon_Classes

Public Class DBCleanerModule
	Inherits SiMonModuleBase


	Private ReadOnly _DbCache As IDBCache

	Private _IsWorking As Boolean = False
	Private _CleaningBW As System.ComponentModel.BackgroundWorker
	''' <summary>
	''' Global number of history values to keep per DK, filled by ParseDBCleanerSettings; -1 means
	''' the setting was absent or unparsable, and DoCleaning then relies on each DK's own
	''' MaxHistoryCount.
	''' </summary>
	Private _DKValuesToKeep As Long = -1

	''' <summary>
	''' Fires every minute once CopiedLoad starts it; each tick triggers an incremental run over
	''' changed DKs only.
	''' </summary>
	Private _CleaningTimer As New System.Timers.Timer


	Sub New(ByVal cacheinstance As clsCacheBase, dbCache As IDBCache)
		MyBase.New(cacheinstance)
		Me.ModuleID = SiMonModuleID.DBCleaner
		Me.InitOrderNumber = 12
		Me.SystemName = "[DBCleaner]"

		Me._DbCache = dbCache
	End Sub

#Region "Module Specification"
	Public Overrides Property ModuleID As SiMonModuleID

	Public Overrides Property InitOrderNumber As Long

	Public Overrides Property SystemName As String

#End Region

	''' <summary>
	''' Runs only when the cache flag DBCleanerIstAktiv is 1; otherwise neither the worker nor the
	''' timer is created and no cleaning ever happens.
	''' </summary>
	Private Sub CopiedLoad()
		Try
			Dim myCache As clsCache = HostCacheInstance
			LogInfoForHostStartUpAndPush($"{SystemName} init")
			If myCache.DBCleanerIstAktiv <> 1 Then
				LogInfoForHostStartUpAndPush($"{SystemName} disabled via system settings")
				Exit Sub
			End If
			_IsWorking = True


			Me._CleaningBW = New System.ComponentModel.BackgroundWorker()
			Me._CleaningBW.WorkerSupportsCancellation = True

			AddHandler Me._CleaningBW.DoWork, AddressOf Me.CleaningBW_DoWork
			AddHandler _CleaningTimer.Elapsed, AddressOf Me.CleaningTimer_Tick
			' The first run passes True, so it sweeps every DK once at load; later timer runs pass
			' False.
			Me._CleaningBW.RunWorkerAsync(True)

			_CleaningTimer.Interval = New TimeSpan(0, 1, 0).TotalMilliseconds
			_CleaningTimer.Start()


			LogInfoForHostStartUpAndPush($"{SystemName} init done")
		Catch ex As Exception
			LogErrorForHostStartUpAndPush(ex)
		End Try
	End Sub

	''' <summary>
	''' Cancellation is cooperative: a running sweep stops only at its next per-DK
	''' CancellationPending check, so the DK being cleaned is finished first.
	''' </summary>
	Private Sub CopiedUnLoad()
		Try

			_IsWorking = False
			_CleaningTimer.Stop()
			RemoveHandler _CleaningTimer.Elapsed, AddressOf Me.CleaningTimer_Tick
			If Me._CleaningBW IsNot Nothing Then
				Me._CleaningBW.CancelAsync()
				RemoveHandler Me._CleaningBW.DoWork, AddressOf Me.CleaningBW_DoWork
			End If

		Catch ex As Exception
			LogError(ex)
		End Try
	End Sub

	''' <summary>
	''' For example, "5x24" (or "5X24") splits into "5" and "24", giving DKMaxHistoryCount 50 and
	''' _DKValuesToKeep 240; any missing "x" or non-numeric part leaves both values untouched.
	''' </summary>
	Private Sub ParseDBCleanerSettings()
		Dim myCache As clsCache = HostCacheInstance

		Dim cfgString As String = HostSettings.Settings.DBCleaner

		If String.IsNullOrWhiteSpace(cfgString) Then Return

		If Not cfgString.Contains("x"c, StringComparison.CurrentCultureIgnoreCase) Then Return

		Dim tempSplitString() As String = System.Text.RegularExpressions.Regex.Split(cfgString, "x", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

		If tempSplitString.Length < 2 Then Return

		Dim tempMin As Long = 0
		Dim tempHours As Long = 0

		If Not Long.TryParse(tempSplitString(0), tempMin) Then Return
		If Not Long.TryParse(tempSplitString(1), tempHours) Then Return

		' For clients, we make sure that the DK-History cleaning will be ignored by the DPE-History cleaning.
		myCache.DKMaxHistoryCount = tempMin * 10
		_DKValuesToKeep = tempSplitString(1) * 10
	End Sub


	''' <summary>
	''' The number kept comes from the DK's own MaxHistoryCount when it is above 0, else from
	''' _DKValuesToKeep. For example, a global 240 and a DK MaxHistoryCount of 100 keeps 100; a DK
	''' with 0 keeps 240.
	''' </summary>
	Private Sub DoCleaning(_myDK As clsDataKonfig)
		Try
			Dim myCache As clsCache = HostCacheInstance

			If _myDK.Revisionssicher = 1 Then Return

			Dim tempMinCleaningValue As Long = 0

			If _DKValuesToKeep <> -1 Then tempMinCleaningValue = _DKValuesToKeep
			If _myDK.MaxHistoryCount > 0 Then tempMinCleaningValue = _myDK.MaxHistoryCount

			' -1 <- GlobalHistoryCount, 0 = deaktiviert, >0 = Anzahl der Werte, die aufbewahrt werden sollen
			If tempMinCleaningValue = 0 Then Return

			Dim TableName As String = ""

			' The value type picks the history table to prune; untyped or unknown types are never
			' cleaned.
			Select Case _myDK.valuetyp
				Case clsDataKonfig.DataKonfigTyp._Bool
					TableName = "TDataWerteBool"
				Case clsDataKonfig.DataKonfigTyp._Integer
					TableName = "TDataWerteInt"
				Case clsDataKonfig.DataKonfigTyp._Numeric
					TableName = "TDataWerteNumeric"
				Case clsDataKonfig.DataKonfigTyp._String
					TableName = "TDataWerteText"
				Case clsDataKonfig.DataKonfigTyp._DateTime
					TableName = "TDataWerteDateTime"
				Case clsDataKonfig.DataKonfigTyp._nix
					Exit Sub
				Case Else
					Exit Sub
			End Select


			myCache.xNetDB.DeleteHistoryValuesForDBCleaner(_myDK.ID, TableName, tempMinCleaningValue)

			LogInfo($"DBCleaner: Cleaned DK-History of DK '{_myDK.sName}', left the {tempMinCleaningValue} most recent entries.")

		Catch ex As Exception
			LogError(ex)
		End Try
	End Sub

	''' <summary>
	''' True means a full sweep of all DKs with ID &gt;= 1 that are not revision-safe. False means
	''' only the DKs listed in DKChangedList, and those must also have history enabled.
	''' </summary>
	Private Sub CleaningBW_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

		Try
			Dim myCache As clsCache = HostCacheInstance
			LogInfo($"{SystemName} Starting to clean:")

			Dim tempNow As Date = Date.Now
			' The logged "next cleaning" time is simply now plus the timer interval, not the
			' timer's real next fire time.
			tempNow = tempNow.AddMilliseconds(Me._CleaningTimer.Interval)
			Dim tempDateString As String = tempNow.ToString

			If DirectCast(e.Argument, Boolean) Then

				For Each _myDK As clsDataKonfig In myCache.NewDKCacheDictionary.Values.Where(Function(x) x.ID >= 1 And x.Revisionssicher = 0)
					If DirectCast(sender, System.ComponentModel.BackgroundWorker).CancellationPending Then Exit For
					DoCleaning(_myDK)
				Next
			Else
				' The keys are copied into a list first, so entries can be removed from
				' DKChangedList while looping.
				Dim tempList As New List(Of String)

				For Each dk As String In Me._DbCache.DKChangedList.Keys
					tempList.Add(dk)
				Next

				For Each dk As String In tempList
					If DirectCast(sender, System.ComponentModel.BackgroundWorker).CancellationPending Then Exit For
					' Each key is removed before its DK is cleaned, so a change that arrives
					' afterwards puts it back in the list for the next tick.
					If Me._DbCache.DKChangedList.ContainsKey(dk) Then
						Dim s As String = ""
						Me._DbCache.DKChangedList.TryRemove(dk, s)
					End If

					Dim _myDK As clsDataKonfig = Nothing

					If myCache.NewDKCacheDictionary.TryGetValue(dk, _myDK) Then
						If _myDK.history = 1 And _myDK.ID >= 1 And _myDK.Revisionssicher = 0 Then
							DoCleaning(_myDK)
						End If
					End If
				Next

			End If

			LogInfo($"{SystemName} Done cleaning. Next cleaning: {tempDateString}")


		Catch ex As Exception
			LogError(ex)
		End Try

	End Sub


	Private Sub CleaningTimer_Tick(sender As Object, e As Timers.ElapsedEventArgs)
		Try
			' If the previous run is still busy, RunWorkerAsync throws, the catch logs it, and
			' that tick's run is skipped.
			Me._CleaningBW.RunWorkerAsync(False)

		Catch ex As Exception
			LogError(ex)
		End Try
	End Sub

	Private Sub LogInfo(info As String)
		LogInfoAndPush(info, False)
	End Sub

	Private Sub LogError(ex As Exception)
		LogErrorAndPush(ex, False)
	End Sub

	''' <summary>
	''' Settings are parsed before CopiedLoad so that _DKValuesToKeep is already set when the
	''' initial full sweep starts.
	''' </summary>
	Public Overrides Async Function LoadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
		ParseDBCleanerSettings()

		Await Task.Run(AddressOf CopiedLoad)

		Return SiMonModuleResult.success
	End Function

	Public Overrides Async Function UnloadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)

		Await Task.Run(AddressOf CopiedUnLoad)

		Return SiMonModuleResult.success
	End Function

End Class
