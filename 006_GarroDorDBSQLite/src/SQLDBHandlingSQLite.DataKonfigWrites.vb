' Writes data configuration records (DK) to SQLite. The batch upsert builds one INSERT ... ON
' CONFLICT DO UPDATE statement from a column list and runs it once per record on a reused command,
' then writes each record's blob. The single-item writes enter through DbDkWrite, which routes by
' write type and then by value type. XAML values live in the LastValueBlob table keyed by sname,
' while other types use a type-specific column in the Config table plus a history table keyed by
' refID and Datum. Most helpers update first and insert only when zero rows matched, and they
' return -99 on an exception, logging it only when GenerateExOutput is set.
Imports System.Data.Common
Imports System.Diagnostics.Eventing
Imports System.Text
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.VisualBasic.Logging
Imports Microsoft.Data.Sqlite
Imports SiMon_Classes
Imports SiMon_Classes.clsDBConnectionObjectsBase
Imports GarroDor.DB
Imports SIMON

Partial Public Class SQLDBHandlingSQLite
    Inherits SIMON.SQLDBHandlingBase

#Region "DBWriting"

    ''' <summary>
    ''' Builds the statement once and reuses the holder's command for every record in dks. Results
    ''' go into currentResult.ReturningValues, one per record in dks order. When the column list or
    ''' the identifiers are missing, the holder comes back without this method setting any command
    ''' text or running anything.
    ''' </summary>
    Protected Overrides Function WriteDataKonfigs_Action_Upsert(input As clsDKWriteInput, dks As List(Of clsDataKonfig), _sql_holder As clsDBCommandHolder, singleOperation As DBOperationsWriting, currentResult As clsDKWriteOutput_SingleResult) As clsDBCommandHolder

        Dim mySB As New Text.StringBuilder
        mySB.Append("INSERT INTO ").Append(DatakonfigTables.Config).Append(" ")

        ' The column list is chosen by input.DataInformationUpsert; Nothing means no known column
        ' set, so nothing is written.
        Dim mylist As List(Of TDataKonfigColumnInfo) = GetListToUseByEnum(input.DataInformationUpsert)

        If mylist Is Nothing Then
            Return _sql_holder
        End If

        Dim strFieldNames As String
        Dim strFieldParaNames As String
        ' Field names and parameter names come from the same list in the same order, so VALUES
        ' lines up with the column list; columns A,B give "(A,B) VALUES (@A,@B)".
        strFieldNames = String.Join(",", mylist.Select(Function(x) x.DBName))
        strFieldParaNames = String.Join(",", mylist.Select(Function(x) "@" & x.DBName))

        mySB.Append("(").Append(strFieldNames).Append(") VALUES (").Append(strFieldParaNames).Append(")")

        ' The identifiers are checked only after the column list, so a missing column set returns
        ' silently, while missing identifiers are also logged.
        If input.IdentifierInformationUpsert Is Nothing OrElse input.IdentifierInformationUpsert.Identifiers Is Nothing OrElse input.IdentifierInformationUpsert.Identifiers.Count = 0 Then
            LogError(New Exception($"No identifier for upsert in {NameOf(WriteDataKonfigs)}"), True, False)
            Return _sql_holder
        End If

        ' Item1 of each identifier is used as a column name for the ON CONFLICT target; SQLite
        ' rejects the statement at execution unless these columns match a primary key or unique
        ' constraint.
        Dim identifierString As String = String.Join(",", input.IdentifierInformationUpsert.Identifiers.Select(Function(x) x.Item1))

        mySB.Append(" ON CONFLICT ")
        mySB.Append($"({identifierString})")

        ' excluded.X is the value the failed insert proposed, so every listed column is
        ' overwritten with the new record's value, e.g. "A=excluded.A,B=excluded.B".
        Dim fieldsToSet As String = String.Join(",", mylist.Select(Function(x) $"{x.DBName}=excluded.{x.DBName}"))

        mySB.Append($" DO UPDATE SET ")
        mySB.Append($"{fieldsToSet}")

        ' Each identifier column is compared with its proposed value, and the parts are joined
        ' with IdentifiersConnector, e.g. "ID=excluded.ID AND SNAME=excluded.SNAME" for an AND
        ' connector.
        Dim whereClause As IEnumerable(Of String) = input.IdentifierInformationUpsert.Identifiers.Select(Function(x) $"{x.Item1}=excluded.{x.Item1}")

        mySB.Append($" WHERE ")
        mySB.Append(String.Join($" {input.IdentifierInformationUpsert.IdentifiersConnector} ", whereClause))

        ' Whether RETURNING is present also decides below between ExecuteScalar and
        ' ExecuteNonQuery.
        If Not String.IsNullOrEmpty(input.ReturningFieldUpsert) Then
            mySB.Append($" RETURNING {input.ReturningFieldUpsert}")
        End If

        Dim sqlCmd As String = mySB.ToString

        _sql_holder.Command.CommandText = sqlCmd

        For Each dk In dks

            ' The same command object serves every record, so parameters from the previous record
            ' are removed before the next set is bound.
            _sql_holder.Command.Parameters.Clear()

            For Each info In mylist
                ' The value is read from the record by reflection; the optional AdditionalAction
                ' receives it, but any result of the action is not used and the parameter gets
                ' tmpobj.
                Dim tmpobj As Object = SQLDBHandlingBase.GetValueFromPropertyInfo(dk, info.MPropertyInfo)

                If info.AdditionalAction IsNot Nothing Then
                    info.AdditionalAction.Invoke(tmpobj)
                End If

                _sql_holder.Command.Parameters.Add(GetDBParameter(info.DBName, tmpobj))
            Next

            Dim Res As New clsDKWriteOutput_SingleResult_ReturningValue With {.DK = dk}

            If String.IsNullOrEmpty(input.ReturningFieldUpsert) Then
                ' Without RETURNING, the stored value is the affected-row count: 1 for an insert,
                ' 1 for an update that passed the WHERE, and 0 when the WHERE rejected it.
                Res.ReturningValue = _sql_holder.Command.ExecuteNonQuery
            Else
                ' With RETURNING, ExecuteScalar yields the first column of the first returned row,
                ' or Nothing when no row came back.
                Res.ReturningValue = _sql_holder.Command.ExecuteScalar
            End If
            currentResult.ReturningValues.Add(Res)

            ' The blob for each record is written after its main row, with the caller's operation
            ' passed through.
            WriteDataKonfigs_Blob(dk, input.DataInformationUpsert, singleOperation)

        Next

        Return _sql_holder

    End Function

    ''' <summary>
    ''' Runs the statement or statements for the given operation on the holder's command, after
    ''' binding it to the holder's connection. Parameters are added to whatever the command already
    ''' holds. Only Delete accepts a Nothing dk; the other operations read dk.sName and
    ''' dk.lastvaluetext.
    ''' </summary>
    Protected Overrides Sub WriteDataKonfigs_BlobSetCommandText(dk As clsDataKonfig, DBOperation As DBOperationsWriting, _sql_holder As clsDBCommandHolder)

        _sql_holder.Command.Connection = _sql_holder.Connection

        Select Case DBOperation

            Case DBOperationsWriting.Delete

                _sql_holder.Command.CommandText = $"DELETE FROM {DatakonfigTables.LastValueBlob}"

                ' Without a record, the DELETE has no WHERE and empties the whole blob table.
                If dk IsNot Nothing Then
                    _sql_holder.Command.CommandText &= " WHERE SNAME=@SNAME"
                    _sql_holder.Command.Parameters.Add(GetDBParameter("@SNAME", dk.sName))
                End If

                _sql_holder.Command.ExecuteNonQuery()

            Case DBOperationsWriting.Insert

                _sql_holder.Command.CommandText = $"INSERT INTO {DatakonfigTables.LastValueBlob} (SNAME, LASTVALUE) VALUES (@SNAME, @LASTVALUE)"
                _sql_holder.Command.Parameters.Add(GetDBParameter("@SNAME", dk.sName))
                _sql_holder.Command.Parameters.Add(GetDBParameter("@LASTVALUE", dk.lastvaluetext))
                _sql_holder.Command.ExecuteNonQuery()

            Case DBOperationsWriting.Update

                _sql_holder.Command.CommandText = $"UPDATE {DatakonfigTables.LastValueBlob} SET LASTVALUE=@LASTVALUE WHERE SNAME=@SNAME"
                _sql_holder.Command.Parameters.Add(GetDBParameter("@SNAME", dk.sName))
                _sql_holder.Command.Parameters.Add(GetDBParameter("@LASTVALUE", dk.lastvaluetext))
                _sql_holder.Command.ExecuteNonQuery()

            Case DBOperationsWriting.Upsert

                ' Parameters are bound before the text changes, so both the UPDATE and the
                ' fallback INSERT use the same @SNAME and @LASTVALUE.
                _sql_holder.Command.Parameters.Add(GetDBParameter("@SNAME", dk.sName))
                _sql_holder.Command.Parameters.Add(GetDBParameter("@LASTVALUE", dk.lastvaluetext))
                _sql_holder.Command.CommandText = $"UPDATE {DatakonfigTables.LastValueBlob} SET LASTVALUE=@LASTVALUE WHERE SNAME=@SNAME"

                Dim Rows As Integer = _sql_holder.Command.ExecuteNonQuery
                ' Zero updated rows means no blob row exists yet for this sname, so one is
                ' inserted.
                If Rows = 0 Then
                    _sql_holder.Command.CommandText = $"INSERT INTO {DatakonfigTables.LastValueBlob} (SNAME, LASTVALUE) VALUES (@SNAME, @LASTVALUE)"
                    _sql_holder.Command.ExecuteNonQuery()
                End If

        End Select

    End Sub

#End Region

#Region "Write"

    ''' <summary>
    ''' Führt DB-Änderungen an DK um
    ''' Speichert Exceptions in Kennung oder hängt sie an
    ''' </summary>
    ''' <param name="myItem"></param>
    ''' <param name="connConfig"></param>
    ''' <param name="connHistory"></param>
    Public Overrides Function DbDkWrite(ByVal myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer

        ' The matching helper's result is returned as it is; a write type that no case matches
        ' falls through to 0.
        Try
            Select Case myItem.myType
                Case DbDkWriteType.doLastValue
                    Return schreibeDataKonfigLastValueBySName(myItem.MyDK.sName, myItem.Wert, myItem.Datum, connConfig, GenerateExOutput)
                Case DbDkWriteType.PWriteWerte
                    Return DbDkWritePWriteWerte(myItem, connConfig, connHistory, GenerateExOutput)
                Case DbDkWriteType.PWriteWerteWOL
                    Return DbDkWritePWriteWerteWOL(myItem, connConfig, connHistory, GenerateExOutput)
                Case DbDkWriteType.revisionsave
                    Return DbDkWriteRevisionSafe(myItem, connConfig, connHistory, GenerateExOutput)
                Case DbDkWriteType.revisionsaveWOL
                    Return DbDkWriteRevisionSafeWOL(myItem, connConfig, connHistory, GenerateExOutput)
            End Select
        Catch ex As Exception
            ' Exceptions from dispatch itself are logged here with the item's name, value, date
            ' and type, but only when the caller asked for output.
            If GenerateExOutput Then
                LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
            End If

            ' -99 is the shared failure code that every helper in this region also uses.
            Return -99

        End Try

        Return 0

    End Function

    ''' <summary>
    '''  Setzen des lastvalues in DB
    ''' </summary>
    ''' <param name="myItem"></param>
    ''' <returns></returns>
    Friend Function DbDkWritePWriteWerte(ByVal myItem As DbDkWriteArgs, ByVal connConfig As DbConnection, ByVal connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer

        ' XAML values are stored by sname in the blob table; every other value type goes to a
        ' typed Config column and a history table.
        Select Case myItem.MyDK.valuetyp
            Case clsDataKonfig.DataKonfigTyp._XAML
                Return DbDkWritePWriteWerteForXamlType(myItem, connConfig, connHistory, GenerateExOutput)
            Case Else
                Return DbDkWritePWriteWerteForRegularTypes(myItem, connConfig, connHistory, GenerateExOutput)
        End Select

    End Function

    ''' <summary>
    ''' Sets only the timestamp in the Config row by sname, then updates or inserts the blob row. RC
    ''' adds both counts: 1 + 1 = 2 on full success, or 0 + 1 = 1 when no Config row has that sname.
    ''' </summary>
    Friend Function DbDkWritePWriteWerteForXamlType(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer

        ' A call for a type this helper doesn't handle returns 0, the same value as "no rows
        ' written".
        If myItem.MyDK.valuetyp <> clsDataKonfig.DataKonfigTyp._XAML Then
            Return 0
        End If

        Dim sqlcommand As New SqliteCommand
        Dim myconn As SqliteConnection = connConfig
        Dim RC As Integer = 0

        Try
            sqlcommand.Connection = myconn
            sqlcommand.CommandText = $"UPDATE {DatakonfigTables.Config} set lastvalueupdate=@Datum WHERE sname=@refsname"
            sqlcommand.Parameters.AddWithValue("@refsname", myItem.MyDK.sName)
            sqlcommand.Parameters.AddWithValue("@Datum", myItem.Datum)

            RC += sqlcommand.ExecuteNonQuery
            ' Parameters are cleared because the second statement rebinds @refsname and adds @wert
            ' on the same command.
            sqlcommand.Parameters.Clear()

            sqlcommand.Connection = myconn
            sqlcommand.CommandText = $"UPDATE {DatakonfigTables.LastValueBlob} set lastvalue=@wert where sname=@refsname"

            sqlcommand.Parameters.AddWithValue("@refsname", myItem.MyDK.sName)
            sqlcommand.Parameters.AddWithValue("@wert", myItem.Wert)

            Dim RowCount As Integer = sqlcommand.ExecuteNonQuery()

            If RowCount = 0 Then
                sqlcommand.CommandText = $"INSERT INTO {DatakonfigTables.LastValueBlob} (sname, lastvalue) values (@refsname,@wert)"
                ' The insert reuses the @refsname and @wert already bound for the update.
                RowCount = sqlcommand.ExecuteNonQuery()
            End If

            RC += RowCount

            Return RC

        Catch ex As Exception
            If GenerateExOutput Then
                LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
            End If

            Return -99
        Finally
            ' Nothing is passed for the connection and the reader, so only the command is handed
            ' over for release and the caller's connection is not.
            Dim objConnection As SqliteConnection = Nothing
            Dim objDataReader As SqliteDataReader = Nothing
            ReleaseSqliteObjects(objConnection, sqlcommand, objDataReader)
        End Try

    End Function

    ''' <summary>
    ''' Writes the current value to the Config row by ID, then updates or inserts the history row
    ''' for (refID, Datum) over the separate history connection. RC is 1 + 1 = 2 on full success; a
    ''' missing Config row gives 0 + 1.
    ''' </summary>
    Friend Function DbDkWritePWriteWerteForRegularTypes(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer

        If myItem.MyDK.valuetyp = clsDataKonfig.DataKonfigTyp._XAML Then
            Return 0
        End If

        Dim sqlcommand As New SqliteCommand
        Dim myconnHistory As SqliteConnection = connHistory
        Dim myconnCOnfig As SqliteConnection = connConfig
        Dim RC As Integer = 0

        Try
            ' Aktueller Wert muss in der Config-DB stehen 
            sqlcommand.Connection = myconnCOnfig
            ' The target column depends on valuetyp through GetDKDBFieldNameByType, so the same
            ' statement text serves every non-XAML type.
            sqlcommand.CommandText = $"UPDATE {DatakonfigTables.Config} set {GetDKDBFieldNameByType(myItem.MyDK.valuetyp)}=@Wert,lastvalueupdate=@Datum WHERE ID=@refID"

            sqlcommand.Parameters.AddWithValue("@refID", myItem.MyDK.ID)
            sqlcommand.Parameters.AddWithValue("@Wert", myItem.Wert)
            sqlcommand.Parameters.AddWithValue("@Datum", myItem.Datum)

            RC += sqlcommand.ExecuteNonQuery
            ' The same command moves to the history connection next, so the Config parameters are
            ' cleared before the same names are bound again.
            sqlcommand.Parameters.Clear()

            sqlcommand.Connection = myconnHistory
            ' History rows are keyed by refID and Datum, so writing the same timestamp twice
            ' overwrites Wert instead of adding a second row.
            sqlcommand.CommandText = $"UPDATE {TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp)} set Wert=@Wert where refID=@refID and Datum=@Datum"

            sqlcommand.Parameters.AddWithValue("@refID", myItem.MyDK.ID)
            sqlcommand.Parameters.AddWithValue("@Wert", myItem.Wert)
            sqlcommand.Parameters.AddWithValue("@Datum", myItem.Datum)

            Dim RowCount As Integer = sqlcommand.ExecuteNonQuery()

            If RowCount = 0 Then
                ' The insert uses the three parameters already bound for the update.
                sqlcommand.CommandText = $"INSERT INTO {TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp)} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum)"
                RowCount = sqlcommand.ExecuteNonQuery()
            End If

            RC += RowCount

            Return RC

        Catch ex As Exception
            If GenerateExOutput Then
                LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
            End If

            Return -99
        Finally
            ReleaseSqliteObject(sqlcommand)
        End Try

    End Function

    ''' <summary>
    ''' Führt DB-Änderungen an DK um
    ''' Schreibt die Werte mit dem angegebenen lastvalue-Wert weg, Achtung kein Pipewert
    ''' </summary>
    ''' <param name="myItem"></param>
    ''' <param name="connConfig"></param>
    ''' <param name="connHistory"></param>
    Friend Function DbDkWritePWriteWerteWOL(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer

        ' In both branches the Config row is left alone: XAML only touches the blob row and other
        ' types only touch the history table.
        Select Case myItem.MyDK.valuetyp
            Case clsDataKonfig.DataKonfigTyp._XAML
                Return DbDkWritePWriteWerteWOLForXAMLType(myItem, connConfig, connHistory, GenerateExOutput)
            Case Else
                Return DbDkWritePWriteWerteWOLForRegularTypes(myItem, connConfig, connHistory, GenerateExOutput)
        End Select

    End Function

    ''' <summary>
    ''' Updates or inserts only the blob row for the record's sname; Datum is not used, and the
    ''' result is the affected-row count of the last statement run.
    ''' </summary>
    Friend Function DbDkWritePWriteWerteWOLForXAMLType(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer

        If myItem.MyDK.valuetyp <> clsDataKonfig.DataKonfigTyp._XAML Then
            Return 0
        End If

        Dim sqlcommand As New SqliteCommand

        Try
            sqlcommand.Connection = connConfig
            sqlcommand.CommandText = $"UPDATE {DatakonfigTables.LastValueBlob} set lastvalue=@Wert where sname=@refsname"
            sqlcommand.Parameters.AddWithValue("@refsname", myItem.MyDK.sName)
            sqlcommand.Parameters.AddWithValue("@Wert", myItem.Wert)

            Dim RowCount As Integer = sqlcommand.ExecuteNonQuery

            ' Zero rows means no blob row exists for this sname yet, so the same parameters are
            ' reused for an INSERT.
            If RowCount = 0 Then
                sqlcommand.CommandText = $"INSERT INTO {DatakonfigTables.LastValueBlob} (sname, lastvalue) VALUES (@refsname, @Wert)"
                RowCount = sqlcommand.ExecuteNonQuery
            End If
            Return RowCount

        Catch ex As Exception
            If GenerateExOutput Then
                LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
            End If
            Return -99
        Finally
            ReleaseSqliteObject(sqlcommand)
        End Try

    End Function

    ''' <summary>
    ''' Updates or inserts only the history row for (refID, Datum); the Config value and its
    ''' lastvalueupdate stay unchanged.
    ''' </summary>
    Friend Function DbDkWritePWriteWerteWOLForRegularTypes(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer

        If myItem.MyDK.valuetyp = clsDataKonfig.DataKonfigTyp._XAML Then
            Return 0
        End If

        Dim sqlcommand As New SqliteCommand

        Try
            sqlcommand.Connection = connHistory
            sqlcommand.CommandText = $"UPDATE {TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp)} set Wert=@Wert where refID=@refID and Datum=@Datum"
            sqlcommand.Parameters.AddWithValue("@refID", myItem.MyDK.ID)
            sqlcommand.Parameters.AddWithValue("@Wert", myItem.Wert)
            sqlcommand.Parameters.AddWithValue("@Datum", myItem.Datum)

            Dim RowCount As Integer = sqlcommand.ExecuteNonQuery

            ' No history row at this exact timestamp yet, so one is inserted with the bound refID,
            ' Wert and Datum.
            If RowCount = 0 Then
                sqlcommand.CommandText = $"INSERT INTO {TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp)} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum)"
                RowCount = sqlcommand.ExecuteNonQuery
            End If
            Return RowCount

        Catch ex As Exception
            If GenerateExOutput Then
                LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
            End If
            Return -99
        Finally
            ReleaseSqliteObject(sqlcommand)
        End Try

    End Function

    ''' <summary>
    ''' Routes revision-safe writes by value type; the XAML branch guards against older timestamps.
    ''' </summary>
    Friend Function DbDkWriteRevisionSafe(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Select Case myItem.MyDK.valuetyp
            Case clsDataKonfig.DataKonfigTyp._XAML
                Return DbDkWriteRevisionSafeForXAMLType(myItem, connConfig, connHistory, GenerateExOutput)
            Case Else
                Return DbDkWriteRevisionSafeForRegularTypes(myItem, connConfig, connHistory, GenerateExOutput)
        End Select
    End Function

    ''' <summary>
    ''' Writes only if the item is not older than the stored lastvalueupdate. For example, stored
    ''' 10:05 with item 10:00 matches no row, returns 0 and leaves the blob untouched; equal
    ''' timestamps still pass.
    ''' </summary>
    Friend Function DbDkWriteRevisionSafeForXAMLType(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer

        If myItem.MyDK.valuetyp <> clsDataKonfig.DataKonfigTyp._XAML Then
            Return 0
        End If

        Dim sqlcommand As New SqliteCommand

        Try
            sqlcommand.Connection = connConfig
            sqlcommand.CommandText = $"UPDATE {DatakonfigTables.Config} set lastvalueupdate=@Datum WHERE sname=@refsname AND lastvalueupdate<=@Datum"
            sqlcommand.Parameters.AddWithValue("@refsname", myItem.MyDK.sName)
            sqlcommand.Parameters.AddWithValue("@Datum", myItem.Datum)
            Dim RowCount As Integer = sqlcommand.ExecuteNonQuery
            ' The blob is written only when exactly one Config row accepted the new timestamp.
            If RowCount = 1 Then
                sqlcommand.CommandText = $"UPDATE {DatakonfigTables.LastValueBlob} set lastvalue=@wert where sname=@refsname"
                ' @wert is added on top of @refsname and @Datum, which stay bound from the guarded
                ' update.
                sqlcommand.Parameters.AddWithValue("@wert", myItem.Wert)
                Dim Rowcount1 As Integer = sqlcommand.ExecuteNonQuery()
                If Rowcount1 = 0 Then
                    sqlcommand.CommandText = $"INSERT INTO {DatakonfigTables.LastValueBlob} (sname, lastvalue) values (@refsname, @wert)"
                    Rowcount1 = sqlcommand.ExecuteNonQuery
                End If
                ' A full write returns 1 + 1 = 2.
                RowCount += Rowcount1
            End If
            Return RowCount
        Catch ex As Exception
            If GenerateExOutput Then
                LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
            End If
            Return -99
        Finally
            ReleaseSqliteObject(sqlcommand)
        End Try

    End Function

#End Region

End Class
