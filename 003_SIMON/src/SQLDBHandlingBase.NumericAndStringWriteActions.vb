Imports System.Linq
Imports SIMON.DatabaseGeneric
Imports SiMon_Classes
Imports SiMon_Common
Imports SimonDBService.LogLevelHandler
Imports SimonDBService.SimonDBCache

Partial Public MustInherit Class SQLDBHandlingBase

#Region "Public Properties"


#End Region ' Public Properties

#Region "Write Daten"

#Region "Numeric"
#Region "WriteActions: Numeric"
#Region "OnlyOnChange"

    ''' <summary>
    ''' this is a writeAction. It ads the input date to writedb stack. this dk is writeoldvalue = 2. so for each change of the input db will make a write entry and a readentry.
    ''' </summary>
    ''' <param name="myDK"></param>
    ''' <param name="Input"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteAction_Numeric_OnlyOnChangeDBStackAddWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            ' Revisionssicher 0 means the normal table. Any other value selects the
            ' revision-safe write.
            If myDK.Revisionssicher = 0 Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.pwritewerteWOL})
            Else
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.revisionsaveWOL})
            End If

        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' this is a writeaction. it adds the input date to writedb stack. this dk is writeoldvalue = 2 && Revisionssicher = 2 so for each change of the input db will make a write entry and a writeentry.
    ''' </summary>
    ''' <param name="myDK"></param>
    ''' <param name="Input"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteAction_Numeric_NormalDBStackAddRevisionssicherWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.revisionsaveWOL})

        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' this is a writeaction. it ads the input date to writedb stack. this dk is writeoldvalue = 2. so for each change of the input db will make a write entry and a readentry.
    ''' calls WOL function.
    ''' </summary>
    ''' <param name="myDK"></param>
    ''' <param name="Input"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteAction_Numeric_WOLDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            ' Die Daten in die writewerte Tabelle eintragen
            StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.pwritewerteWOL})
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The input will put to doLastValueOnly. 
    ''' This is a WriteAction for a DK that should only write in lastvalue and not to pwritewerte. 
    ''' </summary>
    ''' <param name="myDK"></param>
    ''' <param name="Input"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteAction_Numeric_TryToAddNoHistoryDKToDBStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            ' This check runs before myDK is used, so a missing DK is logged with this message
            ' and returns False.
            If myDK Is Nothing Then Throw New Exception("myDK is nothing")
            ' An old-dated value must not replace the last value, so it is dropped here with
            ' no write at all.
            If Input.DateIsOld = False Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.doLastValue})
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' If the dk is has the option only on change 1 and has an valid ID.  It should wrote only to the pwritewerte and revisionsave database
    ''' if the Value is different from the last value or an other part of the program triggered an wol write
    ''' </summary>
    ''' <param name="myDK"></param>
    ''' <param name="Input"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteAction_Numeric_OnlyOnChangeDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            ' die Werte checken um zu sehen, ob sie geschrieben werden dürfen
            If Input.IsLastValueDifferentFromNewValue = True Then
                addToChangeList(myDK.sName)
                ' Die Daten in die writewerte  Tabelle eintragen, wenn sie sich geändert hat
                If myDK.Revisionssicher = 0 Then
                    ' A changed but old-dated value goes to history as a WOL write instead of
                    ' a plain pwritewerte write.
                    If Input.DateIsOld = False Then
                        StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.pwritewerte})
                    Else
                        StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.pwritewerteWOL})
                    End If
                Else
                    ' With Revisionssicher set, a changed value is written revision-safe, in WOL
                    ' form when its date is old.
                    StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = If(Input.DateIsOld, DbDkWriteType.revisionsaveWOL, DbDkWriteType.revisionsave)})
                End If
            Else
                'wenn zeit nicht größer als letzte Updatezeit aus lastwert dann in die Historie schreiben
                If (Input.InputDate <= myDK.lastvalueupdate) Then
                    If myDK.Revisionssicher = 0 Then
                        StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.pwritewerteWOL})
                    Else
                        StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.revisionsaveWOL})
                    End If
                Else
                    StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.doLastValue})
                End If
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    Public Function WriteAction_Numeric_NormalDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try

            ' Die Daten in die writewerte  Tabelle eintragen
            addToChangeList(myDK.sName)
            ' Old-dated values are written as WOL, current ones as plain pwritewerte. Both are
            ' written whether or not the value changed.
            If Input.DateIsOld = False Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.pwritewerte})
            Else
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.pwritewerteWOL})
            End If

        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    Public Function WriteAction_Numeric_NormalDBStackAddRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try

            addToChangeList(myDK.sName)
            StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueNumeric, .myType = DbDkWriteType.revisionsave})

        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

#End Region ' OnlyOnChange

    ''' <summary>
    ''' If a Dk has for every possible value of a double to ignore the value
    ''' </summary>
    ''' <param name="myDK"></param>
    ''' <param name="Input"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteAction_Numeric_IgnoreValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            'Prepare a string to double list and ignore every value
            For Each tmpStr As String In myDK.m_IgnoreValuesList
                Dim tmpDouble As Double
                ' Entries that do not parse as Double are skipped without notice. The parse
                ' uses the current culture, so "1,5" and "1.5" may not both be read as one and
                ' a half.
                If Double.TryParse(tmpStr, tmpDouble) Then
                    ' The match is exact equality, so an ignore entry only hits values that
                    ' parse to the identical Double.
                    If Input.InputValueNumeric = tmpDouble Then
                        ' False marks the value as ignored. An exception in the catch below
                        ' also returns False, so callers cannot tell a failure from a
                        ' rejection.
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

    Public Function WriteAction_Numeric_MinMaxValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            ' Both bounds are inclusive: a value equal to minValue or maxValue passes. NaN
            ' compares false both ways, so it is not rejected here.
            If Input.InputValueNumeric > myDK.maxValue OrElse Input.InputValueNumeric < myDK.minValue Then
                Return False
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function


    Public Function WriteAction_Numeric_PushToWebsocket(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            ' The value and date are turned into text with the current culture's formatting.
            Call SendDK2WebsocketAsync(myDK.sName, Input.InputValueNumeric.ToString, Input.InputDate.ToString, myDK, Input.IsFromUDP, Input.WebsocketsToIgnore)
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    Public Function WriteAction_Numeric_ValueChangeRange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK.valueChangeTimeRange > 0 Then
                ' A value is rejected only inside the window of valueChangeTimeRange seconds
                ' after the last cached update. For example, last value 5.0 at 12:00:00,
                ' window 10 s and valueChangeRange 10: a value of 20.0 at 12:00:08 differs by
                ' 15, so it returns False. The same value at 12:00:11 passes. A window of zero
                ' or less skips this check.
                If Input.InputDate <= myDK.lastvalueupdate.AddSeconds(myDK.valueChangeTimeRange) Then
                    Dim difference As Double = -1
                    difference = Math.Abs(myDK.lastvaluenumeric - Input.InputValueNumeric)
                    If difference <> -1 Then
                        If difference >= myDK.valueChangeRange Then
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

    Public Function WriteAction_Numeric_CheckForIsNothing(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If IsNothing(Input.InputValueNumeric) Then Return False
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    Public Function WriteAction_Numeric_SetInCacheWithoutTrigger(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            ' This check runs before myDK is used, so a missing DK is logged with this message
            ' and returns False.
            If myDK Is Nothing Then Throw New Exception("myDK is nothing")
            ' Old-dated values never overwrite the cache, so lastvaluenumeric and
            ' lastvalueupdate never move back in time. They are always set together.
            If Input.DateIsOld = False Then
                'write to chache, but don't trigger
                myDK.lastvaluenumeric = Input.InputValueNumeric
                myDK.lastvalueupdate = Input.InputDate
            Else
                ' don't trigger if the input date of the value ist older the lastvalueupdate
                Input.DontTrigger = True
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function


    Public Function WriteAction_Numeric_SetInCacheWithoutTriggerOnlyOnChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If myDK Is Nothing Then Throw New Exception("myDK is nothing")
            If Input.IsLastValueDifferentFromNewValue = True Then
                ' This call only updates the cache if the value's date is not old. Otherwise
                ' it sets DontTrigger.
                WriteAction_Numeric_SetInCacheWithoutTrigger(myDK, Input)
            Else
                ' Unchanged values leave the cache as it is and suppress the trigger step.
                Input.DontTrigger = True
            End If

        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    Public Function WriteAction_Numeric_TriggerIfNeeded(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            ' Uebertragung is set to 1 for every value that reaches this step, whether or not
            ' DontTrigger is set.
            myDK.Uebertragung = 1
            ' DontTrigger is set by the cache steps for old-dated or unchanged values.
            If Input.DontTrigger = False Then
                myDK.lastvaluenumeric(True, Nothing) = Nothing
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function
#End Region ' WriteAction: Numeric
#Region "CheckActions: Numeric"

    Public Function WriteAction_Numeric_CheckForOnlyOnChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            ' This only ever clears the flag, so Input must arrive with
            ' IsLastValueDifferentFromNewValue already True. The comparison is exact, so 1.0
            ' and 1.0000001 count as a change.
            If myDK.lastvaluenumeric = Input.InputValueNumeric Then Input.IsLastValueDifferentFromNewValue = False
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

#End Region ' CheckActions: Numeric
#End Region ' Numeric
#Region "String"
    ''' <summary>
    ''' define the actions to performce on in function to write a String ans store it in the cache.
    ''' </summary>
    ''' <param name="input"></param>
    ''' <remarks></remarks>
    Private Sub GenerateWriteActionsForString(ByRef input As clsDataKonfig)
        'The list implement the correct order for the following actions
        Dim tmpCheckList As New List(Of clsDataKonfig.DelegateCheckNoType)
        ' The Nothing test comes first so that Count is never read on a missing list. An empty
        ' list adds no ignore step.
        If (IsNothing(input.m_IgnoreValuesList) = False AndAlso input.m_IgnoreValuesList.Count > 0) Then
            tmpCheckList.Add(AddressOf WriteAction_String_IgnoreValues)
        End If

        'Cut dates to the given input.timePeriod
        If input.timePeriod <> DataKonfigTimeperiod.NoTimePeriod Then
            'And only save value to cache and only write to the db if value Is diffrent from the last value
            'Cut the date from the input value To all dates should have For now the same timePeriod!!!
            tmpCheckList.Add(AddressOf WriteActions_CutWriteDate)
            ' Both dates are cut before WriteActions_CheckDateForOldDate runs, so the old-date
            ' test compares the cut dates. Moving these steps after it would change which
            ' values count as old.
            tmpCheckList.Add(AddressOf WriteActions_CutDKDate)

        End If

        'if Date is older add value always to DB addLastValueHistory...Only...if...Change
        tmpCheckList.Add(AddressOf WriteActions_CheckDateForOldDate)

        'Check if the value is nothing
        tmpCheckList.Add(AddressOf WriteAction_String_CheckForIsNothing)

        ' The push comes before the only-on-change check, so live clients receive every value
        ' that gets this far, including unchanged ones.
        tmpCheckList.Add(AddressOf WriteAction_String_PushToWebsocket)
        'Now get the value from the cache because we don't need to store every value in ram only in the database
        tmpCheckList.Add(AddressOf WriteAction_String_CheckForOnlyOnChange)
        ' Only DKs with a positive ID get a database step. Others are only pushed and cached.
        If input.ID > 0 Then
            ' now write to the database. 
            Dim myCurrentOption As Boolean = input.IsWriteHistory()
            ' A handler-wide NoHistory overrides the DK's own history setting.
            If Me.NoHistory Then
                myCurrentOption = False
            End If
            tmpCheckList.Add(WriteDecisionTreeString.GetCorrectDelegate(myCurrentOption, input.IsWriteLastValue(), input.onlyOnChange = 1, input.Revisionssicher = 1))
        End If

        ' write the value to the cache
        If input.onlyOnChange Then
            tmpCheckList.Add(AddressOf WriteAction_String_SetInCacheWithoutTriggerOnlyOnChange)
        Else
            tmpCheckList.Add(AddressOf WriteAction_String_SetInCacheWithoutTrigger)
        End If
        'To force set in cache we set the Trigger to standard Trigger
        tmpCheckList.Add(AddressOf WriteAction_String_TriggerIfNeeded)

        ' This replaces any list built before, so calling it again rebuilds the steps from the
        ' current settings.
        input.WriteCheckList_String = tmpCheckList
    End Sub
#Region "WriteActions: String"

    Public Function WriteAction_String_TryToAddNoHistoryOnlyOnChangeToDBStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            ' The last value is written only for a changed value with a current date. Old or
            ' unchanged values produce no write, though the DK is still added to the change
            ' list.
            If (Input.IsLastValueDifferentFromNewValue = True) AndAlso (Input.DateIsOld = False) Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.doLastValue})
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    Public Function WriteAction_String_NormalDBStackAddOnlyOnChangeWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            ' A value is written when it changed or when its date is old, so old history is
            ' always kept. An unchanged current value is skipped.
            If (Input.IsLastValueDifferentFromNewValue = True) OrElse (Input.DateIsOld = True) Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.pwritewerteWOL})
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    Public Function WriteAction_String_DBStackAddRevisionsaveOnlyOnChangeWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            If (Input.IsLastValueDifferentFromNewValue = True) OrElse (Input.DateIsOld = True) Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.revisionsaveWOL})
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    Public Function WriteAction_String_DBStackAddLastValueHistoryRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            ' Old-dated values get the WOL form. Current values are written revision-safe on
            ' every call, changed or not.
            If Input.DateIsOld Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.revisionsaveWOL})
            Else
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.revisionsave})
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    Public Function WriteAction_String_DBStackAddLastValueAndHistoryOnlyIfValueChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            ' Old-dated values are always written as WOL. Current values are written only when
            ' they differ from the last value.
            If Input.DateIsOld Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.pwritewerteWOL})
            Else
                If Input.IsLastValueDifferentFromNewValue Then
                    StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.pwritewerte})
                End If
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    Public Function WriteAction_String_DBStackAddLastValueAndHistoryOnlyIfValueChangeAndHistoryRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            addToChangeList(myDK.sName)
            ' This is the same rule as the plain variant above, but it uses the revision-safe
            ' write types.
            If Input.DateIsOld Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.revisionsaveWOL})
            Else
                If Input.IsLastValueDifferentFromNewValue Then
                    StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.revisionsave})
                End If
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

#End Region ' WriteActions: String
#Region "CheckActions: String"

#End Region ' CheckActions: String
#End Region ' String

#Region "Double"
#Region "WriteActions: Double"
#End Region ' WriteActions: Double
#Region "CheckActions: Double"

#End Region ' CheckActions: Double
#End Region ' Double

#Region "Vector"
#Region "WriteActions: Vector"
#End Region ' WriteActions: Vector
#Region "CheckActions: Vector"

#End Region ' CheckActions: Vector
#End Region ' Vector

#Region "Matrix"
#Region "WriteActions: Matrix"
#End Region ' WriteActions: Matrix
#Region "CheckActions: Matrix"

#End Region ' CheckActions: Matrix
#End Region ' Matrix

#End Region ' Write Daten

#Region "Read Daten"
#End Region ' Read Daten

End Class
