' Implements the integer and numeric write actions that check, store, push and cache incoming
' values for a data configuration. Each action takes the configuration (myDK) and a write input
' (Input). It returns False when a check rejects the value or when an exception is caught and
' logged, and True otherwise. Actions share state through flags on Input:
' IsLastValueDifferentFromNewValue, DateIsOld and DontTrigger. They also share state through the
' cached lastvalueint and lastvalueupdate on myDK. Because of this, the change check must run
' before the database and cache actions, and the cache step before the trigger.
' GenerateWriteActionsForNumeric builds that ordered delegate list and stores it on the
' configuration as WriteCheckList_Numeric.
Partial Public MustInherit Class SQLDBHandlingBase


#Region "Properties"

	''' <summary>
	''' Always adds the name to the change list and queues a write of the WOL kind, whether or not
	''' the value changed.
	''' </summary>
	Public Function WriteAction_Integer_OnlyOnChangeDBStackAddWOL(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean

		Try
			addToChangeList(myDK.sName)

			' A Revisionssicher of 0 selects the plain pwritewerteWOL type; any other value
			' selects revisionsaveWOL.
			If myDK.Revisionssicher = 0 Then
				StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.pwritewerteWOL})
			Else
				StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.revisionsaveWOL})
			End If

		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Unconditionally queues a revisionsaveWOL write and records the change, ignoring DateIsOld
	''' and the change flag.
	''' </summary>
	Public Function WriteAction_Integer_NormalDBStackAddRevisionssicherWOL(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean

		Try
			addToChangeList(myDK.sName)

			StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.revisionsaveWOL})

		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Unconditionally queues a pwritewerteWOL write and records the change.
	''' </summary>
	Public Function WriteAction_Integer_WOLDBStackAdd(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean
		Try
			addToChangeList(myDK.sName)

			StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.pwritewerteWOL})

		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Queues only a doLastValue write, and only for inputs not marked as old; unlike most actions
	''' here it never touches the change list.
	''' </summary>
	Public Function WriteAction_Integer_TryToAddNoHistoryDKToDBStack(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean

		Try
			' Turns a missing configuration into a logged exception with a readable message, so
			' the action returns False.
			If IsNothing(myDK) Then
				Throw New Exception("myDK is nothing")
			End If

			If Input.DateIsOld = False Then
				StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.doLastValue})
			End If

		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' For a changed value, it picks the history type from Revisionssicher and DateIsOld. For an
	''' unchanged value, it adds a WOL history row only when the input is newer than the cached
	''' timestamp, and then always queues doLastValue.
	''' </summary>
	Public Function WriteAction_Integer_OnlyOnChangeDBStackAdd(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean
		Try
			If Input.IsLastValueDifferentFromNewValue Then
				addToChangeList(myDK.sName)
				If myDK.Revisionssicher = 0 Then
					If Input.DateIsOld = False Then
						StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.pwritewerte})
					Else
						StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.pwritewerteWOL})
					End If
				Else
					StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = If(Input.DateIsOld, DbDkWriteType.revisionsaveWOL, DbDkWriteType.revisionsave)})
				End If
			Else
				' The empty branch skips the history write when the cached update is at or after
				' the input date. For example, with a cache time of 10:00, an unchanged value at
				' 09:55 writes nothing here, while one at 10:05 writes a WOL row.
				If myDK.lastvalueupdate >= Input.InputDate Then
				Else
					If myDK.Revisionssicher = 0 Then
						StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.pwritewerteWOL})
					Else
						StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.revisionsaveWOL})
					End If
				End If
				' Runs for every unchanged value, including ones older than the cache, so the
				' last-value record is still submitted.
				StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.doLastValue})
			End If
		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Records the change, then writes pwritewerte for current-date inputs and pwritewerteWOL for
	''' inputs flagged old.
	''' </summary>
	Public Function WriteAction_Integer_NormalDBStackAdd(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean

		Try
			addToChangeList(myDK.sName)

			If Input.DateIsOld = False Then
				StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.pwritewerte})
			Else
				StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.pwritewerteWOL})
			End If

		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Always uses revisionsave, even when DateIsOld is set.
	''' </summary>
	Public Function WriteAction_Integer_NormalDBStackAddRevisionssicher(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean

		Try
			addToChangeList(myDK.sName)

			StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.revisionsave})

		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Rejects the input if it equals any list entry that parses as an Integer; entries that do not
	''' parse are skipped. With {"0","x","5"} and input 5, the result is False; an empty list
	''' accepts every value. A null list makes For Each throw, which is logged and gives False.
	''' </summary>
	Public Function WriteAction_Integer_IgnoreValues(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean
		Try
			For Each s In myDK.m_IgnoreValuesList
				Dim sout As Integer = Nothing
				If Integer.TryParse(s, sout) Then
					If Input.InputValueIntBool = sout Then
						Return False
					End If
				End If
			Next

		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Accepts values inside the inclusive range minValue to maxValue; with min 0 and max 100, 100
	''' passes and 101 is rejected.
	''' </summary>
	Public Function WriteAction_Integer_MinMaxValues(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean
		Try
			If Input.InputValueIntBool > myDK.maxValue OrElse Input.InputValueIntBool < myDK.minValue Then
				Return False
			End If

		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Converts the value and date to strings using the current culture and passes the UDP origin
	''' and the sockets to skip. Because the async call is not awaited, True only means starting the
	''' send did not throw.
	''' </summary>
	Public Function WriteAction_Integer_PushToWebsocket(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean
		Try
			SendDK2WebsocketAsync(myDK.sName, Input.InputValueIntBool.ToString, Input.InputDate.ToString, myDK, Input.IsFromUDP, Input.WebsocketsToIgnore)
		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Applies only when valueChangeTimeRange is positive and the input is no later than the cached
	''' update plus that many seconds, which includes earlier inputs. Take range 60 s,
	''' valueChangeRange 10, and a cached 50 at 12:00:00. An input of 65 at 12:00:30 differs by 15
	''' and is rejected; the same input at 12:01:30 passes. A valueChangeRange of 0 rejects every
	''' value inside the window.
	''' </summary>
	Public Function WriteAction_Integer_ValueChangeRange(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean
		Try
			If myDK.valueChangeTimeRange > 0 Then
				If Input.InputDate <= myDK.lastvalueupdate.AddSeconds(myDK.valueChangeTimeRange) Then
					Dim lastValueDiff As Double = -1
					lastValueDiff = Math.Abs(myDK.lastvalueint - Input.InputValueIntBool)
					If Not lastValueDiff = -1 Then
						If lastValueDiff >= myDK.valueChangeRange Then
							Return False
						End If
					End If
				End If
			End If
		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Returns False when the porting helper reports the integer value as nothing.
	''' </summary>
	Public Function WriteAction_Integer_CheckForIsNothing(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean
		Try
			If SiMon_Classes.PortingFromFramework.IsNothing(Input.InputValueIntBool) Then
				Return False
			End If

		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' For current-date inputs, it updates the cached value and timestamp, which later change and
	''' range checks compare against. For old inputs, it leaves the cache untouched and sets
	''' DontTrigger so the trigger step skips them.
	''' </summary>
	Public Function WriteAction_Integer_SetInCacheWithoutTrigger(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean

		Try
			If IsNothing(myDK) Then
				Throw New Exception("myDK is nothing")
			End If
			If Input.DateIsOld = False Then
				myDK.lastvalueint = Input.InputValueIntBool
				myDK.lastvalueupdate = Input.InputDate
			Else
				Input.DontTrigger = True
			End If

		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Unchanged values neither update the cache nor trigger. The inner call's result is ignored
	''' because that call logs its own errors.
	''' </summary>
	Public Function WriteAction_Integer_SetInCacheWithoutTriggerOnlyOnChange(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean
		Try
			If IsNothing(myDK) Then
				Throw New Exception("myDK is nothing")
			End If
			If Input.IsLastValueDifferentFromNewValue Then
				WriteAction_Integer_SetInCacheWithoutTrigger(myDK, Input)
			Else
				Input.DontTrigger = True
			End If

		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Sets Uebertragung to 1 for every input, then assigns through the indexed lastvalueint setter
	''' unless an earlier cache step set DontTrigger; it must therefore run after that step.
	''' </summary>
	Public Function WriteAction_Integer_TriggerIfNeeded(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean
		Try
			myDK.Uebertragung = 1
			If Not Input.DontTrigger Then
				myDK.lastvalueint(True, Nothing) = Nothing
			End If

		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Only ever clears the change flag, never sets it, so the flag keeps its initial value from
	''' Input when the values differ. It must run before the cache step overwrites lastvalueint;
	''' with a cached 7 and an input of 7, the flag becomes False.
	''' </summary>
	Public Function WriteAction_Integer_CheckForOnlyOnChange(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean
		Try
			If myDK.lastvalueint = Input.InputValueIntBool Then
				Input.IsLastValueDifferentFromNewValue = False
			End If

		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Builds the ordered numeric action list: optional filters first, then the fixed date, null,
	''' websocket and change checks, the database delegate, the cache step and finally the trigger.
	''' </summary>
	Private Sub GenerateWriteActionsForNumeric(ByRef input As SiMon_Classes.clsDataKonfig)
		Dim writeCheckList As New List(Of SiMon_Classes.clsDataKonfig.DelegateCheckNoType)
		Dim WriteHistory As Boolean = False

		If Not SiMon_Classes.PortingFromFramework.IsNothing(input.m_IgnoreValuesList) Then
			If input.m_IgnoreValuesList.Count > 0 Then
				writeCheckList.Add(AddressOf WriteAction_Numeric_IgnoreValues)
			End If
		End If

		' When both bounds are 0, no range check is added.
		If input.maxValue <> 0 OrElse input.minValue <> 0 Then
			writeCheckList.Add(AddressOf WriteAction_Numeric_MinMaxValues)
		End If
		If input.valueChangeRange > 0 Then
			writeCheckList.Add(AddressOf WriteAction_Numeric_ValueChangeRange)
		End If

		' The write date is cut before the configuration date, in that order.
		If input.timePeriod <> SiMon_Classes.DataKonfigTimeperiod.NoTimePeriod Then
			writeCheckList.Add(AddressOf WriteActions_CutWriteDate)
			writeCheckList.Add(AddressOf WriteActions_CutDKDate)
		End If

		writeCheckList.Add(AddressOf WriteActions_CheckDateForOldDate)




		writeCheckList.Add(AddressOf WriteAction_Numeric_CheckForIsNothing)

		writeCheckList.Add(AddressOf WriteAction_Numeric_PushToWebsocket)

		' Added after the websocket push and before the database and cache delegates, which read
		' the flag it clears.
		writeCheckList.Add(AddressOf WriteAction_Numeric_CheckForOnlyOnChange)


		' Configurations without a positive ID get no database write action, only caching and
		' triggering.
		If input.ID > 0 Then
			WriteHistory = input.IsWriteHistory()

			' The instance-wide NoHistory setting overrides the configuration's own history
			' setting.
			If Me.NoHistory Then
				WriteHistory = False
			End If

			Dim WriteLastValue As Boolean = input.IsWriteLastValue()

			' The decision tree returns a single database delegate for the combination of history,
			' last value, onlyOnChange = 1 and Revisionssicher = 1.
			writeCheckList.Add(WriteDecisionTreeNumeric.GetCorrectDelegate(WriteHistory, WriteLastValue, input.onlyOnChange = 1, input.Revisionssicher = 1))
		End If


		' Any truthy onlyOnChange selects the variant that skips caching and triggering for
		' unchanged values.
		If input.onlyOnChange Then
			writeCheckList.Add(AddressOf WriteAction_Numeric_SetInCacheWithoutTriggerOnlyOnChange)
		Else
			writeCheckList.Add(AddressOf WriteAction_Numeric_SetInCacheWithoutTrigger)
		End If

		writeCheckList.Add(AddressOf WriteAction_Numeric_TriggerIfNeeded)

		' Replaces any previously stored numeric list on the configuration.
		input.WriteCheckList_Numeric = writeCheckList
	End Sub

	''' <summary>
	''' Always records the change, but queues doLastValue only for a changed, current-date value.
	''' </summary>
	Public Function WriteAction_Numeric_TryToAddNoHistoryOnlyOnChangeToDBStack(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean
		Try
			addToChangeList(myDK.sName)

			If Input.IsLastValueDifferentFromNewValue AndAlso Input.DateIsOld = False Then
				StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.doLastValue})
			End If

		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Writes pwritewerteWOL when the value changed or the input is old, so old inputs are stored
	''' even if unchanged.
	''' </summary>
	Public Function WriteAction_Numeric_NormalDBStackAddOnlyOnChangeWOL(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean
		Try
			addToChangeList(myDK.sName)

			If Input.IsLastValueDifferentFromNewValue OrElse Input.DateIsOld Then
				StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.pwritewerteWOL})
			End If

		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Same condition as the plain WOL variant, but uses the revisionsaveWOL type.
	''' </summary>
	Public Function WriteAction_Numeric_DBStackAddRevisionsaveOnlyOnChangeWOL(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean
		Try
			addToChangeList(myDK.sName)

			If Input.IsLastValueDifferentFromNewValue OrElse Input.DateIsOld Then
				StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.revisionsaveWOL})
			End If

		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Picks revisionsaveWOL or revisionsave from DateIsOld alone; unchanged values are written
	''' too.
	''' </summary>
	Public Function WriteAction_Numeric_DBStackAddLastValueHistoryRevisionssicher(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean
		Try
			addToChangeList(myDK.sName)

			If Input.DateIsOld Then
				StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.revisionsaveWOL})
			Else
				StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.revisionsave})
			End If

		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Old inputs are always written as pwritewerteWOL, while current-date inputs are written as
	''' pwritewerte only if the value changed.
	''' </summary>
	Public Function WriteAction_Numeric_DBStackAddLastValueAndHistoryOnlyIfValueChange(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean
		Try
			addToChangeList(myDK.sName)

			If Input.DateIsOld Then
				StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.pwritewerteWOL})
			Else
				If Input.IsLastValueDifferentFromNewValue Then
					StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.pwritewerte})
				End If
			End If

		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Mirrors the previous action with revisionsaveWOL for old inputs and revisionsave for changed
	''' current-date values.
	''' </summary>
	Public Function WriteAction_Numeric_DBStackAddLastValueAndHistoryOnlyIfValueChangeAndHistoryRevisionssicher(ByRef myDK As SiMon_Classes.clsDataKonfig, ByRef Input As SiMon_Classes.clsWriteAction_Input) As Boolean
		Try
			addToChangeList(myDK.sName)

			If Input.DateIsOld Then
				StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.revisionsaveWOL})
			Else
				If Input.IsLastValueDifferentFromNewValue Then
					StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.revisionsave})
				End If
			End If

		Catch ex As Exception
			LogError(ex, True, False)
			Return False
		End Try
		Return True
	End Function
#End Region

End Class
