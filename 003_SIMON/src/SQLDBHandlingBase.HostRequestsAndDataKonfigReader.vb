' Gives SQLDBHandlingBase its history-database scalar calls, its host-facing events, a chart-data
' string builder, the row-to-datakonfig mapper and the entry points for queued DB writes. Each
' public helper catches its own exceptions, logs them with LogError and returns a neutral value
' (-1, an empty or partial string, False) instead of throwing. Chart building runs in three
' passes: it resolves each named datakonfig, loads its stored values over the time range, then
' formats one bracketed segment per datakonfig that has values. Writes are not run here: items are
' posted to DBStackCache.DBStack, and changed sNames are recorded in DBCache.DKChangedList for
' later processing.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Threading.Tasks.Dataflow
Imports SiMon_Classes
Imports WebSockets.Server

Partial Public MustInherit Class SQLDBHandlingBase
    Implements ISingleDBHandler
    Implements IDBHandlerDataVis


#Region "Statetments/Database interactions"

    ''' <summary>
    ''' Execute execute scalar statement
    ''' </summary>
    ''' <param name="_statement">A string containing the statement to be executed</param>
    ''' <returns>Returns the number of rows affected by the statement</returns>
    Public Function DoExecuteScalarHistory(ByVal _statement As String) As Integer
        Try
            ' Routes the raw statement to the shared DoExecuteScalar with the History connection
            ' type. Any exception is logged and control falls through to return -1, so callers see
            ' a failure as -1 and never as an exception.
            Return DoExecuteScalar(_statement, DBConnectionType.History, Nothing)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Execute execute scalar statement
    ''' </summary>
    ''' <param name="commandobj">The DBCommand to be executed</param>
    ''' <returns>Returns the number of rows affected by the statement</returns>
    Public Function DoExecuteScalarHistory(ByRef commandobj As DbCommand) As Integer
        Try
            ' Same path as the string overload, but the caller's prepared DbCommand is passed on
            ' unchanged, so its parameters travel with it to the History connection.
            Return DoExecuteScalar(commandobj, DBConnectionType.History)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return -1
    End Function

#End Region


#Region "Main Host handler"

    ''' <summary>
    ''' Raised when the DB wants to restart the host.
    ''' </summary>
    Public Event RestartHostRequested As EventHandler(Of EventArgs) Implements IDBEvents.RestartHostRequested

    ''' <summary>
    ''' Helper to raise RestartHostRequested with a specific reason payload.
    ''' </summary>
    Protected Overridable Sub RequestRestartHost(Optional e As EventArgs = Nothing)
        ' Substituting EventArgs.Empty when the optional argument is omitted means subscribers
        ' never receive Nothing as their event args.
        RaiseEvent RestartHostRequested(Me, If(e, EventArgs.Empty))
    End Sub

    ''' <summary>
    ''' Raised when the DB wants to reload the host.
    ''' </summary>
    Public Event ReloadHostRequested As EventHandler(Of EventArgs) Implements IDBEvents.ReloadHostRequested

    ''' <summary>
    ''' Helper to raise ReloadHostRequested with a specific reason payload.
    ''' </summary>
    Protected Overridable Sub RequestReloadHost(Optional e As EventArgs = Nothing)
        ' Same substitution as RequestRestartHost, so a handler can read e without a null check.
        RaiseEvent ReloadHostRequested(Me, If(e, EventArgs.Empty))
    End Sub

    ''' <summary>
    ''' Raised when someone (UI) wants to set an environment variable.
    ''' Host will handle it.
    ''' </summary>
    Public Event SetEnvironmentVariableRequested As EventHandler(Of clsEnvironmentVariableArgs) Implements IDBEvents.SetEnvironmentVariableRequested

    ''' <summary>
    ''' Helper to raise SetEnvironmentVariableRequested with a specific payload.
    ''' </summary>
    Protected Overridable Sub RequestSetEnvironmentVariable(e As clsEnvironmentVariableArgs)
        ' Unlike the restart and reload helpers, e is passed through as given, so a Nothing
        ' argument reaches subscribers as Nothing.
        RaiseEvent SetEnvironmentVariableRequested(Me, e)
    End Sub

    ''' <summary>
    ''' Helper to raise ExportRequested.
    ''' </summary>
    Protected Overridable Sub RequestExport(e As clsExport, ByRef AnswerSocket As SimonWebSocketService, CallbackID As String)
        ' Passes the export request, the socket and the callback ID through unchanged, so the
        ' handler has what it needs to send its answer back for that specific request.
        RaiseEvent ExportRequested(e, AnswerSocket, CallbackID)
    End Sub

    ''' <summary>
    ''' Helper to raise ExportByNameRequested.
    ''' </summary>
    Protected Overridable Sub RequestExportByName(e As String, ByRef AnswerSocket As SimonWebSocketService, CallbackID As String)
        RaiseEvent ExportByNameRequested(e, AnswerSocket, CallbackID)
    End Sub


#End Region

#Region "Chart data"

    ''' <summary>
    ''' Build a chart data string for the given datakonfigs and time range
    ''' </summary>
    ''' <param name="TargetDKs">The sNames of the datakonfigs, separated by |</param>
    ''' <param name="_von">Start of the time range</param>
    ''' <param name="_bis">End of the time range</param>
    ''' <returns>Returns the chart data string</returns>
    Public Function MyLoadChartDataTest(ByVal TargetDKs As String, ByVal _von As String, ByVal _bis As String) As String
        ' Holds one value list per resolved datakonfig, in the same order as DKs, before any
        ' formatting starts.
        Dim AllValues As New List(Of List(Of clsValueDate))
        Dim Result As String = ""
        Try
            Dim DKs As New List(Of clsDataKonfig)
            ' Empty entries are dropped, so "A||B|" resolves only A and B.
            For Each DKName As String In TargetDKs.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
                ' If the lookup returns no entries, First throws and the outer Catch logs it, so
                ' no further names are resolved and the function returns an empty string.
                Dim DK As clsDataKonfig = LoadDataKonfig(Extensions.GetDKLoadInput(enumDKLoadType.LoadBySName, DKName)).Values.First()
                ' Only datakonfigs with a positive ID take part; one loaded with ID 0 or below is
                ' skipped silently.
                If DK.ID > 0 Then DKs.Add(DK)
            Next
            For Each DK As clsDataKonfig In DKs
                ' Both bounds are parsed with DateTime.Parse under the current culture on every
                ' iteration; an unparseable bound throws into the outer Catch and the result stays
                ' empty.
                AllValues.Add(LoadAllWerteByDataKonfigAndREALTime(DK.ID, DateTime.Parse(_von), DateTime.Parse(_bis)))
            Next
            For Each ValueList As List(Of clsValueDate) In AllValues
                ' A datakonfig with no values in the range produces no segment at all, not an
                ' empty pair of brackets.
                If ValueList.Count > 0 Then
                    ' The owning datakonfig is found again from the first value's refID, so every
                    ' value in a list is assumed to share that refID.
                    Dim FoundDK As clsDataKonfig = DKs.FirstOrDefault(Function(item) item.ID = ValueList(0).refID)
                    If FoundDK IsNot Nothing Then
                        ' Each segment has the form [sName|value;date|value;date] and segments are
                        ' joined with no separator. Example: numeric "Temp" with values 21.5 and
                        ' 22 gives "[Temp|21.5;<date>|22;<date>]", where CStr formats numbers and
                        ' dates in the current culture.
                        Result &= "["
                        Result &= FoundDK.sName
                        ' A value type without a case here (for example _XAML) still yields
                        ' "[sName]" with no value pairs.
                        Select Case FoundDK.valuetyp
                            Case clsDataKonfig.DataKonfigTyp._Bool
                                For Each Value As clsValueDate In ValueList
                                    ' CStr on a Boolean yields "True" or "False".
                                    Result = Result & "|" & CStr(Value.WertBool) & ";" & CStr(Value.Datum)
                                Next
                            Case clsDataKonfig.DataKonfigTyp._String
                                For Each Value As clsValueDate In ValueList
                                    Result = Result & "|" & Value.WertText & ";" & CStr(Value.Datum)
                                Next
                            Case clsDataKonfig.DataKonfigTyp._Numeric
                                For Each Value As clsValueDate In ValueList
                                    Result = Result & "|" & CStr(Value.WertNumeric) & ";" & CStr(Value.Datum)
                                Next
                            Case clsDataKonfig.DataKonfigTyp._Integer
                                For Each Value As clsValueDate In ValueList
                                    Result = Result & "|" & CStr(Value.WertInt) & ";" & CStr(Value.Datum)
                                Next
                            Case clsDataKonfig.DataKonfigTyp._DateTime
                                For Each Value As clsValueDate In ValueList
                                    Result = Result & "|" & CStr(Value.WertDateTime) & ";" & CStr(Value.Datum)
                                Next
                        End Select
                        Result &= "]"
                    End If
                End If
            Next
        Catch ex As Exception
            ' Whatever was appended before the exception is still returned, so a failure during
            ' formatting can return a partial string.
            LogError(ex, True, False)
        End Try
        Return Result
    End Function

#End Region

#Region "Mapper"
    ''' <summary>
    ''' Fill a datakonfig from a data reader
    ''' </summary>
    ''' <param name="_item">the datakonfig to be filled</param>
    ''' <param name="_reader">the reader containing the data</param>
    Friend Sub DataKonfigFromReader(ByRef _item As clsDataKonfig, ByRef _reader As DbDataReader)
        ' A failure on any column ends filling at that point. Fields after it keep their
        ' previous values, and the error is logged.
        Try


            ' ID is read without a DBNull check; a null ID makes Convert throw, which is caught
            ' below, and the item is left untouched.
            _item.ID = Convert.ToInt32(_reader("ID"))
            If Not PortingFromFramework.IsDBNull(_reader("bez")) Then _item.bez = _reader("bez").ToString
            If Not PortingFromFramework.IsDBNull(_reader("sName")) Then _item.sName = _reader("sName").ToString
            If Not PortingFromFramework.IsDBNull(_reader("Dezimalen")) Then _item.Dezimalen = Convert.ToInt64(_reader("Dezimalen"))
            If Not PortingFromFramework.IsDBNull(_reader("Einheit")) Then _item.Einheit = _reader("Einheit").ToString
            ' The raw column value is cast straight to the enum, so an integer without a matching
            ' member is still stored.
            If Not PortingFromFramework.IsDBNull(_reader("valuetyp")) Then _item.valuetyp = CType(_reader("valuetyp"), clsDataKonfig.DataKonfigTyp)
            ' Each lastvalue column is applied only when non-null; a null column keeps whatever
            ' value the item already held.
            If Not PortingFromFramework.IsDBNull(_reader("lastvaluebool")) Then
                _item.lastvaluebool(True) = Convert.ToInt32(_reader("lastvaluebool"))
                _item.lastvaluebool(True) = _item.lastvaluebool(True) 'setting IsDirty to false
            End If
            If Not PortingFromFramework.IsDBNull(_reader("lastvalueint")) Then
                _item.lastvalueint(True) = Convert.ToInt64(_reader("lastvalueint"))
                _item.lastvalueint(True) = _item.lastvalueint(True) 'setting IsDirty to false
            End If
            If Not PortingFromFramework.IsDBNull(_reader("lastvaluenumeric")) Then
                _item.lastvaluenumeric(True) = Convert.ToDouble(_reader("lastvaluenumeric"))
                _item.lastvaluenumeric(True) = _item.lastvaluenumeric(True) 'setting IsDirty to false
            End If
            If Not PortingFromFramework.IsDBNull(_reader("lastvaluetext")) Then
                _item.lastvaluetext(True) = Convert.ToString(_reader("lastvaluetext"))
                _item.lastvaluetext(True) = _item.lastvaluetext(True) 'setting IsDirty to false
            End If
            If Not PortingFromFramework.IsDBNull(_reader("lastvaluedatetime")) Then
                _item.lastvaluedatetime(True) = Convert.ToDateTime(_reader("lastvaluedatetime"))
                _item.lastvaluedatetime(True) = _item.lastvaluedatetime(True) 'setting IsDirty to false
            End If
            If Not PortingFromFramework.IsDBNull(_reader("lastvalueupdate")) Then
                _item.lastvalueupdate(True) = Convert.ToDateTime(_reader("lastvalueupdate"))
                _item.lastvalueupdate(True) = _item.lastvalueupdate(True) 'setting IsDirty to false
            End If
            If Not PortingFromFramework.IsDBNull(_reader("timePeriod")) Then _item.timePeriod = CType(_reader("timePeriod"), DataKonfigTimeperiod)
            ' history, MaxHistoryCount, FilterOUT, onlyOnChange and time2change are assigned from
            ' the reader's Object value and rely on Visual Basic's implicit conversion to the
            ' property type.
            If Not PortingFromFramework.IsDBNull(_reader("history")) Then _item.history = _reader("history")
            If Not PortingFromFramework.IsDBNull(_reader("MaxHistoryCount")) Then _item.MaxHistoryCount = _reader("MaxHistoryCount")
            If Not PortingFromFramework.IsDBNull(_reader("FilterOUT")) Then _item.FilterOUT = _reader("FilterOUT")
            If Not PortingFromFramework.IsDBNull(_reader("onlyOnChange")) Then _item.onlyOnChange = _reader("onlyOnChange")
            If Not PortingFromFramework.IsDBNull(_reader("time2change")) Then _item.time2change = _reader("time2change")
            If Not PortingFromFramework.IsDBNull(_reader("onlyOnChangeLevel")) Then _item.onlyOnChangeLevel = Convert.ToDouble(_reader("onlyOnChangeLevel"))
            If Not PortingFromFramework.IsDBNull(_reader("maxValue")) Then _item.maxValue = Convert.ToDouble(_reader("maxValue"))
            If Not PortingFromFramework.IsDBNull(_reader("minValue")) Then _item.minValue = Convert.ToDouble(_reader("minValue"))
            If Not PortingFromFramework.IsDBNull(_reader("valueChangeRange")) Then _item.valueChangeRange = Convert.ToDouble(_reader("valueChangeRange"))
            If Not PortingFromFramework.IsDBNull(_reader("valueChangeTimeRange")) Then _item.valueChangeTimeRange = Convert.ToDouble(_reader("valueChangeTimeRange"))
            If Not PortingFromFramework.IsDBNull(_reader("IgnoreValues")) Then _item.IgnoreValuesString = Convert.ToString(_reader("IgnoreValues"))
            If Not PortingFromFramework.IsDBNull(_reader("RouterTargetNetwork")) Then _item.TargetNetworksString = Convert.ToString(_reader("RouterTargetNetwork"))
            If Not PortingFromFramework.IsDBNull(_reader("Revisionssicher")) Then _item.Revisionssicher = Convert.ToInt32(_reader("Revisionssicher"))
            If Not PortingFromFramework.IsDBNull(_reader("TimeperiodHistory")) Then _item.TimeperiodHistory = Convert.ToInt32(_reader("TimeperiodHistory"))
            If Not PortingFromFramework.IsDBNull(_reader("FallBackWert")) Then _item.FallBackWert = Convert.ToDouble(_reader("FallBackWert"))
            If Not PortingFromFramework.IsDBNull(_reader("FallBackZeit")) Then _item.FallBackZeit = Convert.ToInt64(_reader("FallBackZeit"))
            If Not PortingFromFramework.IsDBNull(_reader("InitWert")) Then _item.InitWert = Convert.ToDouble(_reader("InitWert"))
            ' This block runs after the lastvalue columns, so when InitWertVerwenden is true the
            ' initial value overwrites whatever was just read. InitWert comes from the read above;
            ' if that column was null, the item's earlier InitWert is used.
            If Not PortingFromFramework.IsDBNull(_reader("InitWertVerwenden")) Then
                _item.InitWertVerwenden = Convert.ToBoolean(_reader("InitWertVerwenden"))
                If _item.InitWertVerwenden Then
                    Try
                        Select Case _item.valuetyp
                            Case clsDataKonfig.DataKonfigTyp._Bool
                                ' Convert.ToInt32 rounds to the nearest even number, so an
                                ' InitWert of 1.5 gives 2 and 2.5 also gives 2.
                                _item.lastvaluebool(True) = Convert.ToInt32(_item.InitWert)
                            Case clsDataKonfig.DataKonfigTyp._Integer
                                _item.lastvalueint(True) = Convert.ToInt64(_item.InitWert)
                            Case clsDataKonfig.DataKonfigTyp._Numeric
                                _item.lastvaluenumeric(True) = _item.InitWert
                            Case clsDataKonfig.DataKonfigTyp._String
                                _item.lastvaluetext(True) = _item.InitWert.ToString()
                            Case clsDataKonfig.DataKonfigTyp._XAML
                                _item.lastvaluetext(True) = _item.InitWert.ToString()
                            Case clsDataKonfig.DataKonfigTyp._DateTime
                                ' InitWert is treated as a tick count, so 0 gives
                                ' DateTime.MinValue; a negative or out-of-range count throws into
                                ' the inner Catch.
                                _item.lastvaluedatetime(True) = New DateTime(Convert.ToInt64(_item.InitWert))
                        End Select
                    Catch ex As Exception

                    End Try
                End If
            End If
            ' These last three flags are read only if no earlier column threw, because the outer
            ' Try stops the mapping at the first failure.
            If Not PortingFromFramework.IsDBNull(_reader("ViewerVariable")) Then _item.ViewerVariable = Convert.ToBoolean(_reader("ViewerVariable"))
            If Not PortingFromFramework.IsDBNull(_reader("Readonly")) Then _item.ReadOnly = Convert.ToBoolean(_reader("Readonly"))
            If Not PortingFromFramework.IsDBNull(_reader("IsConfig")) Then _item.IsConfig = Convert.ToBoolean(_reader("IsConfig"))
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

#End Region

#Region "DB Cache functions"

    ''' <summary>
    ''' Copy all changed datakonfig values to the DB
    ''' </summary>
    ''' <param name="MyItem">A DbDkWriteArgs containing the DK identifier and the value to be written</param>
    ''' <returns>Returns true if successful, false otherwise</returns>
    Public Function AddToDBStack(MyItem As DbDkWriteArgs) As Boolean
        Try
            ' Post's Boolean result is not checked, so True here only means that Post returned
            ' without throwing.
            DBStackCache.DBStack.Post(MyItem)
            Return True
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Records an sName as changed once; later calls with the same name leave the existing entry
    ''' alone.
    ''' </summary>
    Private Sub addToChangeList(ByVal mySName As String)
        Try

            Dim ChangeList = Me.DBCache.DKChangedList
            ' Key and value are both the sName; TryAdd does not overwrite an existing key, so
            ' repeated changes to one datakonfig leave a single entry.
            If ChangeList.ContainsKey(mySName) = False Then ChangeList.TryAdd(mySName, mySName)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

#End Region

End Class
