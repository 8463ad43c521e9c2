' Holds the write-action steps for bool and DateTime data configs, each taking the config and a
' shared input object and returning True to accept or False to reject, with exceptions logged and
' turned into False. GenerateWriteActionsForDateTime assembles these steps into an ordered
' delegate list stored on the config. Steps talk to each other only through flags on the input
' (DateIsOld, IsLastValueDifferentFromNewValue, DontTrigger) and through the config's cached last
' value, so their order matters. Date checks and change detection run first, then the database
' step, then the cache update, and the trigger step comes last.
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports SiMon_Classes

Partial Public MustInherit Class SQLDBHandlingBase
  Implements ISingleDBHandler, IDBHandlerDataVis, IDBHandlerConnections, IDBTableCreator, IDBUpdater, IDBCommonQueries, IDBEvents _
    , IDBHandlerHistory, IDBHandlerAPI, IDBHandlerApiKeys, IDBHandlerBACNet, IDBHandlerBasicUDP, IDBHandlerBeckhoff, IDBHandlerBilder _
    , IDBHandlerCMI, IDBHandlerDataKonfigs, IDBHandlerExport, IDBHandlerFilterIN, IDBHandlerFormel, IDBHandlerKNX _
    , IDBHandlerLastgang, IDBHandlerMacro, IDBHandlerMailing, IDBHandlerMeldung, IDBHandlerModBus, IDBHandlerMQTT _
    , IDBHandlerNeuralNet, IDBHandlerOPC, IDBHandlerRegel, IDBHandlerS7, IDBHandlerXAMLSchema, IDBHandlerSNMP, IDBHandlerUser _
    , IDBHandlerWebsocketConnector, IDBHandlerWWWSchema, IDBHandlerXNSystem

  '####################################
  '########## Write Actions ###########

  Public Function WriteAction_Bool_OnlyOnChangeDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    ' Reads IsLastValueDifferentFromNewValue, so the change-detection step must already have run;
    ' because that step only ever clears the flag, a value counts as changed unless it cleared it.
    Try
      If Input.IsLastValueDifferentFromNewValue = True Then
        'Only put in db if last value is different
        Me.addToChangeList(myDK.sName)
        ' Revisionssicher is tested against 0, so any nonzero setting takes the revision-safe
        ' write types.
        If myDK.Revisionssicher = 0 Then
          If Input.DateIsOld = False Then
            ' A current-dated change goes out as a full write; an old-dated change uses the WOL
            ' type so the history row is written without replacing the stored last value.
            Me.StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.pwritewerte})
          Else
            'set without last value
            Me.StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.pwritewerteWOL})
          End If
        Else
          ' The revision-safe branch writes without last value when DateIsOld is set.
          Me.StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = If(Input.DateIsOld, DbDkWriteType.revisionsaveWOL, DbDkWriteType.revisionsave)})
        End If
      Else
        'get last value and write if last value has to old date
        If myDK.lastvalueupdate >= Input.InputDate Then
          ' This is an unchanged value whose date is not newer than the cached last update, for
          ' example a cached 10:00 and an input at 09:59, so it is written without last value; an
          ' input at 10:01 would instead take the doLastValue branch and only refresh the last
          ' value.
          If myDK.Revisionssicher = 0 Then
            Me.StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.pwritewerteWOL})
          Else
            Me.StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.revisionsaveWOL})
          End If
        Else
          'write into lastvalue
          Me.StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.doLastValue})
        End If
      End If
    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  ''' <summary>
  ''' Writes every value that reaches it, without change detection; only the date decides between
  ''' the full write and the WOL write.
  ''' </summary>
  Public Function WriteAction_Bool_NormalDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      ' The config name is recorded in the change list before the write, so it is listed even if
      ' StackOrDirectWrite throws.
      Me.addToChangeList(myDK.sName)
      If Input.DateIsOld = False Then
        Me.StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.pwritewerte})
      Else
        'set without last value
        Me.StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.pwritewerteWOL})
      End If
    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  ''' <summary>
  ''' Always uses revisionsave, even for old dates, unlike the DateTime revision-safe steps that
  ''' switch to revisionsaveWOL.
  ''' </summary>
  Public Function WriteAction_Bool_NormalDBStackAddRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      Me.addToChangeList(myDK.sName)
      Me.StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueIntBool, .myType = DbDkWriteType.revisionsave})

    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  Public Function WriteAction_Bool_IgnoreValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      ' Entries that are not integers are skipped, and an empty list accepts everything; with
      ' entries "0" and "x", an input of 0 is rejected and 1 is accepted.
      For Each Item As String In myDK.m_IgnoreValuesList
        Dim Valint As Integer
        If Integer.TryParse(Item, Valint) = True Then
          If Input.InputValueIntBool = Valint Then
            Return False
          End If
        End If
      Next

    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  Public Function WriteAction_Bool_MinMaxValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      ' Both bounds are inclusive: with minValue 0 and maxValue 1, inputs 0 and 1 pass and 2 or -1
      ' return False.
      If Input.InputValueIntBool > myDK.maxValue OrElse
                        Input.InputValueIntBool < myDK.minValue Then
        Return False
      End If
    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  Public Function WriteAction_Bool_PushToWebsocket(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      ' The value and date are turned into text with ToString, so the date text follows the
      ' current culture's format.
      Me.SendDK2WebsocketAsync(myDK.sName, Input.InputValueIntBool.ToString, Input.InputDate.ToString, myDK, Input.IsFromUDP, Input.WebsocketsToIgnore)
    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  Public Function WriteAction_Bool_ValueChangeRange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      ' The window starts at the cached lastvalueupdate: with valueChangeTimeRange 30 and a last
      ' update at 10:00:00, an input at 10:00:20 falls inside and one at 10:00:40 falls outside
      ' and is accepted; a range of 0 or less skips the check.
      If myDK.valueChangeTimeRange > 0 Then
        'get newest date
        If Input.InputDate <= myDK.lastvalueupdate.AddSeconds(myDK.valueChangeTimeRange) Then
          Dim newAbs As Double = -1
          If newAbs <> -1 Then
            If newAbs >= myDK.valueChangeRange Then
              'Wert verwerfen
              Return False
            Else
              'Wert übernehmen
            End If
          Else
            'Wert übernehmen, da noch nix zum Vergleich
          End If
        Else
          'Wert übernehmen, da letzter wert zu lange her
        End If
      Else
        'Mach Nix, da keine Range
      End If
    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  Public Function WriteAction_Bool_CheckForIsNothing(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      ' Returns False for an input that IsNothing reports as missing, before the normalisation
      ' below.
      If PortingFromFramework.IsNothing(Input.InputValueIntBool) Then
        Return False
      End If
      'All Integer other than 0 should be set to 1
      If Input.InputValueIntBool <> 0 Then
        ' Input is shared by all later steps, so an input of 5 or -1 becomes 1 here, and the
        ' change comparison, cache and database writes all see only 0 or 1.
        Input.InputValueIntBool = 1
      End If

    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  Public Function WriteAction_Bool_SetInCacheWithoutTrigger(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      If myDK Is Nothing Then
        Throw New Exception("myDK is nothing")
      End If

      If Input.DateIsOld = False Then
        ' The cache setters are called with False; only TriggerIfNeeded calls the setter with
        ' True.
        myDK.lastvaluebool(False) = Input.InputValueIntBool
        myDK.lastvalueupdate(False) = Input.InputDate
      Else
        ' Old-dated values leave the cache untouched and instead mark the input, so the trigger
        ' step skips them.
        Input.DontTrigger = True
      End If
    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  Public Function WriteAction_Bool_SetInCacheWithoutTriggerOnlyOnChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      If myDK Is Nothing Then
        Throw New Exception("myDK is nothing")
      End If

      If Input.IsLastValueDifferentFromNewValue = True Then
        ' The nested call's return value is ignored; it logs its own exceptions, so a failure
        ' there still lets this step return True.
        WriteAction_Bool_SetInCacheWithoutTrigger(myDK, Input)

      Else
        ' An unchanged value neither updates the cache nor triggers.
        Input.DontTrigger = True
      End If
    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  Public Function WriteAction_Bool_TriggerIfNeeded(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      ' Uebertragung is set to 1 whether or not the trigger below runs.
      myDK.Uebertragung = 1  ' Zugriff
      ' The assignment is skipped when an earlier step set DontTrigger for an old or unchanged
      ' value.
      If Not Input.DontTrigger Then
        myDK.lastvaluebool(True, Nothing) = Nothing
      End If
    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  Public Function WriteAction_Bool_CheckForOnlyOnChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      ' Compares against lastvaluebool read with True; equal values clear the flag, but the flag
      ' is never set back to True here.
      If myDK.lastvaluebool(True) = Input.InputValueIntBool Then
        Input.IsLastValueDifferentFromNewValue = False
      End If
    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  Public Function WriteAction_NoAction(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    ' Accepts every value without touching the config or the input, so it can sit in a list
    ' wherever a step is required.
    Return True
  End Function

  Public Function WriteAction_WriteDkWithoutStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Dim ret As Integer = 1

    ' Each call opens its own config and history connections instead of using the write stack, and
    ' releases them in Finally.
    Dim connConfig As IDbConnection = Me.GetNewConnection(DBConnectionType.Config, True)
    Dim connHistory As IDbConnection = Me.GetNewConnection(DBConnectionType.History, True)
    Try
      ' Always uses doLastValue, so this path only updates the last value, whatever the config's
      ' history settings.
      Dim myDbWriteArgs As New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .myType = DbDkWriteType.doLastValue}
      Select Case myDK.valuetyp
        Case clsDataKonfig.DataKonfigTyp._Bool
          myDbWriteArgs.Wert = Input.InputValueIntBool
        Case clsDataKonfig.DataKonfigTyp._Bool
          myDbWriteArgs.Wert = Input.InputValueIntBool
        Case clsDataKonfig.DataKonfigTyp._Numeric
          myDbWriteArgs.Wert = Input.InputValueNumeric
        Case clsDataKonfig.DataKonfigTyp._String
          myDbWriteArgs.Wert = Input.InputValueString
        Case clsDataKonfig.DataKonfigTyp._String
          myDbWriteArgs.Wert = Input.InputValueString
        Case clsDataKonfig.DataKonfigTyp._DateTime
          myDbWriteArgs.Wert = Input.InputValueDateTime
        ' A value type not listed above is rejected without calling DbDkWrite.
        Case Else
          ReleaseDBObject(connConfig)
          ReleaseDBObject(connHistory)
          Return False
      End Select
      ' The final False argument is passed straight through to DbDkWrite; this method succeeds
      ' only if DbDkWrite returns 1.
      ret = Me.DbDkWrite(myDbWriteArgs, connConfig, connHistory, False)
    Catch ex As Exception
      LogError(ex)
      Return False
    Finally
      If connConfig IsNot Nothing Then
        Me.ReleaseDBObject(connConfig)
      End If
      If connHistory IsNot Nothing Then
        Me.ReleaseDBObject(connHistory)
      End If
    End Try

    ' ret starts at 1 and is only replaced by DbDkWrite's result, so any other return code from it
    ' gives False.
    If ret = 1 Then
      Return True
    Else
      Return False
    End If
  End Function

  Public Function WriteActions_CutWriteDate(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      ' Passes the config's time period and the input date to CutDate; any change to the date
      ' comes from that helper.
      DataKonfigTimeperiodHelpers.CutDate(myDK.timePeriod, Input.InputDate)
    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  Public Function WriteActions_CutDKDate(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      ' Cuts the config's own date to the same period, so the old-date check that follows compares
      ' two cut dates.
      myDK.CutDate()
    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  Public Function WriteActions_CheckDateForOldDate(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      ' Strictly greater: with a stored date of 12:00, an input at 11:59 is old and one at 12:00
      ' is not. The flag is only ever set to True here.
      If myDK.Datum > Input.InputDate Then
        Input.DateIsOld = True
      End If
      Me.Trace_CheckDateForOldDate(myDK, Input)
    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  Private Sub GenerateWriteActionsForDateTime(ByRef input As clsDataKonfig)
    Dim myWriteCheckList As New List(Of clsDataKonfig.DelegateCheckNoType)
    'Standard checks
    If PortingFromFramework.IsNothing(input.m_IgnoreValuesList) = False Then
      If input.m_IgnoreValuesList.Count > 0 Then
        myWriteCheckList.Add(AddressOf WriteAction_DateTime_IgnoreValues)
      End If
    End If
    ' Min and max both 0 means no range is configured, so no range step is added.
    If input.maxValue <> 0 OrElse input.minValue <> 0 Then
      myWriteCheckList.Add(AddressOf WriteAction_DateTime_MinMaxValues)
    End If
    If input.valueChangeRange > 0 Then
      myWriteCheckList.Add(AddressOf WriteAction_DateTime_ValueChangeRange)
    End If
    ' The two cut steps go in before the old-date check so that the check compares cut dates.
    If input.timePeriod <> DataKonfigTimeperiod.NoTimePeriod Then
      myWriteCheckList.Add(AddressOf WriteActions_CutWriteDate)
      myWriteCheckList.Add(AddressOf WriteActions_CutDKDate)
    End If
    myWriteCheckList.Add(AddressOf WriteActions_CheckDateForOldDate)
    myWriteCheckList.Add(AddressOf WriteAction_DateTime_CheckForIsNothing)
    myWriteCheckList.Add(AddressOf WriteAction_DateTime_PushToWebsocket)
    'Case checks
    myWriteCheckList.Add(AddressOf WriteAction_DateTime_CheckForOnlyOnChange)
    ' The database step is only added for configs with ID greater than 0; others only update the
    ' cache and trigger.
    If input.ID > 0 Then
      Dim NeedHistoryWrite As Boolean = input.IsWriteHistory()
      ' NoHistory on the handler turns history writing off for every config.
      If Me.NoHistory = True Then
        NeedHistoryWrite = False
      End If
      ' Selects one database step from the history, last-value, only-on-change and revision-safe
      ' settings.
      myWriteCheckList.Add(Me.WriteDecisionTreeDateTime.GetCorrectDelegate(NeedHistoryWrite, input.IsWriteLastValue(), input.onlyOnChange = 1, input.Revisionssicher = 1))
    End If
    ' Any nonzero onlyOnChange counts as True here and selects the variant that skips unchanged
    ' values.
    If input.onlyOnChange Then
      myWriteCheckList.Add(AddressOf WriteAction_DateTime_SetInCacheWithoutTriggerOnlyOnChange)
    Else
      myWriteCheckList.Add(AddressOf WriteAction_DateTime_SetInCacheWithoutTrigger)
    End If
    ' Added last, after the cache update, so DontTrigger is final by the time it is read.
    myWriteCheckList.Add(AddressOf WriteAction_DateTime_TriggerIfNeeded)
    ' Replaces any earlier list on the config.
    input.WriteCheckList_DateTime = myWriteCheckList
  End Sub

  Public Function WriteAction_DateTime_TryToAddNoHistoryOnlyOnChangeToDBStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      Me.addToChangeList(myDK.sName)
      ' Writes only the last value, and only for a changed value with a current date; the name is
      ' still added to the change list when nothing is written.
      If Input.IsLastValueDifferentFromNewValue = True AndAlso
          Input.DateIsOld = False Then
        Me.StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.doLastValue})
      End If
    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  Public Function WriteAction_DateTime_NormalDBStackAddOnlyOnChangeWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      Me.addToChangeList(myDK.sName)
      ' Old-dated values are written even when unchanged, and an unchanged current value is
      ' dropped; every write uses the WOL type.
      If Input.IsLastValueDifferentFromNewValue OrElse
        Input.DateIsOld Then
        Me.StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.pwritewerteWOL})
      End If
    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  Public Function WriteAction_DateTime_DBStackAddRevisionsaveOnlyOnChangeWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      Me.addToChangeList(myDK.sName)
      ' Same rule as the non-revision variant, but every write goes out as revisionsaveWOL.
      If Input.IsLastValueDifferentFromNewValue OrElse
        Input.DateIsOld Then
        Me.StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.revisionsaveWOL})
      End If
    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  Public Function WriteAction_DateTime_DBStackAddLastValueHistoryRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      Me.addToChangeList(myDK.sName)
      ' Every value is written: old dates as revisionsaveWOL, current ones as revisionsave, with
      ' no change check.
      If Input.DateIsOld = True Then
        Me.StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.revisionsaveWOL})
      Else
        Me.StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.revisionsave})
      End If

    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  Public Function WriteAction_DateTime_DBStackAddLastValueAndHistoryOnlyIfValueChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      Me.addToChangeList(myDK.sName)
      ' Old-dated values are always written as WOL, even when unchanged; a current value is
      ' written in full only if it changed.
      If Input.DateIsOld = True Then
        Me.StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.pwritewerteWOL})
      Else
        If Input.IsLastValueDifferentFromNewValue = True Then
          Me.StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.pwritewerte})
        End If
      End If
    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function

  Public Function WriteAction_DateTime_DBStackAddLastValueAndHistoryOnlyIfValueChangeAndHistoryRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Try
      Me.addToChangeList(myDK.sName)
      ' Same split as the step above, but with the revision-safe write types: revisionsaveWOL for
      ' old dates and revisionsave for changed current values.
      If Input.DateIsOld = True Then
        Me.StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.revisionsaveWOL})
      Else
        If Input.IsLastValueDifferentFromNewValue = True Then
          Me.StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueDateTime, .myType = DbDkWriteType.revisionsave})
        End If
      End If
    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
    Return True
  End Function
End Class
