' Runs the per-value write steps for DateTime and integer data configurations. Every step takes
' the config and the incoming value and returns Boolean: False when the input fails a check or
' when an exception is caught and logged, True otherwise. Steps pass state through flags on the
' input object (IsLastValueDifferentFromNewValue, DateIsOld, DontTrigger), so their order matters:
' the change check must come before the DB write step and the cache update, and the cache update
' before the trigger. GenerateWriteActionsForInt builds that ordered list for integer configs. The
' DB write steps choose a DbDkWriteType from the audit-proof flag and the date's age, then hand
' DbDkWriteArgs to StackOrDirectWrite.
Option Strict On
Option Explicit On

Imports System.Data.SqlClient

Imports SiMon_Common_Classes.SIMON_classes
Imports SiMon_Classes
Imports SiMon_Common.TimedTaskQueue
Imports SiMon_Common


Partial Public MustInherit Class SQLDBHandlingBase
    Implements IDBHandlerApiKeys
    Implements IDBHandlerBACNet
    Implements IDBHandlerBasicUDP
    Implements IDBHandlerBeckhoff
    Implements IDBHandlerBilder
    Implements IDBHandlerCMI
    Implements IDBHandlerConnections
    Implements IDBHandlerDataKonfigs
    Implements IDBHandlerDataVis
    Implements IDBHandlerExport
    Implements IDBHandlerFilterIN
    Implements IDBHandlerHistory
    Implements IDBHandlerKNX
    Implements IDBHandlerLastgang
    Implements IDBHandlerMacro
    Implements IDBHandlerMailing
    Implements IDBHandlerMeldung
    Implements IDBHandlerModBus
    Implements IDBHandlerOPC
    Implements IDBHandlerRegel
    Implements IDBHandlerS7
    Implements IDBHandlerSNMP
    Implements IDBHandlerWebsocketConnector
    Implements IDBHandlerFormel
    Implements IDBTableCreator
    Implements IDBUpdater
    Implements IDBEvents
    Implements ISingleDBHandler
    Implements IDBHandlerAPI
    Implements IDBCommonQueries
    Implements IDBHandlerNeuralNet
    Implements IDBHandlerWWWSchema
    Implements IDBHandlerXNSystem
    Implements IDBHandlerXAMLSchema
    Implements IDBHandlerMQTT
    Implements IDBHandlerUser


#Region "WriteActions"
#Region "Date"
    ''' <summary>
    ''' Despite its name, this step does no change check: it records the name and writes a WOL-type
    ''' entry for every value it receives.
    ''' </summary>
    Public Function WriteAction_DateTime_OnlyOnChangeDBStackAddWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_DateTime_OnlyOnChangeDBStackAddWOL
        Try
            addToChangeList(myDK.sName)

            ' Only exactly 0 selects the plain pwritewerte family; any other Revisionssicher value
            ' selects the revisionsave family.
            If myDK.Revisionssicher = 0 Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.pwritewerteWOL})
            Else
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.revisionsaveWOL})
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Always writes revisionsaveWOL, whatever the value's date or whether it changed.
    ''' </summary>
    Public Function WriteAction_DateTime_NormalDBStackAddRevisionssicherWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_DateTime_NormalDBStackAddRevisionssicherWOL
        Try
            addToChangeList(myDK.sName)


            StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.revisionsaveWOL})

        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Always writes pwritewerteWOL and ignores the Revisionssicher setting.
    ''' </summary>
    Public Function WriteAction_DateTime_WOLDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_DateTime_WOLDBStackAdd
        Try
            addToChangeList(myDK.sName)
            StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.pwritewerteWOL})
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Unlike the other write steps, this one does not call addToChangeList.
    ''' </summary>
    Function WriteAction_DateTime_TryToAddNoHistoryDKToDBStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_DateTime_TryToAddNoHistoryDKToDBStack
        Try
            ' A missing config is turned into an exception so the catch block logs it and the step
            ' returns False.
            If myDK Is Nothing Then Throw New Exception("myDK is nothing")
            ' Old-dated values are skipped silently and the step still returns True, so an older
            ' reading never replaces the last value.
            If Not Input.DateIsOld Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.doLastValue})
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Picks one of five write types: a changed value is recorded and written as a normal or
    ''' revision entry, split by date age, while an unchanged value is only refreshed.
    ''' </summary>
    Public Function WriteAction_DateTime_OnlyOnChangeDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_DateTime_OnlyOnChangeDBStackAdd
        Try
            ' The flag is cleared by WriteAction_DateTime_CheckForOnlyOnChange, so that step has
            ' to run before this one; unchanged values are never added to the change list.
            If Input.IsLastValueDifferentFromNewValue Then
                addToChangeList(myDK.sName)
                If myDK.Revisionssicher = 0 Then
                    If Input.DateIsOld = False Then
                        StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.pwritewerte})
                    Else
                        StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.pwritewerteWOL})
                    End If
                Else
                    ' With audit-proof storage, a changed value with an old date is written in WOL
                    ' form, so it cannot replace the newer last value.
                    StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = If(Input.DateIsOld, DbDkWriteType.revisionsaveWOL, DbDkWriteType.revisionsave)})
                End If

            Else
                ' Example: last update 10:00:00 and input dated 10:00:05 gives a WOL write; an
                ' input dated 10:00:00 or earlier falls through to doLastValue.
                If myDK.lastvalueupdate() < Input.InputDate Then 'each second save
                    If myDK.Revisionssicher = 0 Then
                        StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.pwritewerteWOL})
                    Else
                        StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.revisionsaveWOL})
                    End If
                Else
                    ' An unchanged value that is not newer than the last update only refreshes the
                    ' last value.
                    StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.doLastValue})
                End If
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Chooses between a normal and a WOL write by date age alone and never looks at
    ''' Revisionssicher or at whether the value changed.
    ''' </summary>
    Public Function WriteAction_DateTime_NormalDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_DateTime_NormalDBStackAdd
        Try
            addToChangeList(myDK.sName)
            If Input.DateIsOld = False Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.pwritewerte})
            Else
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.pwritewerteWOL})
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Always writes revisionsave, even for old-dated values; the WOL variant above covers that
    ''' case separately.
    ''' </summary>
    Public Function WriteAction_DateTime_NormalDBStackAddRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_DateTime_NormalDBStackAddRevisionssicher
        Try
            addToChangeList(myDK.sName)

            StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.revisionsave})

        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns False when the value equals any entry of the config's ignore list; entries that do
    ''' not parse as dates are skipped.
    ''' </summary>
    Public Function WriteAction_DateTime_IgnoreValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_DateTime_IgnoreValues
        Try
            Dim tmpDate As Date
            ' If m_IgnoreValuesList is Nothing, For Each raises an exception, which is logged and
            ' makes the step return False.
            For Each scheckVal As String In myDK.m_IgnoreValuesList
                ' Date.TryParse uses the current culture, so how an entry parses depends on the
                ' process culture settings.
                If Date.TryParse(scheckVal, tmpDate) Then
                    ' The comparison is exact to the tick, so an entry without a time part matches
                    ' only a value at midnight.
                    If Input.InputValueDateTime = tmpDate Then
                        Return False
                    End If
                End If
            Next
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The limits are compared as tick counts, so maxValue and minValue must hold Date.Ticks
    ''' values; both bounds are inclusive.
    ''' </summary>
    Public Function WriteAction_DateTime_MinMaxValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_DateTime_MinMaxValues
        Try

            ' Example: with minValue 0 and maxValue set to the ticks of 1 Jan 2000, a value in
            ' 2001 has more ticks and returns False.
            If Input.InputValueDateTime.Ticks > myDK.maxValue OrElse Input.InputValueDateTime.Ticks < myDK.minValue Then
                Return False
            End If

        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Pushes the value to websocket clients, passing IsFromUDP and WebsocketsToIgnore through.
    ''' </summary>
    Public Function WriteAction_DateTime_PushToWebsocket(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_DateTime_PushToWebsocket
        Try
            ' Value and date are sent as strings from Date.ToString(), so their text format
            ' follows the current culture.
            SendDK2WebsocketAsync(myDK.sName, Input.InputValueDateTime.ToString(), Input.InputDate.ToString(), myDK, Input.IsFromUDP, Input.WebsocketsToIgnore)
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns False when the value jumps by at least valueChangeRange ticks within
    ''' valueChangeTimeRange seconds of the last update.
    ''' </summary>
    Public Function WriteAction_DateTime_ValueChangeRange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_DateTime_ValueChangeRange
        Try
            ' A time range of 0 or less turns the check off completely.
            If myDK.valueChangeTimeRange > 0 Then
                ' Example: range 60 s and last update 10:00:00; an input dated 10:00:30 is
                ' checked, one dated 10:02:00 is not.
                If Input.InputDate <= myDK.lastvalueupdate.AddSeconds(myDK.valueChangeTimeRange) Then
                    Dim valDif As Double = -1

                    ' The difference is the absolute tick distance between the cached last value
                    ' and the new value, so the sign of the jump does not matter.
                    valDif = Math.Abs((myDK.lastvaluedatetime - Input.InputValueDateTime).Ticks)
                    If Not valDif = -1 Then
                        ' A valueChangeRange of 0 makes every value inside the window return
                        ' False, because a difference of 0 already meets it.
                        If valDif >= myDK.valueChangeRange Then
                            Return False
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns False when IsNothing reports the input value as Nothing; the step changes no state.
    ''' </summary>
    Public Function WriteAction_DateTime_CheckForIsNothing(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_DateTime_CheckForIsNothing
        Try
            If IsNothing(Input.InputValueDateTime) Then
                Return False
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Stores a current-dated value and its date as the config's cached last value; an old-dated
    ''' value leaves the cache alone.
    ''' </summary>
    Public Function WriteAction_DateTime_SetInCacheWithoutTrigger(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_DateTime_SetInCacheWithoutTrigger
        Try
            If myDK Is Nothing Then Throw New Exception("myDK is nothing")
            ' Only values that are not old overwrite the cache, so an out-of-order reading cannot
            ' replace a newer cached value.
            If Input.DateIsOld = False Then
                myDK.lastvaluedatetime = Input.InputValueDateTime
                myDK.lastvalueupdate = Input.InputDate
            Else
                ' Tells WriteAction_DateTime_TriggerIfNeeded to skip its trigger, since the cache
                ' was not updated.
                Input.DontTrigger = True
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Updates the cache only for changed values; unchanged ones suppress the trigger.
    ''' </summary>
    Public Function WriteAction_DateTime_SetInCacheWithoutTriggerOnlyOnChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_DateTime_SetInCacheWithoutTriggerOnlyOnChange
        Try
            If myDK Is Nothing Then Throw New Exception("myDK is nothing")
            If Input.IsLastValueDifferentFromNewValue = True Then
                ' The inner step's result is ignored: if it fails, it logs the error, but this
                ' step still returns True.
                WriteAction_DateTime_SetInCacheWithoutTrigger(myDK, Input)
            Else
                ' An unchanged value sets DontTrigger so the later trigger step does nothing for
                ' it.
                Input.DontTrigger = True
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Final step: marks the config for transfer and, unless an earlier step set DontTrigger,
    ''' assigns the parameterized lastvaluedatetime property.
    ''' </summary>
    Public Function WriteAction_DateTime_TriggerIfNeeded(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_DateTime_TriggerIfNeeded
        Try
            ' Uebertragung is set to 1 even when the trigger is suppressed.
            myDK.Uebertragung = 1
            ' DontTrigger is set only by the SetInCache steps, which must therefore run before
            ' this one.
            If Input.DontTrigger = False Then
                myDK.lastvaluedatetime(True, Nothing) = Nothing
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function



    ''' <summary>
    ''' Clears the change flag when the new value equals the cached last value. It never sets the
    ''' flag to True, so it relies on the flag's starting value on the input.
    ''' </summary>
    Public Function WriteAction_DateTime_CheckForOnlyOnChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_DateTime_CheckForOnlyOnChange
        Try
            ' This compares against the cache before the SetInCache steps overwrite it, so it must
            ' run before them.
            If myDK.lastvaluedatetime = Input.InputValueDateTime Then
                Input.IsLastValueDifferentFromNewValue = False
            End If


        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function
#End Region
#Region "Integer"


    ''' <summary>
    ''' Builds the ordered integer step list for one config and replaces WriteCheckList_Integer with
    ''' it. Optional filters are added only when configured, so unconfigured checks cost nothing per
    ''' value.
    ''' </summary>
    Private Sub GenerateWriteActionsForInt(ByRef input As clsDataKonfig)
        Dim myList As New List(Of clsDataKonfig.DelegateCheckNoType)
        ' Guarding against Nothing and an empty list keeps the ignore-value step out unless there
        ' is something to compare.
        If Not IsNothing(input.m_IgnoreValuesList) AndAlso input.m_IgnoreValuesList.Count > 0 Then
            myList.Add(AddressOf WriteAction_Integer_IgnoreValues)
        End If

        ' A min/max check is added only when at least one limit is nonzero, so two 0 limits mean
        ' no range limit.
        If Not input.maxValue = 0 OrElse Not input.minValue = 0 Then
            myList.Add(AddressOf WriteAction_Integer_MinMaxValues)
        End If
        ' Unlike the DateTime change-range step, which tests valueChangeTimeRange, this inclusion
        ' depends on valueChangeRange.
        If input.valueChangeRange > 0 Then
            myList.Add(AddressOf WriteAction_Integer_ValueChangeRange)
        End If
        ' The two date-cutting steps go before the old-date check, so that check sees the cut
        ' date.
        If Not input.timePeriod = DataKonfigTimeperiod.NoTimePeriod Then
            myList.Add(AddressOf WriteActions_CutWriteDate)
            myList.Add(AddressOf WriteActions_CutDKDate)
        End If
        ' Added before the write step, whose delegates read Input.DateIsOld.
        myList.Add(AddressOf WriteActions_CheckDateForOldDate)
        myList.Add(AddressOf WriteAction_Integer_CheckForIsNothing)

        ' Placed before the change check, so every value that passes the filters is pushed,
        ' changed or not.
        myList.Add(AddressOf WriteAction_Integer_PushToWebsocket)
        ' Must come before the decision-tree delegate and the cache step, both of which depend on
        ' the change flag it sets.
        myList.Add(AddressOf WriteAction_Integer_CheckForOnlyOnChange)
        ' A config with ID 0 or less gets no DB write step; its value is still cached and
        ' triggered.
        If input.ID > 0 Then
            Dim myHistoryTable As Boolean = True
            If input.IsWriteHistory() = False Then
                myHistoryTable = False
            End If
            ' The handler-wide NoHistory setting overrides the config's own history setting.
            If NoHistory Then myHistoryTable = False
            ' The decision tree picks one write delegate from four flags: history, last value,
            ' onlyOnChange = 1 and Revisionssicher = 1.
            myList.Add(WriteDecisionTreeInteger.GetCorrectDelegate(myHistoryTable, input.IsWriteLastValue(), input.onlyOnChange = 1, input.Revisionssicher = 1))

        End If
        ' CBool treats any nonzero onlyOnChange as set, while the decision tree above receives
        ' onlyOnChange = 1.
        If CBool(input.onlyOnChange) = True Then
            myList.Add(AddressOf WriteAction_Integer_SetInCacheWithoutTriggerOnlyOnChange)
        Else
            myList.Add(AddressOf WriteAction_Integer_SetInCacheWithoutTrigger)
        End If
        myList.Add(AddressOf WriteAction_Integer_TriggerIfNeeded)
        ' Assigning a new list replaces any earlier steps, so rebuilding after a config change
        ' does not duplicate entries.
        input.WriteCheckList_Integer = myList
    End Sub

    ''' <summary>
    ''' Records the name for every value but writes only the last value, and only for a changed
    ''' value that is not old.
    ''' </summary>
    Public Function WriteAction_Integer_TryToAddNoHistoryOnlyOnChangeToDBStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_Integer_TryToAddNoHistoryOnlyOnChangeToDBStack
        Try
            addToChangeList(myDK.sName)
            ' Both conditions must hold: an unchanged value or an old-dated one leaves the
            ' database untouched.
            If Input.IsLastValueDifferentFromNewValue Then
                If Input.DateIsOld = False Then
                    StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.doLastValue})
                End If
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' An old-dated value is written even when unchanged, because the OrElse accepts either
    ''' condition.
    ''' </summary>
    Public Function WriteAction_Integer_NormalDBStackAddOnlyOnChangeWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_Integer_NormalDBStackAddOnlyOnChangeWOL
        Try
            addToChangeList(myDK.sName)
            ' Example: an unchanged value with an old date is written as pwritewerteWOL; an
            ' unchanged current value writes nothing.
            If Input.IsLastValueDifferentFromNewValue OrElse Input.DateIsOld Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.pwritewerteWOL})
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Same rule as the non-audit-proof variant above, but with revisionsaveWOL as the write type.
    ''' </summary>
    Public Function WriteAction_Integer_DBStackAddRevisionsaveOnlyOnChangeWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_Integer_DBStackAddRevisionsaveOnlyOnChangeWOL
        Try

            addToChangeList(myDK.sName)
            If Input.IsLastValueDifferentFromNewValue OrElse Input.DateIsOld Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.revisionsaveWOL})
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes every value with no change check; the date's age alone picks revisionsaveWOL or
    ''' revisionsave.
    ''' </summary>
    Public Function WriteAction_Integer_DBStackAddLastValueHistoryRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_Integer_DBStackAddLastValueHistoryRevisionssicher
        Try
            addToChangeList(myDK.sName)
            If Input.DateIsOld Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.revisionsaveWOL})
            Else
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.revisionsave})
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function



    ''' <summary>
    ''' Old-dated values are always written as WOL entries; current-dated values are written in full
    ''' only when they changed.
    ''' </summary>
    Public Function WriteAction_Integer_DBStackAddLastValueAndHistoryOnlyIfValueChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_Integer_DBStackAddLastValueAndHistoryOnlyIfValueChange
        Try
            addToChangeList(myDK.sName)
            ' The old-date branch does not check for change, so repeated old readings each produce
            ' a WOL write.
            If Input.DateIsOld Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.pwritewerteWOL})
            Else
                ' An unchanged current value writes nothing, although its name was already added
                ' to the change list above.
                If Input.IsLastValueDifferentFromNewValue Then

                    StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.pwritewerte})

                End If
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Audit-proof version of the previous step: revisionsaveWOL for old dates, and revisionsave
    ''' for current values only when changed.
    ''' </summary>
    Public Function WriteAction_Integer_DBStackAddLastValueAndHistoryOnlyIfValueChangeAndHistoryRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean Implements ISingleDBHandler.WriteAction_Integer_DBStackAddLastValueAndHistoryOnlyIfValueChangeAndHistoryRevisionssicher
        Try
            addToChangeList(myDK.sName)

            If Input.DateIsOld Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.revisionsaveWOL})

            Else

                If Input.IsLastValueDifferentFromNewValue Then
                    StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.revisionsave})


                End If
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex)
            Return False
        End Try
        Return True
    End Function
#End Region
#End Region

End Class
