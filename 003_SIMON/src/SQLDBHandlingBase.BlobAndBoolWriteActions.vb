' Builds and runs write actions that handle each incoming value of a data point, either as a text
' ("Blob") value or as an integer/bool value. Every action has the signature (ByRef clsDataKonfig,
' ByRef clsWriteAction_Input) As Boolean, so it fits clsDataKonfig.DelegateCheckNoType and can be
' stored in an ordered check list. The actions share state only through the Input object:
' DateIsOld, IsLastValueDifferentFromNewValue and DontTrigger are set or cleared by earlier
' actions and read by later ones. Each write action picks a DbDkWriteType and hands it to
' StackOrDirectWrite; filter actions return False to reject a value. GenerateWriteActionsForBool
' puts the bool actions in the order those flags need.
Imports System.Data.SqlClient
Imports Microsoft.Data.SqlClient
Imports Microsoft.Extensions.FileSystemGlobbing.Internal
Imports Npgsql
Imports SiMon_Classes
Imports SiMon_Common

Partial Public MustInherit Class SQLDBHandlingBase
    Implements ISingleDBHandler, IDBHandlerDataVis, IDBHandlerConnections, IDBTableCreator, IDBUpdater, IDBCommonQueries, IDBEvents, IDBHandlerHistory, IDBHandlerAPI, IDBHandlerApiKeys, IDBHandlerBACNet, IDBHandlerBasicUDP, IDBHandlerBeckhoff, IDBHandlerBilder, IDBHandlerCMI, IDBHandlerDataKonfigs, IDBHandlerExport, IDBHandlerFilterIN, IDBHandlerFormel, IDBHandlerKNX, IDBHandlerLastgang, IDBHandlerMacro, IDBHandlerMailing, IDBHandlerMeldung, IDBHandlerModBus, IDBHandlerMQTT, IDBHandlerNeuralNet, IDBHandlerOPC, IDBHandlerRegel, IDBHandlerS7, IDBHandlerXAMLSchema, IDBHandlerSNMP, IDBHandlerUser, IDBHandlerWebsocketConnector, IDBHandlerWWWSchema, IDBHandlerXNSystem

#Region "Delegates for WriteAction"

    ''' <summary>
    ''' For a changed value, records the change and writes history. For an unchanged value, no
    ''' change is recorded, and the cached last update time decides the write. Example: cached
    ''' update 10:00:05 and input 10:00:00 gives a WOL write (revisionsaveWOL if revision-safe);
    ''' input 10:00:10 gives doLastValue only.
    ''' </summary>
    Public Function WriteAction_Blob_OnlyOnChangeDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If Input.IsLastValueDifferentFromNewValue Then
                addToChangeList(myDK.sName)
                ' For revision-safe points, a changed value uses revisionsave, or revisionsaveWOL
                ' when DateIsOld is set.
                If myDK.Revisionssicher = 0 Then
                    If Input.DateIsOld = False Then
                        StackOrDirectWrite(myDK, Input,
                                            New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                            .Wert = Input.InputValueString,
                                            .myType = DbDkWriteType.pwritewerte})
                    Else
                        StackOrDirectWrite(myDK, Input,
                                            New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                            .Wert = Input.InputValueString,
                                            .myType = DbDkWriteType.pwritewerteWOL})
                    End If
                Else
                    StackOrDirectWrite(myDK, Input,
                                        New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                        .Wert = Input.InputValueString,
                                        .myType = If(Input.DateIsOld, DbDkWriteType.revisionsaveWOL, DbDkWriteType.revisionsave)})
                End If
            Else
                ' Reached only when the value equals the last one. An input date that is not newer
                ' than the cached update time is still written as a WOL entry.
                If myDK.lastvalueupdate(True, 1) >= Input.InputDate Then
                    If myDK.Revisionssicher = 0 Then
                        StackOrDirectWrite(myDK, Input,
                                            New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                            .Wert = Input.InputValueString,
                                            .myType = DbDkWriteType.pwritewerteWOL})
                    Else
                        StackOrDirectWrite(myDK, Input,
                                            New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                            .Wert = Input.InputValueString,
                                            .myType = DbDkWriteType.revisionsaveWOL})
                    End If
                Else
                    ' A newer date with an unchanged value refreshes only the last value and adds
                    ' no history row.
                    StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.doLastValue})
                End If
            End If
        Catch ex As Exception
            ' Every action logs the exception and returns False, so a failed write looks the same
            ' to the caller as a rejected value.
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Records the change and writes on every call, whatever IsLastValueDifferentFromNewValue says.
    ''' Only DateIsOld picks between pwritewerte and the WOL variant.
    ''' </summary>
    Public Function WriteAction_Blob_NormalDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)

            If Input.DateIsOld = False Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                            .Wert = Input.InputValueString,
                                            .myType = DbDkWriteType.pwritewerte})
            Else
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                            .Wert = Input.InputValueString,
                                            .myType = DbDkWriteType.pwritewerteWOL})
            End If

        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Always uses revisionsave, even when DateIsOld is set. Unlike the bool variants, there is no
    ''' WOL branch here.
    ''' </summary>
    Public Function WriteAction_Blob_NormalDBStackAddRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)

            StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                            .Wert = Input.InputValueString,
                                            .myType = DbDkWriteType.revisionsave})
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Rejects the value when its string exactly equals any entry of m_IgnoreValuesList. An empty
    ''' list lets every value pass. A list that is Nothing throws, which is logged and turned into
    ''' False.
    ''' </summary>
    Public Function WriteAction_Blob_IgnoreValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            For Each ignoreValue As String In myDK.m_IgnoreValuesList
                If Input.InputValueString = ignoreValue Then
                    Return False
                End If
            Next
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Both bounds are inclusive. With minValue 0 and maxValue 100, "100" passes and "100.5" is
    ''' rejected. CDbl parses with the current culture, and a non-numeric string throws, so it is
    ''' rejected by the Catch.
    ''' </summary>
    Public Function WriteAction_Blob_MinMaxValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If CDbl(Input.InputValueString) > myDK.maxValue OrElse
                CDbl(Input.InputValueString) < myDK.minValue Then
                Return False
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Forwards the value and the date as text, together with the UDP flag and the list of
    ''' websockets to skip. The result of SendDK2WebsocketAsync is not awaited or checked.
    ''' </summary>
    Public Function WriteAction_Blob_PushToWebsocket(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            SendDK2WebsocketAsync(myDK.sName,
                                              Input.InputValueString.ToString(),
                                              Input.InputDate.ToString(), myDK, Input.IsFromUDP, Input.WebsocketsToIgnore)
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Limits jumps only inside the window that starts at the cached last update and lasts
    ''' valueChangeTimeRange seconds. Example: window 60, last update 10:00:00 with value 20,
    ''' valueChangeRange 5. Value 26 at 10:00:30 differs by 6 &gt;= 5 and is rejected. At 10:01:00
    ''' the date is not later than the window end, so it is still checked. At 10:01:01 it passes
    ''' unchecked.
    ''' </summary>
    Public Function WriteAction_Blob_ValueChangeRange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK.valueChangeTimeRange > 0 Then
                If Not (Input.InputDate > myDK.lastvalueupdate(True, 1).AddSeconds(myDK.valueChangeTimeRange)) Then
                    Dim diff As Double = -1
                    ' Both the cached text and the input must convert with CDbl. A non-numeric
                    ' side throws and rejects the value through the Catch.
                    diff = Math.Abs(CDbl(myDK.lastvaluetext(True, 1)) - CDbl(Input.InputValueString))
                    If Not diff = -1 Then
                        If diff >= myDK.valueChangeRange Then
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
    ''' Rejects the value when PortingFromFramework.IsNothing reports the input string as nothing.
    ''' </summary>
    Public Function WriteAction_Blob_CheckForIsNothing(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If PortingFromFramework.IsNothing(Input.InputValueString) Then
                Return False
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Updates only the cache (lastvaluetext/lastvalueupdate with False) and writes nothing to the
    ''' database.
    ''' </summary>
    Public Function WriteAction_Blob_SetInCacheWithoutTrigger(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            ' A missing data point becomes an explicit exception so that it is logged with a
            ' message and the action returns False.
            If myDK Is Nothing Then
                Throw New Exception("myDK is nothing")
            End If
            If Input.DateIsOld = False Then
                myDK.lastvaluetext(False, 1) = Input.InputValueString
                myDK.lastvalueupdate(False, 1) = Input.InputDate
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
    ''' Caches only changed values. The return value of the delegated call is ignored, so a failure
    ''' inside it is logged there while this action still returns True. An unchanged value sets
    ''' DontTrigger.
    ''' </summary>
    Public Function WriteAction_Blob_SetInCacheWithoutTriggerOnlyOnChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK Is Nothing Then
                Throw New Exception("myDK is nothing")
            End If
            If Input.IsLastValueDifferentFromNewValue Then
                WriteAction_Blob_SetInCacheWithoutTrigger(myDK, Input)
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
    ''' Always sets Uebertragung to 1. The trigger itself is the assignment of Nothing to
    ''' lastvaluetext(True, Nothing), which is skipped whenever an earlier action set DontTrigger.
    ''' </summary>
    Public Function WriteAction_Blob_TriggerIfNeeded(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            myDK.Uebertragung = 1
            If Not Input.DontTrigger Then
                myDK.lastvaluetext(True, Nothing) = Nothing
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Only ever clears IsLastValueDifferentFromNewValue and never sets it to True. It must run
    ''' before any action that reads the flag. The comparison is on the exact string.
    ''' </summary>
    Public Function WriteAction_Blob_CheckForOnlyOnChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK.lastvaluetext(True, 1) = Input.InputValueString Then
                Input.IsLastValueDifferentFromNewValue = False
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function




#End Region

    ''' <summary>
    ''' Builds the ordered bool action list for one data point and stores it in WriteCheckList_Bool.
    ''' The date-cutting actions come first, and only when a time period is configured. Next come
    ''' the old-date check, the Nothing filter, the websocket push and the change check. These are
    ''' followed by the database write, then the cache update, with the trigger last. Because the
    ''' push comes before the change check, an unchanged value is still sent to websockets.
    ''' </summary>
    Private Sub GenerateWriteActionsForBool(ByRef input As clsDataKonfig)
        Dim myList As New List(Of clsDataKonfig.DelegateCheckNoType)
        If Not input.timePeriod = DataKonfigTimeperiod.NoTimePeriod Then
            myList.Add(AddressOf WriteActions_CutWriteDate)
            myList.Add(AddressOf WriteActions_CutDKDate)
        End If
        myList.Add(AddressOf WriteActions_CheckDateForOldDate)
        myList.Add(AddressOf WriteAction_Bool_CheckForIsNothing)
        myList.Add(AddressOf WriteAction_Bool_PushToWebsocket)
        myList.Add(AddressOf WriteAction_Bool_CheckForOnlyOnChange)

        ' Points with an ID of 0 or less get no database write action, only the cache update and
        ' the trigger.
        If input.ID > 0 Then
            Dim IsWriteHistory = input.IsWriteHistory
            ' A handler-wide NoHistory overrides the point's own history setting and disables
            ' history.
            If Me.NoHistory = True Then
                IsWriteHistory = False
            End If
            ' WriteDecisionTreeBool chooses one write delegate from four flags. Here only an exact
            ' value of 1 counts as on for onlyOnChange and Revisionssicher, while the cache choice
            ' below treats any nonzero onlyOnChange as on.
            myList.Add(WriteDecisionTreeBool.GetCorrectDelegate(IsWriteHistory, input.IsWriteLastValue, input.onlyOnChange = 1, input.Revisionssicher = 1))
        End If

        If Not input.onlyOnChange = 0 Then
            myList.Add(AddressOf WriteAction_Bool_SetInCacheWithoutTriggerOnlyOnChange)
        Else
            myList.Add(AddressOf WriteAction_Bool_SetInCacheWithoutTrigger)
        End If
        myList.Add(AddressOf WriteAction_Bool_TriggerIfNeeded)
        ' Replaces any list built earlier for this data point.
        input.WriteCheckList_Bool = myList
    End Sub


#Region "Bool"

    ''' <summary>
    ''' Always records the change, even when nothing is written. Writes doLastValue only when the
    ''' value changed and the date is not old, so old or repeated values leave the database
    ''' untouched.
    ''' </summary>
    Public Function WriteAction_Bool_TryToAddNoHistoryOnlyOnChangeToDBStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            If Input.IsLastValueDifferentFromNewValue = True Then
                If Input.DateIsOld = False Then
                    StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.doLastValue})
                End If
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes a pwritewerteWOL entry when the value changed or the date is old. An unchanged value
    ''' with a current date writes nothing.
    ''' </summary>
    Public Function WriteAction_Bool_NormalDBStackAddOnlyOnChangeWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            If Input.IsLastValueDifferentFromNewValue OrElse Input.DateIsOld Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                            .Wert = Input.InputValueIntBool,
                                            .myType = DbDkWriteType.pwritewerteWOL})
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Revision-safe counterpart: revisionsaveWOL under the same changed-or-old condition.
    ''' </summary>
    Public Function WriteAction_Bool_DBStackAddRevisionsaveOnlyOnChangeWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            If Input.IsLastValueDifferentFromNewValue OrElse Input.DateIsOld Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                            .Wert = Input.InputValueIntBool,
                                            .myType = DbDkWriteType.revisionsaveWOL})
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes on every call, whether the value changed or not. DateIsOld picks revisionsaveWOL,
    ''' otherwise revisionsave.
    ''' </summary>
    Public Function WriteAction_Bool_DBStackAddLastValueHistoryRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            If Input.DateIsOld Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                            .Wert = Input.InputValueIntBool,
                                            .myType = DbDkWriteType.revisionsaveWOL})
            Else
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                            .Wert = Input.InputValueIntBool,
                                            .myType = DbDkWriteType.revisionsave})
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' An old date is always written as pwritewerteWOL, even if the value is unchanged. A current
    ''' date writes pwritewerte only when the value changed.
    ''' </summary>
    Public Function WriteAction_Bool_DBStackAddLastValueAndHistoryOnlyIfValueChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            If Input.DateIsOld Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                            .Wert = Input.InputValueIntBool,
                                            .myType = DbDkWriteType.pwritewerteWOL})
            Else
                If Input.IsLastValueDifferentFromNewValue Then
                    StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                            .Wert = Input.InputValueIntBool,
                                            .myType = DbDkWriteType.pwritewerte})
                End If
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Same rule as the non-revision version, using revisionsaveWOL for old dates and revisionsave
    ''' for changed current values.
    ''' </summary>
    Public Function WriteAction_Bool_DBStackAddLastValueAndHistoryOnlyIfValueChangeAndHistoryRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            If Input.DateIsOld Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                            .Wert = Input.InputValueIntBool,
                                            .myType = DbDkWriteType.revisionsaveWOL})
            Else
                If Input.IsLastValueDifferentFromNewValue Then
                    StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                            .Wert = Input.InputValueIntBool,
                                            .myType = DbDkWriteType.revisionsave})
                End If
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes a WOL entry on every call, regardless of the change flag or DateIsOld. The point's
    ''' Revisionssicher value is read at call time and chooses between pwritewerteWOL and
    ''' revisionsaveWOL.
    ''' </summary>
    Public Function WriteAction_Bool_OnlyOnChangeDBStackAddWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            If myDK.Revisionssicher = 0 Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                            .Wert = Input.InputValueIntBool,
                                            .myType = DbDkWriteType.pwritewerteWOL})
            Else
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                            .Wert = Input.InputValueIntBool,
                                            .myType = DbDkWriteType.revisionsaveWOL})
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Always writes revisionsaveWOL and records the change, with no condition on the value or the
    ''' date.
    ''' </summary>
    Public Function WriteAction_Bool_NormalDBStackAddRevisionssicherWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)

            StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                            .Wert = Input.InputValueIntBool,
                                            .myType = DbDkWriteType.revisionsaveWOL})
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Always writes pwritewerteWOL and records the change, with no condition on the value or the
    ''' date.
    ''' </summary>
    Public Function WriteAction_Bool_WOLDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)

            StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate,
                                            .Wert = Input.InputValueIntBool,
                                            .myType = DbDkWriteType.pwritewerteWOL})
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes doLastValue for every current-date value, changed or not, and skips old dates. Unlike
    ''' the only-on-change variant, it does not add the point to the change list.
    ''' </summary>
    Public Function WriteAction_Bool_TryToAddNoHistoryDKToDBStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK Is Nothing Then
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

#End Region

End Class
