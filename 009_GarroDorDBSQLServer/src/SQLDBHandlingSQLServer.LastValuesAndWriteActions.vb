' Persists configuration data to SQL Server: it deletes UDP CMI read and write rows, writes the
' last values of data-config entries into columns chosen by value type, stores XAML values in a
' separate blob table and loads them back into a cache, applies single property changes, and runs
' upserts. schreibeDataKonfigLastValueBySName looks the name up in _newDataConfigCache and hands
' XAML values to the blob writer, which gets its own connection. DKChange writes to the database
' first, then sets the in-memory value, pushes it to clients and regenerates write actions, in
' that order. The upsert path builds its SQL fragments once per call and reuses the holder's
' command for each entry, trying UPDATE before INSERT and then writing that entry's blob.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports SiMon_Classes
Imports GarroDor.DB

Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase

    ''' <summary>
    ''' Deletes the read-side UDP CMI row matched on both knoten and pdo. Returns the affected row
    ''' count, or -1 after logging any exception. The connection and command are passed to
    ''' ReleaseDBObjects in Finally whether or not the delete succeeded.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigUDPCMIReadFromDB(udpcmi As clsConfigUDPCMI) As Integer
        Dim sql_command As New SqlClient.SqlCommand
        Try
            sql_command.CommandText = "DELETE FROM TCONFIGUDPCMIREAD WHERE KNOTEN = @knoten AND PDO = @pdo"
            sql_command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@knoten", udpcmi.knoten)
            sql_command.Parameters.AddWithValue("@pdo", udpcmi.pdo)
            Return sql_command.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(sql_command.Connection, sql_command, Nothing)

        End Try
    End Function

    ''' <summary>
    ''' Same contract as the read-side delete above, but it targets TCONFIGUDPCMIWRITE.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigUDPCMIWriteFromDB(udpcmi As clsConfigUDPCMI) As Integer
        Dim sql_command As New SqlClient.SqlCommand
        Try
            sql_command.CommandText = "DELETE FROM TCONFIGUDPCMIWRITE WHERE KNOTEN = @knoten AND PDO = @pdo"
            sql_command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@knoten", udpcmi.knoten)
            sql_command.Parameters.AddWithValue("@pdo", udpcmi.pdo)
            Return sql_command.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(sql_command.Connection, sql_command, Nothing)

        End Try
    End Function

    ''' <summary>
    ''' Writes an entry's last value and update time on the caller's connection. Returns 1 after the
    ''' update runs, 0 when the name is not cached or the type has no column, and -1 on exception.
    ''' XAML types return the blob writer's result instead. GenerateExOutput is not read here.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigLastValueBySName(ByVal sName As String, ByVal wert As Object, ByVal datum As Date, ByVal conn As IDbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Dim sql_command As New SqlClient.SqlCommand
        Try
            ' The connection belongs to the caller, so Finally passes Nothing in its place and
            ' only the command is released.
            sql_command.Connection = conn


            'speichern des Wertes
            Dim dk As New clsDataKonfig
            ' A name missing from _newDataConfigCache returns 0 and runs no SQL. TryGetValue
            ' replaces the placeholder object created above.
            If Not _newDataConfigCache.TryGetValue(sName, dk) Then
                Return 0
            End If

            Select Case dk.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    sql_command.CommandText = "UPDATE TDataKonfig SET lastvaluebool=@Value, lastvalueupdate=@Date where sName=@sName"
                Case clsDataKonfig.DataKonfigTyp._Integer
                    sql_command.CommandText = "UPDATE TDataKonfig SET lastvalueint=@Value, lastvalueupdate=@Date where sName=@sName"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    sql_command.CommandText = "UPDATE TDataKonfig SET lastvaluenumeric=@Value, lastvalueupdate=@Date where sName=@sName"
                    ' Numeric values are sent as text with commas turned into dots, so 3,14
                    ' becomes "3.14".
                    wert = wert.ToString().Replace(",", ".")
                Case clsDataKonfig.DataKonfigTyp._String
                    sql_command.CommandText = "UPDATE TDataKonfig SET lastvaluetext=@Value, lastvalueupdate=@Date where sName=@sName"
                    ' Text over 4000 characters keeps only its first 4000; for example, a
                    ' 4500-character value loses its last 500.
                    If wert.ToString().Length > 4000 Then
                        wert = wert.ToString().Substring(0, 4000)
                    End If
                Case clsDataKonfig.DataKonfigTyp._XAML
                    ' XAML values skip this command and the caller's connection. The blob writer's
                    ' summed row count is returned, not 1.
                    Return schreibeDataKonfigBlobLastValueBySName(sName, wert, datum)
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    sql_command.CommandText = "UPDATE TDataKonfig SET lastvaluedatetime=@Value, lastvalueupdate=@Date where sName=@sName"
                Case Else
                    Return 0
            End Select

            ' wert may have been rewritten by the numeric or string branch above. If no row has
            ' this sName, the zero row count is ignored and 1 is still returned.
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@Value", wert)
            sql_command.Parameters.AddWithValue("@Date", datum)
            sql_command.Parameters.AddWithValue("@sName", sName)
            sql_command.ExecuteNonQuery()
            dk = Nothing

            Return 1

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(Nothing, sql_command, Nothing)

        End Try
    End Function


    ''' <summary>
    ''' Stores a large text value in two places: it stamps lastvalueupdate in TDataKonfig, then
    ''' updates TDataKonfigBlob, inserting a row if none was updated. Returns the total rows
    ''' touched, for example 1 for the timestamp plus 1 for the blob gives 2, or -1 after a logged
    ''' exception.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigBlobLastValueBySName(ByVal sName As String, ByVal wert As String, ByVal datum As Date) As Integer
        Dim sql_command As New SqlClient.SqlCommand
        Try

            'Lade Connection aus Connectionpool
            sql_command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            ' The three parameters are bound once and shared by all the statements that follow.
            ' Each statement references only the parameters it names.
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@Value", wert)
            sql_command.Parameters.AddWithValue("@Date", datum)
            sql_command.Parameters.AddWithValue("@sName", sName)

            sql_command.CommandText = "UPDATE TDataKonfig SET lastvalueupdate=@Date where sName=@sName"
            Dim retVal As Integer = sql_command.ExecuteNonQuery()
            sql_command.CommandText = "UPDATE TDataKonfigBlob set lastvalue=@Value where sName=@sName"
            Dim catchRetval = sql_command.ExecuteNonQuery()
            ' A zero row count means the name has no blob row yet, so one is inserted. That
            ' insert's count then takes the place of the update's zero in the total.
            If catchRetval = 0 Then
                sql_command.CommandText = "INSERT INTO TDataKonfigBlob (sName, lastvalue) VALUES (@sName,@Value)"
                catchRetval = sql_command.ExecuteNonQuery()
            End If

            retVal += catchRetval

            Return retVal

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(sql_command.Connection, sql_command, Nothing)

        End Try
    End Function

    ''' <summary>
    ''' Copies every lastvalue in TDataKonfigBlob into the cached entry with the same sname through
    ''' lastvaluetext(False, 1). Rows with no matching cache key are skipped. The same dictionary is
    ''' returned even when an exception is logged partway, and entries read before the error keep
    ''' their new values.
    ''' </summary>
    Public Overrides Function LoadBlobValues(ByRef CachedDKs As ConcurrentDictionary(Of String, clsDataKonfig)) As ConcurrentDictionary(Of String, clsDataKonfig)
        Dim sql_command As New SqlClient.SqlCommand
        Dim mySQLReader As SqlClient.SqlDataReader = Nothing
        Try
            sql_command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            sql_command.CommandText = "Select * FROM TDataKonfigBlob"
            sql_command.Parameters.Clear()
            mySQLReader = sql_command.ExecuteReader()

            If Not IsNothing(mySQLReader) Then
                Do While mySQLReader.Read()
                    Dim sname As String = ""
                    Dim blobvalue As String = ""

                    If Not IsDBNull(mySQLReader("sname")) Then
                        sname = mySQLReader("sname").ToString()
                    End If
                    ' A NULL lastvalue is stored in the entry as an empty string rather than being
                    ' skipped.
                    If Not IsDBNull(mySQLReader("lastvalue")) Then
                        blobvalue = mySQLReader("lastvalue").ToString()
                    End If

                    Dim dk As clsDataKonfig = Nothing
                    If CachedDKs.TryGetValue(sname, dk) Then
                        dk.lastvaluetext(False, 1) = blobvalue
                    End If
                Loop
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(sql_command.Connection, sql_command, mySQLReader)
        End Try
        Return CachedDKs
    End Function

    ''' <summary>
    ''' Changes the single property mapped to ChangeName, found by reflection. Returns True when the
    ''' value was applied or was already equal, and False when no property maps to ChangeName or an
    ''' exception occurs. Because the database write comes first, an exception there leaves the
    ''' object unchanged, with no push and no refresh.
    ''' </summary>
    Public Overrides Function DKChange(ByRef dkobj As clsDataKonfig, ChangeName As clsDataKonfig.enumDKProperties, ChangeValue As Object, Optional PushChange As Boolean = True, Optional RefreshWriteActions As Boolean = True) As Boolean

        Dim res As Boolean = False
        Try
            Dim dkobjtype As PropertyInfo = clsDataKonfig.GetAttDKPropTypeInfo(ChangeName)
            If Not IsNothing(dkobjtype) Then
                ' The property's clsAttDKPropType attribute supplies both the optional parsing
                ' function and the column name used for the database write.
                Dim att As clsAttDKPropType = DirectCast(dkobjtype.GetCustomAttribute(GetType(clsAttDKPropType)), clsAttDKPropType)

                Dim newvalue As Object = Nothing, oldvalue As Object = Nothing
                ' Old and new values go through the same parser, so the equality check compares
                ' them in the same parsed form.
                If Not att.parsingFunction Is Nothing Then
                    Dim outcome As Object = Nothing
                    If att.parsingFunction(ChangeValue, outcome) Then newvalue = outcome
                    Dim oldoutcome As Object = Nothing
                    If att.parsingFunction(dkobjtype.GetValue(dkobj), oldoutcome) Then oldvalue = oldoutcome
                End If
                If newvalue Is Nothing Then newvalue = ChangeValue
                If oldvalue Is Nothing Then oldvalue = dkobjtype.GetValue(dkobj)
                ' Values are compared after parsing when a parsing function exists, and raw values
                ' are used when parsing fails. An unchanged value returns True with no write, no
                ' push and no refresh.
                If Object.Equals(oldvalue, newvalue) Then Return True

                ' Only entries with a positive ID are written to TDATAKONFIG, and only when the
                ' attribute names a column; all other changes happen in memory only. The column
                ' name is spliced into the SQL text, while the value and sName travel as
                ' parameters.
                If dkobj.ID > 0 Then
                    If Not String.IsNullOrWhiteSpace(att._SQLName) Then
                        Dim sqlp As New List(Of DbParameter)
                        sqlp.Add(GetDBParameter("@v1", newvalue))
                        sqlp.Add(GetDBParameter("@sname", dkobj.sName))
                        DoExecuteNonQuery($"UPDATE TDATAKONFIG SET {att._SQLName}=@v1 WHERE SNAME=@SNAME", DBConnectionType.Config, sqlp)
                    End If
                End If
                dkobjtype.SetValue(dkobj, newvalue)
                res = True
                ' The push and the write-action refresh also run when no database write happened,
                ' for example for an entry with ID 0.
                If PushChange Then
                    PushSingleDKToClients(dkobj)
                End If
                If RefreshWriteActions Then
                    DKWritePipelineFactory.GenerateWriteActions(dkobj)
                End If
            Else
                res = False
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            res = False
        End Try
        Return res

    End Function

    ''' <summary>
    ''' Bundles a connection, command and reader into a clsDBCommandHolder with release callbacks. A
    ''' missing connection comes from GetNewConnection for connectionType, a missing command is a
    ''' new SqlCommand, and a missing reader stays Nothing. The release flags are copied as given,
    ''' so the caller decides whether objects it supplied are released. On exception the error is
    ''' logged and the partly filled holder is returned.
    ''' </summary>
    Protected Overrides Function GenerateSQLHolder(sql_connection As DbConnection, sql_command As DbCommand, sql_reader As DbDataReader, Optional releaseconnection As Boolean = True, Optional releasecommand As Boolean = True, Optional releasereader As Boolean = True, Optional connectionType As DBConnectionType = DBConnectionType.Config) As clsDBCommandHolder
        Dim _sql_holder As New clsDBCommandHolder(AddressOf ReleaseDBObject, AddressOf ReleaseDBObject, AddressOf ReleaseDBObject)
        Try

            If sql_connection Is Nothing Then
                _sql_holder.Connection = GetNewConnection(connectionType, True, "")
                _sql_holder.ReleaseConnection = releaseconnection
            Else
                _sql_holder.Connection = sql_connection
                _sql_holder.ReleaseConnection = releaseconnection
            End If

            If sql_command Is Nothing Then
                _sql_holder.Command = New Data.SqlClient.SqlCommand()
                _sql_holder.ReleaseCommand = releasecommand
            Else
                _sql_holder.Command = sql_command
                _sql_holder.ReleaseCommand = releasecommand
            End If

            If sql_reader Is Nothing Then
                _sql_holder.Reader = Nothing
                _sql_holder.ReleaseReader = releasereader
            Else
                _sql_holder.Reader = sql_reader
                _sql_holder.ReleaseReader = releasereader
            End If


        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return _sql_holder
    End Function

    ''' <summary>
    ''' Runs one TDATAKONFIGBLOB statement on the holder's command after attaching the holder's
    ''' connection. Delete with no dk empties the whole table, and with a dk removes only that name.
    ''' Insert, Update and Upsert read dk.sName, so they need a dk. Parameters are added without
    ''' clearing, so they stack on top of any already on the command.
    ''' </summary>
    Protected Overrides Sub WriteDataKonfigs_BlobSetCommandText(dk As clsDataKonfig, DBOperation As SIMON.DBOperationsWriting, _sql_holder As clsDBCommandHolder)
        _sql_holder.Command.Connection = _sql_holder.Connection
        Select Case DBOperation
            Case SIMON.DBOperationsWriting.Delete
                _sql_holder.Command.CommandText = "DELETE FROM TDATAKONFIGBLOB"
                If Not dk Is Nothing Then
                    _sql_holder.Command.CommandText &= " WHERE SNAME=@SNAME"
                    _sql_holder.Command.Parameters.Add(GetDBParameter("@SNAME", dk.sName))
                End If
                _sql_holder.Command.ExecuteNonQuery()
            Case SIMON.DBOperationsWriting.Insert
                _sql_holder.Command.CommandText = "INSERT INTO TDATAKONFIGBLOB (SNAME, LASTVALUE) VALUES (@SNAME, @LASTVALUE)"
                _sql_holder.Command.Parameters.Add(GetDBParameter("@SNAME", dk.sName))
                _sql_holder.Command.Parameters.Add(GetDBParameter("@LASTVALUE", dk.lastvaluetext(True, 1)))
                _sql_holder.Command.ExecuteNonQuery()
            Case SIMON.DBOperationsWriting.Update
                _sql_holder.Command.CommandText = "UPDATE TDATAKONFIGBLOB SET LASTVALUE=@LASTVALUE WHERE SNAME=@SNAME"
                _sql_holder.Command.Parameters.Add(GetDBParameter("@SNAME", dk.sName))
                _sql_holder.Command.Parameters.Add(GetDBParameter("@LASTVALUE", dk.lastvaluetext(True, 1)))
                _sql_holder.Command.ExecuteNonQuery()
            ' Upsert binds both parameters once, tries the UPDATE, and runs the INSERT with the
            ' same parameters only when no row was updated.
            Case SIMON.DBOperationsWriting.Upsert
                _sql_holder.Command.Parameters.Add(GetDBParameter("@SNAME", dk.sName))
                _sql_holder.Command.Parameters.Add(GetDBParameter("@LASTVALUE", dk.lastvaluetext(True, 1)))
                _sql_holder.Command.CommandText = "UPDATE TDATAKONFIGBLOB SET LASTVALUE=@LASTVALUE WHERE SNAME=@SNAME"
                If _sql_holder.Command.ExecuteNonQuery() = 0 Then
                    _sql_holder.Command.CommandText = "INSERT INTO TDATAKONFIGBLOB (SNAME, LASTVALUE) VALUES (@SNAME, @LASTVALUE)"
                    _sql_holder.Command.ExecuteNonQuery()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Writes each entry in dks to TDATAKONFIG, trying UPDATE first and INSERT when nothing
    ''' matched. Columns come from input.DataInformationUpsert and the WHERE clause from the
    ''' identifier list. Each entry's result is added to currentResult.ReturningValues before its
    ''' blob is written. Nothing runs when no column list is found, and missing identifiers only log
    ''' an error.
    ''' </summary>
    Protected Overrides Function WriteDataKonfigs_Action_Upsert(input As SIMON.clsDKWriteInput, dks As List(Of clsDataKonfig), _sql_holder As clsDBCommandHolder, singleOperation As SIMON.DBOperationsWriting, currentResult As SIMON.clsDKWriteOutput_SingleResult) As clsDBCommandHolder
        Dim columns As List(Of SIMON.TDataKonfigColumnInfo) = Nothing
        columns = GetListToUseByEnum(input.DataInformationUpsert)
        If Not columns Is Nothing Then
            If Not input.IdentifierInformationUpsert Is Nothing AndAlso Not input.IdentifierInformationUpsert.Identifiers Is Nothing AndAlso input.IdentifierInformationUpsert.Identifiers.Count > 0 Then
                ' These fragments depend only on the columns, so they are built once. For columns
                ' A and B they give "INSERT INTO TDATAKONFIG (A,B)", " VALUES (@A,@B)" and "UPDATE
                ' TDATAKONFIG SET A=@A,B=@B".
                Dim insertSql As String = String.Format("INSERT INTO TDATAKONFIG ({0})", String.Join(",", columns.Select(Function(x) x.DBName)))
                Dim valuesSql As String = String.Format(" VALUES ({0})", String.Join(",", columns.Select(Function(x) "@" & x.DBName)))
                Dim updateSql As String = String.Format("UPDATE TDATAKONFIG SET {0}", String.Join(",", columns.Select(Function(x) String.Format("{0}=@{1}", x.DBName, x.DBName))))
                Dim insertBuilder As New StringBuilder
                Dim updateBuilder As New StringBuilder

                For Each dk As clsDataKonfig In dks
                    insertBuilder.Clear()
                    updateBuilder.Clear()
                    ' Clearing per entry stops parameters from the previous entry, or from blob
                    ' statements run on the same command, from carrying over.
                    _sql_holder.Command.Parameters.Clear()
                    insertBuilder.Append(insertSql)
                    updateBuilder.Append(updateSql)

                    For Each column As SIMON.TDataKonfigColumnInfo In columns
                        Dim value As Object = SIMON.SQLDBHandlingBase.GetValueFromPropertyInfo(dk, column.MPropertyInfo)
                        ' AdditionalAction receives the value, but it returns nothing, so the
                        ' parameter gets the same value reference it was given.
                        If Not column.AdditionalAction Is Nothing Then column.AdditionalAction.Invoke(value)
                        _sql_holder.Command.Parameters.Add(GetDBParameter(String.Format("@{0}", column.DBName), value))
                    Next

                    ' With a returning field, the OUTPUT INSERTED clause goes before VALUES in the
                    ' insert and before WHERE in the update, which is where SQL Server expects it.
                    ' ExecuteScalar then reads that field.
                    If Not String.IsNullOrEmpty(input.ReturningFieldUpsert) Then
                        Dim outputClause As String = " OUTPUT INSERTED." & input.ReturningFieldUpsert
                        insertBuilder.Append(outputClause)
                        updateBuilder.Append(outputClause)
                    End If

                    insertBuilder.Append(valuesSql)
                    ' Identifiers are joined with the connector; for example, SNAME and ID with
                    ' AND give " WHERE SNAME=@SNAME AND ID=@ID". Only column parameters are bound,
                    ' so every identifier must also be one of the columns.
                    updateBuilder.Append(String.Format(" WHERE {0}", String.Join(String.Format(" {0}", input.IdentifierInformationUpsert.IdentifiersConnector), input.IdentifierInformationUpsert.Identifiers.Select(Function(x) String.Format("{0}=@{1}", x.Item1, x.Item1)))))
                    _sql_holder.Command.CommandText = updateBuilder.ToString()

                    Dim returningResult As New SIMON.clsDKWriteOutput_SingleResult_ReturningValue
                    returningResult.DK = dk
                    Dim doInsert As Boolean = False

                    ' Without a returning field, the update's row count decides: 0 leads to an
                    ' insert, and otherwise the count (for example 1) is recorded. With a
                    ' returning field, a Nothing scalar means no row was updated, and the insert
                    ' follows.
                    If String.IsNullOrEmpty(input.ReturningFieldUpsert) Then
                        Dim affected As Integer = _sql_holder.Command.ExecuteNonQuery()
                        If affected = 0 Then
                            doInsert = True
                        Else
                            returningResult.ReturningValue = affected
                        End If
                    Else
                        Dim scalar As Object = _sql_holder.Command.ExecuteScalar()
                        If scalar Is Nothing Then
                            doInsert = True
                        Else
                            returningResult.ReturningValue = scalar
                        End If
                    End If

                    If doInsert Then
                        ' The insert's row count or OUTPUT value overwrites the returning value,
                        ' so the recorded result always comes from the last statement run.
                        _sql_holder.Command.CommandText = insertBuilder.ToString()
                        If String.IsNullOrEmpty(input.ReturningFieldUpsert) Then
                            returningResult.ReturningValue = _sql_holder.Command.ExecuteNonQuery()
                        Else
                            returningResult.ReturningValue = _sql_holder.Command.ExecuteScalar()
                        End If
                    End If

                    currentResult.ReturningValues.Add(returningResult)
                    ' Each entry's blob is written right after its row, using the same column
                    ' selection and operation.
                    WriteDataKonfigs_Blob(dk, input.DataInformationUpsert, singleOperation)
                Next
            Else
                LogError(New Exception(String.Format("No identifier For upsert In {0}", "WriteDataKonfigs")), True, False)
            End If
        End If
        Return _sql_holder
    End Function


End Class
