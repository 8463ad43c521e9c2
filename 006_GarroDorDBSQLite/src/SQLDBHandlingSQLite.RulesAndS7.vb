' Persists rules, along with their detail rows and result rows, in the SQLite configuration
' database, and loads S7 base configurations. Each public method opens a connection, runs
' parameterised commands against TREGEL, TREGELDETAIL, TREGELERG or TS7BASE, logs any exception,
' and releases the connection and command in a Finally block. Rule writes cascade to children: the
' parent row is written first, then each detail and result is written through the single-row
' methods. Integer results are affected-row counts or IDs, and -1 signals that an exception was
' logged.
Imports System.Collections.ObjectModel
Imports Microsoft.Data.Sqlite
Imports SiMon_Classes
Imports GarroDor.DB
Imports SIMON.DB
Imports SIMON

Partial Public Class SQLDBHandlingSQLite
    Inherits SIMON.SQLDBHandlingBase

    ''' <summary>
    ''' Deletes the result row with this ID and returns the count from ExecuteNonQuery, so 0 means
    ''' no row matched and -1 means an exception was logged.
    ''' </summary>
    Public Overrides Function LoescheRegelErg(ID As Long) As Integer
        Dim sql_command = New SqliteCommand
        Try
            sql_command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True)

            ' Only the fixed table name goes through String.Format; the ID value is bound as a
            ' parameter.
            sql_command.CommandText = String.Format("DELETE FROM {0} WHERE ID=@ID", "TREGELERG")

            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@ID", ID)

            Return sql_command.ExecuteNonQuery

        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ' Runs on success and on failure, so the connection opened above is released even when
            ' ExecuteNonQuery throws.
            ReleaseSqliteObjects(sql_command.Connection, sql_command)
        End Try
    End Function

    ''' <summary>
    ''' Deletes every result row whose refsName equals the given rule name; the return is the number
    ''' of rows removed, so a rule with three results returns 3.
    ''' </summary>
    Public Overrides Function LoescheRegelErg(sName As String) As Integer
        Dim sql_command = New SqliteCommand
        Try
            sql_command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True)

            sql_command.CommandText = String.Format("DELETE FROM {0} WHERE refsName=@sName", "TREGELERG")

            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@sName", sName)

            Return sql_command.ExecuteNonQuery

        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ReleaseSqliteObjects(sql_command.Connection, sql_command)
        End Try
    End Function

    ''' <summary>
    ''' Inserts when Regel.ID is 0 or negative and otherwise updates the row with that ID. Returns
    ''' the new ID from the RETURNING clause on insert, Regel.ID on update whether or not a row
    ''' matched, and -1 after a logged exception, which callers test with &lt;= 0.
    ''' </summary>
    Public Overrides Function schreibeRegelDetail(Regel As clsRegelDetail) As Long
        Dim insertedID As Long = 0
        Dim sql_command = New SqliteCommand
        Try
            sql_command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True)

            If Regel.ID <= 0 Then
                sql_command.CommandText = String.Format("INSERT INTO {0} (refsName,Operator,refdatakonfig,ctyp,cvalue) VALUES (@refsName,@Operator,@refdatakonfig,@ctyp,@cvalue) returning ID", "TREGELDETAIL")
            Else
                sql_command.CommandText = String.Format("UPDATE {0} Set refsName=@refsName,Operator=@Operator,refdatakonfig=@refdatakonfig,ctyp=@ctyp,cvalue=@cvalue where ID=@ID", "TREGELDETAIL")
            End If

            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@refsName", Regel.refsName)
            sql_command.Parameters.AddWithValue("@Operator", Regel.COperator)
            sql_command.Parameters.AddWithValue("@refdatakonfig", Regel.refDataKonfig)
            sql_command.Parameters.AddWithValue("@ctyp", Regel.CTyp)
            sql_command.Parameters.AddWithValue("@cvalue", Regel.CValue)
            ' @ID is bound for both statements, but only the UPDATE text references it.
            sql_command.Parameters.AddWithValue("@ID", Regel.ID)

            If Regel.ID <= 0 Then
                ' ExecuteScalar reads the single ID column produced by RETURNING ID, converted to
                ' Long.
                insertedID = Convert.ToInt64(sql_command.NullsAsDBNull.ExecuteScalar())
            Else
                sql_command.NullsAsDBNull.ExecuteNonQuery()
                insertedID = Regel.ID
            End If
        Catch ex As Exception
            insertedID = -1
            LogError(ex)
        Finally
            ReleaseSqliteObjects(sql_command.Connection, sql_command)
        End Try
        Return insertedID
    End Function

    ''' <summary>
    ''' Same insert-or-update contract as schreibeRegelDetail, applied to result rows and their Pos
    ''' column.
    ''' </summary>
    Public Overrides Function schreibeRegelErg(Regel As clsRegelErg) As Long

        Dim insertedID As Long = 0
        Dim sql_command = New SqliteCommand
        Try
            sql_command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True)

            If Regel.ID <= 0 Then
                sql_command.CommandText = String.Format("INSERT INTO {0} (refsName,ErgTyp,ErgValue,RegTyp,TargetDataKonfig,Pos) VALUES (@refsName,@ErgTyp,@ErgValue,@RegTyp,@TargetDataKonfig,@Pos) returning ID", "TREGELERG")
            Else
                sql_command.CommandText = String.Format("UPDATE {0} Set refsName=@refsName,ErgTyp=@ErgTyp,ErgValue=@ErgValue,RegTyp=@RegTyp,TargetDataKonfig=@TargetDataKonfig,Pos=@Pos where ID=@ID", "TREGELERG")
            End If

            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@refsName", Regel.refsName)
            sql_command.Parameters.AddWithValue("@ErgTyp", Regel.ErgTyp)
            sql_command.Parameters.AddWithValue("@ErgValue", Regel.ErgValue)
            sql_command.Parameters.AddWithValue("@RegTyp", Regel.RegTyp)
            sql_command.Parameters.AddWithValue("@TargetDataKonfig", Regel.TargetDataKonfig)
            sql_command.Parameters.AddWithValue("@Pos", Regel.Pos)
            sql_command.Parameters.AddWithValue("@ID", Regel.ID)

            If Regel.ID <= 0 Then
                insertedID = Convert.ToInt64(sql_command.NullsAsDBNull.ExecuteScalar())
            Else
                sql_command.NullsAsDBNull.ExecuteNonQuery()
                insertedID = Regel.ID
            End If
        Catch ex As Exception
            insertedID = -1
            LogError(ex)
        Finally
            ReleaseSqliteObjects(sql_command.Connection, sql_command)
        End Try
        Return insertedID
    End Function

    ''' <summary>
    ''' Upserts a result row by ID. The UPDATE runs first, and only when it touches no row is the
    ''' same parameter set reused for an INSERT, which leaves the ID to SQLite. Returns the affected
    ''' count of whichever statement ran last, so 1 for a normal update or insert and -1 on a logged
    ''' exception.
    ''' </summary>
    Public Overrides Function schreibeRegelErgTry(Regel As clsRegelErg) As Long
        Dim sql_command = New SqliteCommand
        Try
            sql_command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True)

            sql_command.CommandText = String.Format("UPDATE {0} Set refsName=@refsName,ErgTyp=@ErgTyp,ErgValue=@ErgValue,RegTyp=@RegTyp,TargetDataKonfig=@TargetDataKonfig,Pos=@Pos where ID=@ID", "TREGELERG")

            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@refsName", Regel.refsName)
            sql_command.Parameters.AddWithValue("@ErgTyp", Regel.ErgTyp)
            sql_command.Parameters.AddWithValue("@ErgValue", Regel.ErgValue)
            sql_command.Parameters.AddWithValue("@RegTyp", Regel.RegTyp)
            sql_command.Parameters.AddWithValue("@TargetDataKonfig", Regel.TargetDataKonfig)
            sql_command.Parameters.AddWithValue("@Pos", Regel.Pos)
            sql_command.Parameters.AddWithValue("@ID", Regel.ID)

            Dim recordsAffected As Integer = sql_command.ExecuteNonQuery()

            If recordsAffected = 0 Then
                ' No record was updated, so insert a new one
                sql_command.CommandText = String.Format("INSERT INTO {0} (refsName,ErgTyp,ErgValue,RegTyp,TargetDataKonfig,Pos) VALUES (@refsName,@ErgTyp,@ErgValue,@RegTyp,@TargetDataKonfig,@Pos)", "TREGELERG")
                ' This INSERT has no RETURNING clause, so the new ID is not read back and Regel.ID
                ' keeps its previous value.
                recordsAffected = sql_command.ExecuteNonQuery()
            End If

            Return recordsAffected

        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ReleaseSqliteObjects(sql_command.Connection, sql_command)
        End Try
    End Function


    ''' <summary>
    ''' The update is matched on Regel.ID, not on the name; if no row has that ID, a new detail row
    ''' is inserted. Returns the affected count of the last statement, or -1.
    ''' </summary>
    Public Overrides Function schreibeRegelDetailBySName(Regel As clsRegelDetail) As Long
        Dim sql_command = New SqliteCommand
        Try
            sql_command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True)

            sql_command.CommandText = String.Format("UPDATE {0} Set refsName=@refsName,Operator=@Operator,refdatakonfig=@refdatakonfig,ctyp=@ctyp,cvalue=@cvalue where ID=@ID", "TREGELDETAIL")

            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@refsName", Regel.refsName)
            sql_command.Parameters.AddWithValue("@Operator", Regel.COperator)
            sql_command.Parameters.AddWithValue("@refdatakonfig", Regel.refDataKonfig)
            sql_command.Parameters.AddWithValue("@ctyp", Regel.CTyp)
            sql_command.Parameters.AddWithValue("@cvalue", Regel.CValue)
            sql_command.Parameters.AddWithValue("@ID", Regel.ID)

            Dim recordsAffected As Integer = sql_command.ExecuteNonQuery()

            If recordsAffected = 0 Then
                ' No record was updated, so insert a new one
                sql_command.CommandText = String.Format("INSERT INTO {0} (refsName,Operator,refdatakonfig,ctyp,cvalue) VALUES (@refsName,@Operator,@refdatakonfig,@ctyp,@cvalue)", "TREGELDETAIL")
                recordsAffected = sql_command.ExecuteNonQuery()
            End If

            Return recordsAffected

        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ReleaseSqliteObjects(sql_command.Connection, sql_command)
        End Try
    End Function

    ''' <summary>
    ''' Removes a rule together with its children. Details and results are deleted by refsName
    ''' first, then the TREGEL row by sName. The children's delete results are not checked, and the
    ''' returned count is that of the TREGEL delete only.
    ''' </summary>
    Public Overrides Function LoescheRegel(sName As String) As Integer
        Dim sql_command = New SqliteCommand
        Try
            LoescheRegelDetail(sName)
            LoescheRegelErg(sName)

            sql_command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True)
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@sName", sName)
            sql_command.CommandText = String.Format("DELETE FROM {0} WHERE sName=@sName", "TREGEL")
            Return sql_command.ExecuteNonQuery

        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ReleaseSqliteObjects(sql_command.Connection, sql_command)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the rule keyed by sName rather than ID: UPDATE first, then INSERT when no row
    ''' matched. Every detail and result is then upserted by its own ID. Their return values are not
    ''' inspected, so the method returns 1 whenever no exception reaches this Catch. Unlike
    ''' schreibeRegel, refsName on the children is not reassigned here.
    ''' </summary>
    Public Overrides Function schreibeRegelBySName(Regel As clsRegel) As Integer
        Dim sql_command = New SqliteCommand
        Try
            sql_command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True)
            sql_command.CommandText = String.Format("UPDATE {0} SET BOperator=@BOperator,TTargetDataKonfig=@TTargetDataKonfig,TTyp=@TTyp,TValue=@TValue,FTargetDataKonfig=@FTargetDataKonfig,FTyp=@FTyp,FValue=@FValue,IstAktiv=@IstAktiv,TriggerAlways=@TriggerAlways where sName=@sName", "TREGEL")

            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@sName", Regel.sName)
            sql_command.Parameters.AddWithValue("@BOperator", Regel.BOperator)
            sql_command.Parameters.AddWithValue("@TTargetDataKonfig", Regel.TTargetDataKonfig)
            sql_command.Parameters.AddWithValue("@TTyp", Regel.TTyp)
            sql_command.Parameters.AddWithValue("@TValue", Regel.TValue)
            sql_command.Parameters.AddWithValue("@FTargetDataKonfig", Regel.FTargetDataKonfig)
            sql_command.Parameters.AddWithValue("@FTyp", Regel.FTyp)
            sql_command.Parameters.AddWithValue("@FValue", Regel.FValue)
            sql_command.Parameters.AddWithValue("@IstAktiv", Regel.IstAktiv)
            sql_command.Parameters.AddWithValue("@TriggerAlways", Regel.TriggerAlways)

            Dim recordsAffected As Integer = sql_command.ExecuteNonQuery()

            If recordsAffected = 0 Then
                ' Keine Zeile wurde aktualisiert, also fügen wir einen neuen Datensatz ein
                sql_command.CommandText = String.Format("INSERT INTO {0} (sName,BOperator,TTargetDataKonfig,TTyp,TValue,FTargetDataKonfig,FTyp,FValue,IstAktiv,TriggerAlways) VALUES (@sName,@BOperator,@TTargetDataKonfig,@TTyp,@TValue,@FTargetDataKonfig,@FTyp,@FValue,@IstAktiv,@TriggerAlways)", "TREGEL")
                sql_command.ExecuteNonQuery()
            End If

            ' Aktualisieren oder Einfügen von RegelDetails und RegelErg
            For Each Item As clsRegelDetail In Regel.RegelDetails
                schreibeRegelDetailBySName(Item)
            Next
            For Each Item1 As clsRegelErg In Regel.RegelErg
                schreibeRegelErgTry(Item1)
            Next

            Return 1
        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ReleaseSqliteObjects(sql_command.Connection, sql_command)
        End Try
    End Function

    ''' <summary>
    ''' Writes a rule and reconciles its children. A new rule (ID &lt;= 0) is inserted, its ID is
    ''' taken from RETURNING, and then each child is written. An existing rule is updated, and the
    ''' child tables are brought into line through HandleRegelDetails and HandleRegelErg. Returns 1
    ''' on success and -1 on any failure.
    ''' </summary>
    Public Overrides Function schreibeRegel(Regel As clsRegel) As Integer
        Dim sql_command As New SqliteCommand

        Try
            sql_command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True)

            If Regel.ID <= 0 Then
                ' A leading '!' is stripped from the name before storing, and a string-typed data
                ' configuration with history 1 is upserted under the stripped name. Its bez is
                ' that name with any remaining '!' removed, so '!A!B' becomes rule 'A!B' with bez
                ' 'AB'.
                If Regel.sName.StartsWith("!"c) Then
                    Regel.sName = Regel.sName.Remove(0, 1)
                    WriteDataKonfigs(Extensions.GetDKWriteInput(enumDKWriteType.upsertWithoutLastValues), Extensions.ToList(New clsDataKonfig With {.sName = Regel.sName, .bez = Regel.sName.Replace("!", ""), .valuetyp = clsDataKonfig.DataKonfigTyp._String, .history = 1}))

                End If
                sql_command.CommandText = String.Format("INSERT INTO {0} (sName,BOperator,TTargetDataKonfig,TTyp,TValue,FTargetDataKonfig,FTyp,FValue,IstAktiv,TriggerAlways) VALUES (@sName,@BOperator,@TTargetDataKonfig,@TTyp,@TValue,@FTargetDataKonfig,@FTyp,@FValue,@IstAktiv,@TriggerAlways) returning ID", "TREGEL")
            Else
                ' sName is the match key here, so this statement never changes the stored name;
                ' the ID only decides which branch runs.
                sql_command.CommandText = String.Format("UPDATE {0} SET BOperator=@BOperator,TTargetDataKonfig=@TTargetDataKonfig,TTyp=@TTyp,TValue=@TValue,FTargetDataKonfig=@FTargetDataKonfig,FTyp=@FTyp,FValue=@FValue,IstAktiv=@IstAktiv,TriggerAlways=@TriggerAlways where sName=@sName", "TREGEL")
            End If

            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@sName", Regel.sName)
            sql_command.Parameters.AddWithValue("@BOperator", Regel.BOperator)
            sql_command.Parameters.AddWithValue("@TTargetDataKonfig", Regel.TTargetDataKonfig)
            sql_command.Parameters.AddWithValue("@TTyp", Regel.TTyp)
            sql_command.Parameters.AddWithValue("@TValue", Regel.TValue)
            sql_command.Parameters.AddWithValue("@FTargetDataKonfig", Regel.FTargetDataKonfig)
            sql_command.Parameters.AddWithValue("@FTyp", Regel.FTyp)
            sql_command.Parameters.AddWithValue("@FValue", Regel.FValue)
            sql_command.Parameters.AddWithValue("@IstAktiv", Regel.IstAktiv)
            sql_command.Parameters.AddWithValue("@TriggerAlways", Regel.TriggerAlways)
            If Regel.ID <= 0 Then
                ' Children are written only after the parent insert returned; each gets refsName
                ' set to the stored name so it links to this rule.
                Regel.ID = Convert.ToInt64(sql_command.NullsAsDBNull.ExecuteScalar())
                For Each Item As clsRegelDetail In Regel.RegelDetails
                    Item.refsName = Regel.sName
                    Item.ID = schreibeRegelDetail(Item)
                    ' A failing child ends the method with -1. Rows already written, including the
                    ' parent, stay written, because each child write runs on its own connection.
                    If Item.ID <= 0 Then Return -1
                Next
                For Each Item1 As clsRegelErg In Regel.RegelErg
                    Item1.refsName = Regel.sName
                    Item1.ID = schreibeRegelErg(Item1)
                    If Item1.ID <= 0 Then Return -1
                Next
            Else
                sql_command.NullsAsDBNull.ExecuteNonQuery()
                ' An empty list runs the reconciliation with no kept IDs, so the existing
                ' children are deleted.
                HandleRegelDetails(sql_command, Regel)
                HandleRegelErg(sql_command, Regel)
            End If
            Return 1
        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ReleaseSqliteObjects(sql_command.Connection, sql_command)
        End Try
    End Function

    Private Sub HandleRegelDetails(sql_command As SqliteCommand, regel As clsRegel)
        Dim sb As New System.Text.StringBuilder()
        sql_command.Parameters.Clear()
        sql_command.Parameters.AddWithValue("@refsName", regel.sName)
        For Each item As clsRegelDetail In regel.RegelDetails
            item.refsName = regel.sName
            ' A failed write throws before the delete below, so the item keeps its former ID and
            ' no stored row is removed.
            Dim newID As Long = schreibeRegelDetail(item)
            If newID <= 0 Then Throw New InvalidOperationException("RegelDetail konnte nicht geschrieben werden.")
            item.ID = newID
            If item.ID > 0 Then
                ' The list position gives each kept ID its own parameter name within the DELETE.
                Dim index As Integer = regel.RegelDetails.IndexOf(item)
                sb.Append(" AND ID!=@ID").Append(index)
                sql_command.Parameters.AddWithValue("@ID" & index, item.ID)
            End If
        Next
        Dim condition As String = sb.ToString()
        sql_command.CommandText = String.Format("DELETE FROM {0} WHERE refsName=@refsName", "TREGELDETAIL") & condition
        sql_command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Applies the same reconciliation as HandleRegelDetails to result rows: each listed result is
    ''' written, then the TREGELERG rows of this rule whose IDs were not kept are removed. An
    ''' InvalidOperationException from a failed write propagates to schreibeRegel, which logs it and
    ''' returns -1.
    ''' </summary>
    Private Sub HandleRegelErg(sql_command As SqliteCommand, regel As clsRegel)
        Dim sb As New System.Text.StringBuilder()
        sql_command.Parameters.Clear()
        sql_command.Parameters.AddWithValue("@refsName", regel.sName)
        For Each item As clsRegelErg In regel.RegelErg
            item.refsName = regel.sName
            Dim newID As Long = schreibeRegelErg(item)
            If newID <= 0 Then Throw New InvalidOperationException("RegelErg konnte nicht geschrieben werden.")
            item.ID = newID
            If item.ID > 0 Then
                Dim index As Integer = regel.RegelErg.IndexOf(item)
                sb.Append(" AND ID!=@ID").Append(index)
                sql_command.Parameters.AddWithValue("@ID" & index, item.ID)
            End If
        Next

        Dim condition As String = sb.ToString
        sql_command.CommandText = String.Format("DELETE FROM {0} WHERE refsName=@refsName", "TREGELERG") & condition
        sql_command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Reads every TS7BASE row into a clsConfigS7Base, skipping null columns so their properties
    ''' keep their defaults, and attaches write and read configurations looked up by the item's
    ''' sName. On an exception the error is logged and the items read so far are returned, so an
    ''' empty collection can mean either no rows or an early failure.
    ''' </summary>
    Public Overrides Function LoadS7() As ObservableCollection(Of clsConfigS7Base)
        Dim Liste = New ObservableCollection(Of clsConfigS7Base)
        Dim sql_command = New SqliteCommand
        Dim sql_reader As SqliteDataReader = Nothing
        Try
            sql_command.CommandText = String.Format("SELECT * FROM {0}", "TS7BASE")
            sql_command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True)
            sql_reader = sql_command.ExecuteReader

            Do While (sql_reader.Read() = True)
                Dim MyItem As New clsConfigS7Base
                ' ID is converted without a null check, so a null ID throws and stops the read at
                ' this row.
                MyItem.ID = Convert.ToInt32(sql_reader("ID"))
                With MyItem
                    If Not IsDBNull(sql_reader("SNAME")) Then .sName = sql_reader("SNAME").ToString()
                    If Not IsDBNull(sql_reader("IP")) Then .IP = sql_reader("IP").ToString()
                    ' Numeric columns go through ToString before Convert.ToInt32, so stored text
                    ' such as '2' converts as well as an integer 2.
                    If Not IsDBNull(sql_reader("RACK")) Then .Rack = Convert.ToInt32(sql_reader("RACK").ToString())
                    If Not IsDBNull(sql_reader("SLOT")) Then .Slot = Convert.ToInt32(sql_reader("SLOT").ToString())
                    If Not IsDBNull(sql_reader("READINTERVAL")) Then .ReadInterval = Convert.ToInt32(sql_reader("READINTERVAL").ToString())
                    If Not IsDBNull(sql_reader("ISTAKTIV")) Then .istAktiv = Convert.ToInt32(sql_reader("ISTAKTIV").ToString())
                    ' These lookups come after the scalar columns so that sName is already set;
                    ' MyItem is passed along as well.
                    .WriteConfigs = LoadS7WriteConfig(.sName, MyItem)
                    .ReadConfigs = LoadS7ReadBase(.sName, MyItem)
                    Liste.Add(MyItem)
                End With
            Loop


        Catch ex As Exception
            LogError(ex)
        Finally
            ' The reader is released together with the connection and the command.
            ReleaseSqliteObjects(sql_command.Connection, sql_command, sql_reader)
        End Try

        Return Liste
    End Function

End Class
