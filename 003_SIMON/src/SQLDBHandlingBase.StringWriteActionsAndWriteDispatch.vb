' Runs a per-data-point write pipeline and supplies its string-typed steps.
' SchreibeDataWert2DB_ByDataKonfig wraps the raw value in a clsWriteAction_Input, fetches or
' generates the data point's delegate list, and runs the delegates in order under the data point's
' WriteSemaphore. A step that returns False stops the remaining steps. Steps share state only
' through the Input flags (DateIsOld, IsLastValueDifferentFromNewValue, DontTrigger), so a
' flag-setting step must come before the steps that read it. Storage steps go through
' StackOrDirectWrite, and the History helpers forward to the generic executors with
' DBConnectionType.History.
Imports SiMon_Classes
Imports Polly
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports WebSockets.Common

Partial Public MustInherit Class SQLDBHandlingBase
    Implements ISingleDBHandler
    Implements IDBHandlerDataVis
    Implements IDBHandlerConnections
    Implements IDBTableCreator
    Implements IDBUpdater
    Implements IDBCommonQueries
    Implements IDBEvents
    Implements IDBHandlerHistory
    Implements IDBHandlerAPI
    Implements IDBHandlerApiKeys
    Implements IDBHandlerBACNet
    Implements IDBHandlerBasicUDP
    Implements IDBHandlerBeckhoff
    Implements IDBHandlerDataKonfigs
    Implements IDBHandlerBilder
    Implements IDBHandlerCMI
    Implements IDBHandlerExport
    Implements IDBHandlerFilterIN
    Implements IDBHandlerFormel
    Implements IDBHandlerKNX
    Implements IDBHandlerLastgang
    Implements IDBHandlerMacro
    Implements IDBHandlerMailing
    Implements IDBHandlerMeldung
    Implements IDBHandlerModBus
    Implements IDBHandlerMQTT
    Implements IDBHandlerNeuralNet
    Implements IDBHandlerOPC
    Implements IDBHandlerRegel
    Implements IDBHandlerS7
    Implements IDBHandlerXAMLSchema
    Implements IDBHandlerSNMP
    Implements IDBHandlerUser
    Implements IDBHandlerWebsocketConnector
    Implements IDBHandlerWWWSchema
    Implements IDBHandlerXNSystem



    ''' <summary>
    ''' Queues every value without consulting IsLastValueDifferentFromNewValue, always putting the
    ''' name on the change list. The write type is always a WOL variant: pwritewerteWOL when
    ''' Revisionssicher is 0, otherwise revisionsaveWOL, whatever DateIsOld says.
    ''' </summary>
    Public Function WriteAction_String_OnlyOnChangeDBStackAddWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            If myDK.Revisionssicher = 0 Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.pwritewerteWOL})
            Else
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.revisionsaveWOL})
            End If
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Always adds to the change list and queues revisionsaveWOL, without checking Revisionssicher,
    ''' DateIsOld or whether the value changed.
    ''' </summary>
    Public Function WriteAction_String_NormalDBStackAddRevisionssicherWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.revisionsaveWOL})
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Always adds to the change list and queues pwritewerteWOL, even for data points with
    ''' Revisionssicher set.
    ''' </summary>
    Public Function WriteAction_String_WOLDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.pwritewerteWOL})
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Queues a doLastValue write only for inputs whose date is not old; old-dated values are
    ''' dropped but the step still returns True. The data point is not added to the change list
    ''' here.
    ''' </summary>
    Public Function WriteAction_String_TryToAddNoHistoryDKToDBStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            ' A missing data point becomes a logged exception and a False result, which stops the
            ' pipeline.
            If myDK Is Nothing Then Throw New Exception("myDK is nothing")

            If Not Input.DateIsOld Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.doLastValue})
            End If
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Chooses the write type from three inputs. Changed, Revisionssicher 0, fresh date gives
    ''' pwritewerte; changed with an old date gives pwritewerteWOL. With Revisionssicher set, it
    ''' gives revisionsave or revisionsaveWOL. Only changed values reach the change list. The result
    ''' depends on CheckForOnlyOnChange having run earlier in the pipeline.
    ''' </summary>
    Public Function WriteAction_String_OnlyOnChangeDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If Input.IsLastValueDifferentFromNewValue Then
                addToChangeList(myDK.sName)
                If myDK.Revisionssicher = 0 Then
                    If Not Input.DateIsOld Then
                        StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.pwritewerte})
                    Else
                        StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.pwritewerteWOL}) 'old date: dont first to first place
                    End If
                Else
                    StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = If(Input.DateIsOld, DbDkWriteType.revisionsaveWOL, DbDkWriteType.revisionsave)})
                End If
            Else
                ' Unchanged value: if the stored update time is the same as or newer than the
                ' input date, the write is queued as WOL. For example, stored 12:00:05 and input
                ' 12:00:00 gives WOL; stored 11:59 gives doLastValue.
                If myDK.lastvalueupdate >= Input.InputDate Then
                    If myDK.Revisionssicher = 0 Then
                        StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.pwritewerteWOL})
                    Else
                        StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.revisionsaveWOL})
                    End If
                Else
                    StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.doLastValue})
                End If
            End If
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Adds to the change list on every call and picks between pwritewerte and pwritewerteWOL by
    ''' DateIsOld alone; Revisionssicher is not consulted.
    ''' </summary>
    Public Function WriteAction_String_NormalDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            If Not Input.DateIsOld Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.pwritewerte})
            Else
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.pwritewerteWOL}) 'old date: dont first to first place
            End If
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Always queues revisionsave, even for old dates, unlike the WOL variant above.
    ''' </summary>
    Public Function WriteAction_String_NormalDBStackAddRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.revisionsave})
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Filter step: an exact, case-sensitive string match against any entry of m_IgnoreValuesList
    ''' returns False and halts the pipeline. An empty list lets every value pass.
    ''' </summary>
    Public Function WriteAction_String_IgnoreValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            For Each i As String In myDK.m_IgnoreValuesList
                If Input.InputValueString = i Then Return False
            Next
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function
    Public Function WriteAction_String_MinMaxValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            ' Both bounds are inclusive: with min 0 and max 100, "100" passes and "100.5" fails.
            ' CDbl parses with the current culture. A non-numeric string throws, is logged and
            ' returns False, so it is rejected as well.
            If CDbl(Input.InputValueString) > myDK.maxValue OrElse CDbl(Input.InputValueString) < myDK.minValue Then
                Return False
            End If
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Forwards name, value and date as strings together with the UDP origin flag and the sockets
    ''' to skip. It returns True once the call returns, without observing the outcome of the
    ''' asynchronous send.
    ''' </summary>
    Public Function WriteAction_String_PushToWebsocket(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try

            SendDK2WebsocketAsync(myDK.sName, Input.InputValueString.ToString(), Input.InputDate.ToString(), myDK, Input.IsFromUDP, Input.WebsocketsToIgnore)


        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Rejects jumps that are too large inside a time window after the last update. With
    ''' valueChangeTimeRange 10, last update 12:00:00, last "20" and range 10: input "35" at
    ''' 12:00:05 differs by 15, which is at least 10, so it returns False. The same value at
    ''' 12:00:11 lies outside the window and passes. A range of 0 or less disables the check.
    ''' </summary>
    Public Function WriteAction_String_ValueChangeRange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK.valueChangeTimeRange > 0 Then
                If Input.InputDate <= (myDK.lastvalueupdate.AddSeconds(myDK.valueChangeTimeRange)) Then
                    Dim dblWertDBLast As Double = -1
                    ' Both cached and new text must parse as numbers; otherwise the exception path
                    ' returns False and the pipeline stops.
                    dblWertDBLast = Math.Abs(CDbl(myDK.lastvaluetext) - CDbl(Input.InputValueString))
                    If Not dblWertDBLast = -1 Then
                        If dblWertDBLast >= myDK.valueChangeRange Then
                            Return False
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function
    Public Function WriteAction_String_CheckForIsNothing(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            ' Stops the pipeline for a value that PortingFromFramework.IsNothing reports as
            ' nothing.
            If PortingFromFramework.IsNothing(Input.InputValueString) Then
                Return False
            End If

        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Updates the in-memory cache directly through the indexed lastvaluetext and lastvalueupdate
    ''' setters with arguments (False, 1), bypassing the trigger setter used in TriggerIfNeeded.
    ''' </summary>
    Public Function WriteAction_String_SetInCacheWithoutTrigger(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try

            If myDK Is Nothing Then Throw New Exception("myDK is nothing")

            If Not Input.DateIsOld Then
                myDK.lastvaluetext(False, 1) = Input.InputValueString
                myDK.lastvalueupdate(False, 1) = Input.InputDate
            Else
                ' For an old date the cache keeps the newer value, and DontTrigger makes the later
                ' TriggerIfNeeded step skip its notification assignment.
                Input.DontTrigger = True
            End If
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Delegates to SetInCacheWithoutTrigger only for changed values and ignores its Boolean
    ''' result. An unchanged value leaves the cache as is and suppresses the trigger.
    ''' </summary>
    Public Function WriteAction_String_SetInCacheWithoutTriggerOnlyOnChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try

            If myDK Is Nothing Then Throw New Exception("myDK is nothing")

            If Input.IsLastValueDifferentFromNewValue Then
                WriteAction_String_SetInCacheWithoutTrigger(myDK, Input)
            Else
                Input.DontTrigger = True
            End If
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Uebertragung is set to 1 on every call. The lastvaluetext assignment with True as first
    ''' argument is skipped only when an earlier step set DontTrigger.
    ''' </summary>
    Public Function WriteAction_String_TriggerIfNeeded(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            myDK.Uebertragung = 1

            If Not Input.DontTrigger Then myDK.lastvaluetext(True, Nothing) = Nothing
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Can only clear IsLastValueDifferentFromNewValue, never set it, so a changed value keeps
    ''' whatever the input object started with. It must run before the OnlyOnChange steps that read
    ''' the flag.
    ''' </summary>
    Public Function WriteAction_String_CheckForOnlyOnChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK.lastvaluetext = Input.InputValueString Then
                Input.IsLastValueDifferentFromNewValue = False
            End If
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Empty tracing hooks called around the dispatch, so writeIdentifier stays "" and reaches
    ''' CallDatakonfigActions unchanged.
    ''' </summary>
    Private Sub Trace_SchreibeDataWert2DB_ByDataKonfig(dk As clsDataKonfig,
                                                         _WertInt As Integer,
                                                         _WertBool As Integer,
                                                         _WertNumeric As Double,
                                                         _WertText As String,
                                                         _WertDate As Date,
                                                         _Datum As Date,
                                                         ByRef writeIdentifier As String)
    End Sub
    Private Sub Trace_CallDatakonfigAction_BeforeAction(dk As clsDataKonfig, actionCall As clsDataKonfig.DelegateCheckNoType, actionIndex As Integer, debugIdentifier As String)
    End Sub
    Private Sub Trace_CallDatakonfigAction_AfterAction(dk As clsDataKonfig, actionIndex As Integer, debugIdentifier As String, success As Boolean)
    End Sub
    Private Sub Trace_CheckDateForOldDate(myDK As clsDataKonfig, Input As clsWriteAction_Input)
    End Sub
    ''' <summary>
    ''' Returns 0 after all actions succeed. It returns -1 for a missing data point, an unhandled
    ''' valuetyp, an empty action list, any action returning False, or an exception. The semaphore
    ''' is held for the whole pipeline, so writes to the same data point run one at a time.
    ''' </summary>
    Public Function SchreibeDataWert2DB_ByDataKonfig(ByRef dk As clsDataKonfig, ByVal _wertTyp As Integer, ByVal _Datum As Date, Optional ByVal _WertInt As Integer = 0, Optional ByVal _WertBool As Integer = 0, Optional ByVal _WertNumeric As Double = 0.0, Optional ByVal _WertText As String = "", Optional ByVal isUDPReceive As Boolean = False, Optional ByVal dontTriggerNotify As Boolean = False, Optional websocketsToIgnore As List(Of WebSocketBase) = Nothing, Optional ByVal _WertDate As Date = Nothing) As Integer Implements IDBHandlerDataKonfigs.SchreibeDataWert2DB_ByDataKonfig
        If dk Is Nothing Then Return -1
        Try
            Dim writeIdentifier As String = ""
            Trace_SchreibeDataWert2DB_ByDataKonfig(dk, _WertInt, _WertBool, _WertNumeric, _WertText, _WertDate, _Datum, writeIdentifier)

            dk.WriteSemaphore.Wait()

            Dim input As clsWriteAction_Input = Nothing
            ' Each value type chooses which raw argument becomes the input; the other value
            ' arguments are ignored. _String and _XAML both use _WertText. Any other valuetyp
            ' leaves input as Nothing.
            Select Case dk.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Integer
                    input = New clsWriteAction_Input(_WertInt, _Datum, isUDPReceive, dontTriggerNotify, True, websocketsToIgnore)
                Case clsDataKonfig.DataKonfigTyp._Bool
                    input = New clsWriteAction_Input(_WertBool, _Datum, isUDPReceive, dontTriggerNotify, True, websocketsToIgnore)
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    input = New clsWriteAction_Input(_WertNumeric, _Datum, isUDPReceive, dontTriggerNotify, True, websocketsToIgnore)
                Case clsDataKonfig.DataKonfigTyp._String
                    input = New clsWriteAction_Input(_WertText, _Datum, isUDPReceive, dontTriggerNotify, True, websocketsToIgnore)
                Case clsDataKonfig.DataKonfigTyp._XAML
                    input = New clsWriteAction_Input(_WertText, _Datum, isUDPReceive, dontTriggerNotify, True, websocketsToIgnore)
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    input = New clsWriteAction_Input(_WertDate, _Datum, isUDPReceive, dontTriggerNotify, True, websocketsToIgnore)
            End Select

            ' The Return sits inside the Try, so the Finally block still releases the semaphore.
            If input Is Nothing Then
                LogError($"Could not generate database input for dk: {dk.sName} ({dk.valuetyp})")
                Return -1
            End If

            ' The list is reused from the data point when present; generation runs only on the
            ' first write or after the list was emptied.
            Dim writeactions = GenerateWriteActionsIfNecessary(dk)

            If writeactions Is Nothing Then
                LogError($"Could not generate write actions for dk: {dk.sName} ({dk.valuetyp})")
                Return -1
            End If

            If Not CallDatakonfigActions(dk, input, writeactions, writeIdentifier) Then
                Return -1
            End If

        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            dk.WriteSemaphore.Release()
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Uses the data point's cached list if it has entries; otherwise asks DKWritePipelineFactory
    ''' to fill it and reads it back. Nothing is returned when generation still yields no actions,
    ''' which the caller turns into -1.
    ''' </summary>
    Private Function GenerateWriteActionsIfNecessary(dk As clsDataKonfig) As List(Of clsDataKonfig.DelegateCheckNoType)
        Dim actions = dk.GetWriteActions
        If actions IsNot Nothing AndAlso actions.Count > 0 Then
            Return actions
        End If

        DKWritePipelineFactory.GenerateWriteActions(dk)
        actions = dk.GetWriteActions

        'Darf danach niemals Nothing oder 0 sein
        If actions Is Nothing OrElse actions.Count = 0 Then
            Return Nothing
        End If

        Return actions
    End Function

    Private Function CallDatakonfigActions(ByRef dk As clsDataKonfig, inputParameter As clsWriteAction_Input, actionCalls As List(Of clsDataKonfig.DelegateCheckNoType), Optional debugIdentifier As String = Nothing) As Boolean
        ' Pairs each delegate with its position so the trace hooks can report which step ran; the
        ' order of the list is the order of execution.
        For Each actionAndIndex In actionCalls.Select(Function(Action, Index) (Action, Index))
            Dim actionCall = actionAndIndex.Action
            Dim actionIndex = actionAndIndex.Index

            Trace_CallDatakonfigAction_BeforeAction(dk, actionCall, actionIndex, debugIdentifier)
            Dim succeeded = actionCall(dk, inputParameter)
            Trace_CallDatakonfigAction_AfterAction(dk, actionIndex, debugIdentifier, succeeded)

            ' Short-circuit: later steps, including storage and trigger steps, never run after a
            ' failed filter.
            If Not succeeded Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Config data points are written immediately via WriteAction_WriteDkWithoutStack, and the
    ''' prepared MyItem, including its write type, is discarded. All others are queued through
    ''' AddToDBStack.
    ''' </summary>
    Private Sub StackOrDirectWrite(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input, ByVal MyItem As DbDkWriteArgs)
        If myDK.IsConfig Then
            WriteAction_WriteDkWithoutStack(myDK, Input)
            Return
        End If
        AddToDBStack(MyItem)
    End Sub
    ''' <summary>
    ''' Errors are logged and swallowed, so the caller gets no signal when the delete fails.
    ''' </summary>
    Public Sub DeleteAllFromTableHistory(tablename As String)
        Try
            DeleteAllFromTable(tablename, DBConnectionType.History)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' On an exception the error is logged and Nothing is returned, so callers must check the
    ''' reader before use.
    ''' </summary>
    Public Function DoExecuteReaderHistory(_statement As String, ByRef commandobj As DbCommand) As DbDataReader
        Try
            Return DoExecuteReader(_statement, commandobj, DBConnectionType.History)
        Catch ex As Exception
            LogError(ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' On an exception Nothing is returned, which as an Integer is 0, the same value as zero
    ''' affected rows.
    ''' </summary>
    Public Function DoExecuteNonQueryHistory(_statement As String) As Integer
        Try
            Return DoExecuteNonQuery(_statement, DBConnectionType.History, Nothing)
        Catch ex As Exception
            LogError(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same result rule as the string overload: a logged exception yields 0.
    ''' </summary>
    Public Function DoExecuteNonQueryHistory(ByRef commandobj As DbCommand) As Integer
        Try
            Return DoExecuteNonQuery(commandobj, DBConnectionType.History)
        Catch ex As Exception
            LogError(ex)
        End Try
        Return Nothing
    End Function

End Class
