' Saves rules to SQL Server and loads S7 connection configurations with their child entries. A
' rule is a TRegel row, with detail rows in TRegelDetail and outcome rows in TRegelErg, all linked
' to it by refsName. Every method opens its own Config connection through GetNewSqlConnection and
' returns it through ReleaseSQLObjects in a Finally block. Failures are passed to LogError and
' reported as -1 or as a partly filled list, so callers must check return values. Writing a rule
' stores the parent before its children, while deleting removes the children first. S7 loading is
' nested: each base row loads its write configs and read bases, and each read base loads its own
' sub configs.
Imports SIMON
Imports System.Data.SqlClient
Imports SiMon_Classes
Imports System.Collections.ObjectModel
Imports System.Text

Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase

    ''' <summary>
    ''' Inserts the outcome when Regel.ID is zero or negative and returns the new identity;
    ''' otherwise it updates the row with that ID and returns the same ID. Returns -1 on any
    ''' exception. The update path returns Regel.ID even when no row had that ID, so a positive
    ''' result does not prove a row was written.
    ''' </summary>
    Public Overrides Function schreibeRegelErg(Regel As clsRegelErg) As Long
        schreibeRegelErg = 0

        Dim sql_command As New SqlCommand

        Try

            sql_command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            If Regel.ID <= 0 Then
                sql_command.CommandText = "INSERT INTO TRegelErg (refsName,ErgTyp,ErgValue,RegTyp,TargetDataKonfig,Pos) OUTPUT Inserted.ID VALUES (@refsName,@ErgTyp,@ErgValue,@RegTyp,@TargetDataKonfig,@Pos)"
            Else
                sql_command.CommandText = "UPDATE TRegelErg Set refsName=@refsName,ErgTyp=@ErgTyp,ErgValue=@ErgValue,RegTyp=@RegTyp,TargetDataKonfig=@TargetDataKonfig,Pos=@Pos where ID=@ID"
            End If

            sql_command.Parameters.Clear()

            sql_command.Parameters.AddWithValue("@refsName", Regel.refsName)
            sql_command.Parameters.AddWithValue("@ErgTyp", Regel.ErgTyp)
            sql_command.Parameters.AddWithValue("@ErgValue", Regel.ErgValue)
            sql_command.Parameters.AddWithValue("@RegTyp", Regel.RegTyp)
            sql_command.Parameters.AddWithValue("@TargetDataKonfig", Regel.TargetDataKonfig)
            sql_command.Parameters.AddWithValue("@Pos", Regel.Pos)
            ' @ID is added on both paths. The INSERT text does not reference it, so it is simply
            ' unused there.
            sql_command.Parameters.AddWithValue("@ID", Regel.ID)


            If Regel.ID <= 0 Then
                ' ExecuteScalar reads the single value produced by OUTPUT Inserted.ID. For
                ' example, an insert that gets identity 42 makes this method return 42.
                schreibeRegelErg = Convert.ToInt64(sql_command.ExecuteScalar)
            Else
                sql_command.ExecuteNonQuery()
                schreibeRegelErg = Regel.ID
            End If

        Catch ex As Exception
            schreibeRegelErg = -1
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(sql_command.Connection, sql_command, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Performs an upsert keyed on Regel.ID: it first tries an update and falls back to an insert
    ''' when no row matched. The result is a row count, 1 or 0, not an ID. The ID that OUTPUT
    ''' produces on the insert path is discarded because ExecuteNonQuery ignores result sets.
    ''' </summary>
    Public Overrides Function schreibeRegelErgTry(Regel As clsRegelErg) As Long
        Dim sql_command As New SqlCommand
        Try
            sql_command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            sql_command.CommandText = "UPDATE TRegelErg Set refsName=@refsName,ErgTyp=@ErgTyp,ErgValue=@ErgValue,RegTyp=@RegTyp,TargetDataKonfig=@TargetDataKonfig,Pos=@Pos where ID=@ID"
            sql_command.Parameters.Clear()

            sql_command.Parameters.AddWithValue("@refsName", Regel.refsName)
            sql_command.Parameters.AddWithValue("@ErgTyp", Regel.ErgTyp)
            sql_command.Parameters.AddWithValue("@ErgValue", Regel.ErgValue)
            sql_command.Parameters.AddWithValue("@RegTyp", Regel.RegTyp)
            sql_command.Parameters.AddWithValue("@TargetDataKonfig", Regel.TargetDataKonfig)
            sql_command.Parameters.AddWithValue("@Pos", Regel.Pos)
            sql_command.Parameters.AddWithValue("@ID", Regel.ID)

            Dim numRecords As Integer = sql_command.ExecuteNonQuery()
            ' A zero count means no row has this ID, which includes a new item with ID 0 or less.
            ' The same parameter set is reused for the INSERT, which ignores @ID.
            If numRecords = 0 Then
                sql_command.CommandText = "INSERT INTO TRegelErg (refsName,ErgTyp,ErgValue,RegTyp,TargetDataKonfig,Pos) OUTPUT Inserted.ID VALUES (@refsName,@ErgTyp,@ErgValue,@RegTyp,@TargetDataKonfig,@Pos)"
                numRecords = sql_command.ExecuteNonQuery()
            End If
            Return numRecords
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(sql_command.Connection, sql_command, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Same update-then-insert pattern as schreibeRegelErgTry, but for TRegelDetail, and the match
    ''' is on ID. The INSERT has no OUTPUT clause, so the caller only gets the affected row count
    ''' back, or -1 on error.
    ''' </summary>
    Public Overrides Function schreibeRegelDetailBySName(Regel As clsRegelDetail) As Long
        Dim sql_command As New SqlCommand
        Try
            sql_command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            sql_command.CommandText = "UPDATE TRegelDetail Set refsName=@refsName,Operator=@Operator,refdatakonfig=@refdatakonfig,ctyp=@ctyp,cvalue=@cvalue where ID=@ID"
            sql_command.Parameters.Clear()

            sql_command.Parameters.AddWithValue("@refsName", Regel.refsName)
            sql_command.Parameters.AddWithValue("@Operator", Regel.COperator)
            sql_command.Parameters.AddWithValue("@refdatakonfig", Regel.refDataKonfig)
            sql_command.Parameters.AddWithValue("@ctyp", Regel.CTyp)
            sql_command.Parameters.AddWithValue("@cvalue", Regel.CValue)
            sql_command.Parameters.AddWithValue("@ID", Regel.ID)

            Dim numRecords As Integer = sql_command.ExecuteNonQuery()
            If numRecords = 0 Then
                sql_command.CommandText = "INSERT INTO TRegelDetail (refsName,Operator,refdatakonfig,ctyp,cvalue) VALUES (@refsName,@Operator,@refdatakonfig,@ctyp,@cvalue)"
                numRecords = sql_command.ExecuteNonQuery()

            End If
            Return numRecords
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(sql_command.Connection, sql_command, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Removes a rule by name. The outcome rows are removed next to the details before the TRegel
    ''' row, so child rows are handled before the row they reference. The return values of both
    ''' child deletes are ignored. The method returns how many TRegel rows matched sName, for
    ''' example 0 for an unknown name.
    ''' </summary>
    Public Overrides Function LoescheRegel(sName As String) As Integer
        Dim sql_command As New SqlCommand
        Try

            'first delete Details
            LoescheRegelDetail(sName)

            LoescheRegelErg(sName)

            sql_command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@sName", sName)
            sql_command.CommandText = "DELETE FROM TREGEL WHERE sName=@sName"
            Return sql_command.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(sql_command.Connection, sql_command, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the rule keyed on sName rather than ID, then upserts each detail and outcome through
    ''' the by-ID fallback writers. Child IDs are not written back, and stored children missing from
    ''' the lists are left in place. Unlike schreibeRegel, this never deletes anything.
    ''' </summary>
    Public Overrides Function schreibeRegelBySName(Regel As clsRegel) As Integer
        Dim sql_command As New SqlCommand
        Try

            sql_command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            sql_command.CommandText = "UPDATE TRegel SET BOperator=@BOperator,TTargetDataKonfig=@TTargetDataKonfig,TTyp=@TTyp,TValue=@TValue,FTargetDataKonfig=@FTargetDataKonfig,FTyp=@FTyp,FValue=@FValue,IstAktiv=@IstAktiv,TriggerAlways=@TriggerAlways where sName=@sName"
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
            Dim numRecords As Integer = sql_command.ExecuteNonQuery()
            If numRecords = 0 Then
                sql_command.CommandText = "INSERT INTO TRegel (sName,BOperator,TTargetDataKonfig,TTyp,TValue,FTargetDataKonfig,FTyp,FValue,IstAktiv,TriggerAlways) VALUES (@sName,@BOperator,@TTargetDataKonfig,@TTyp,@TValue,@FTargetDataKonfig,@FTyp,@FValue,@IstAktiv,@TriggerAlways)"
                numRecords = sql_command.ExecuteNonQuery()

            End If

            ' Child results are not checked, so a failed child write is only logged. This method
            ' still returns 1 in that case.
            For Each rDetail In Regel.RegelDetails
                schreibeRegelDetailBySName(rDetail)
            Next

            For Each rergItem In Regel.RegelErg
                schreibeRegelErgTry(rergItem)
            Next

            Return 1

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(sql_command.Connection, sql_command, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' The main save path for a rule. A rule with ID 0 or less is inserted and its children are
    ''' inserted after it. An existing rule is updated by sName, and its detail and outcome lists
    ''' are then synced. Returns 1 on success and -1 when any step fails, but rows written before
    ''' the failure remain.
    ''' </summary>
    Public Overrides Function schreibeRegel(Regel As clsRegel) As Integer
        Dim sql_command As New SqlCommand
        Try

            sql_command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            If Regel.ID <= 0 Then
                'neue Userdaten schreiben
                If Regel.sName.StartsWith("!"c) Then
                    ' A leading "!" marks a new rule that also needs its own boolean DataKonfig,
                    ' which is created or updated under the stripped name. Example: "!Alarm"
                    ' becomes sName "Alarm". "!!Alarm" becomes sName "!Alarm" with bez "Alarm",
                    ' because Replace then drops every remaining "!".
                    Regel.sName = Regel.sName.Remove(0, 1)
                    WriteDataKonfigs(enumDKWriteType.upsertWithoutLastValues.GetDKWriteInput, (New clsDataKonfig With {.sName = Regel.sName, .bez = Regel.sName.Replace("!", ""), .valuetyp = clsDataKonfig.DataKonfigTyp._Bool, .history = 1}).ToList)
                End If
                sql_command.CommandText = "INSERT INTO TRegel (sName,BOperator,TTargetDataKonfig,TTyp,TValue,FTargetDataKonfig,FTyp,FValue,IstAktiv,TriggerAlways) output Inserted.ID VALUES (@sName,@BOperator,@TTargetDataKonfig,@TTyp,@TValue,@FTargetDataKonfig,@FTyp,@FValue,@IstAktiv,@TriggerAlways)"
            Else
                ' The update is matched on sName, not on Regel.ID. Renaming a rule through this
                ' path therefore touches no row.
                sql_command.CommandText = "UPDATE TRegel SET BOperator=@BOperator,TTargetDataKonfig=@TTargetDataKonfig,TTyp=@TTyp,TValue=@TValue,FTargetDataKonfig=@FTargetDataKonfig,FTyp=@FTyp,FValue=@FValue,IstAktiv=@IstAktiv,TriggerAlways=@TriggerAlways where sName=@sName"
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
                ' The new identity from OUTPUT Inserted.ID is stored back on the object. Each
                ' child is then tagged with the rule's name before it is written.
                Regel.ID = Convert.ToInt64(sql_command.ExecuteScalar)
                For Each rDetail In Regel.RegelDetails
                    rDetail.refsName = Regel.sName
                    rDetail.ID = schreibeRegelDetail(rDetail)
                    ' Stops at the first child that fails. The rule row and any children written
                    ' before it stay in the database, and the remaining children are not written.
                    If rDetail.ID <= 0 Then Return -1
                Next
                For Each rergItem In Regel.RegelErg
                    rergItem.refsName = Regel.sName
                    rergItem.ID = schreibeRegelErg(rergItem)
                    If rergItem.ID <= 0 Then Return -1
                Next
            Else
                ' The affected row count is ignored here. If no row has this sName, the child sync
                ' below still runs against that name.
                sql_command.ExecuteNonQuery()
                ' Children are always synced. With an empty list, the existing detail or
                ' outcome rows in the database are deleted.
                HandleRegelDetails(sql_command, Regel)
                HandleRegelErg(sql_command, Regel)
            End If
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(sql_command.Connection, sql_command, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Writes every detail of the rule and then deletes the stored details that were not just
    ''' written. The shared command from schreibeRegel is reused, so its parameters are cleared and
    ''' rebuilt first. A thrown exception reaches the caller's Catch block, which makes
    ''' schreibeRegel return -1.
    ''' </summary>
    Private Sub HandleRegelDetails(sql_command As SqlCommand, regel As clsRegel)
        Dim extDeleteSql As StringBuilder = New StringBuilder()

        sql_command.Parameters.Clear()
        sql_command.Parameters.AddWithValue("@refsName", regel.sName)
        For Each rDetail In regel.RegelDetails
            rDetail.refsName = regel.sName
            ' A failed write throws before the delete below, so the item keeps its former ID
            ' and no stored row is removed. Any row under this refsName not written here is.
            Dim newID As Long = schreibeRegelDetail(rDetail)
            If newID <= 0 Then Throw New InvalidOperationException("RegelDetail konnte nicht geschrieben werden.")
            rDetail.ID = newID
            If rDetail.ID > 0 Then
                ' The list position gives each ID parameter a unique name. With three details
                ' whose IDs end up as 5, 9 and 12, the filter becomes " AND ID!=@ID0 AND ID!=@ID1
                ' AND ID!=@ID2" bound to 5, 9 and 12.
                Dim idx As Integer = regel.RegelDetails.IndexOf(rDetail)
                extDeleteSql.Append(" AND ID!=@ID").Append(idx)
                sql_command.Parameters.AddWithValue("@ID" & idx, rDetail.ID)
            End If
        Next

        Dim sDeleteipSQL As String = extDeleteSql.ToString
        ' The delete runs only after all writes, so newly inserted items already have IDs to
        ' exclude. When the list is empty, the filter is refsName alone and every detail of
        ' the rule is deleted.
        sql_command.CommandText = "DELETE FROM TRegelDetail WHERE refsName=@refsName" & sDeleteipSQL
        sql_command.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Mirrors HandleRegelDetails for TRegelErg. Each outcome is written through schreibeRegelErg,
    ''' which inserts or updates depending on its ID. All outcome rows under the rule's name that
    ''' were not just written are then deleted, including every row under that name when the list is
    ''' empty. A failed write throws before the delete, so no stored row is removed in that case.
    ''' </summary>
    Private Sub HandleRegelErg(sql_command As SqlCommand, regel As clsRegel)
        Dim extDeleteSql As StringBuilder = New StringBuilder()

        sql_command.Parameters.Clear()
        sql_command.Parameters.AddWithValue("@refsName", regel.sName)
        For Each rErgItem In regel.RegelErg
            rErgItem.refsName = regel.sName
            Dim newID As Long = schreibeRegelErg(rErgItem)
            ' A result of 0 or -1 from schreibeRegelErg is treated as a failure. The item keeps
            ' its previous ID in that case.
            If newID <= 0 Then Throw New InvalidOperationException("RegelErg konnte nicht geschrieben werden.")
            rErgItem.ID = newID
            If rErgItem.ID > 0 Then
                Dim idx As Integer = regel.RegelErg.IndexOf(rErgItem)
                extDeleteSql.Append(" AND ID!=@ID").Append(idx)
                sql_command.Parameters.AddWithValue("@ID" & idx, rErgItem.ID)
            End If
        Next

        Dim sDeleteipSQL As String = extDeleteSql.ToString
        sql_command.CommandText = "DELETE FROM TRegelErg WHERE refsName=@refsName" & sDeleteipSQL
        sql_command.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Loads every TS7Base row into a new collection. A failure is logged, and the method returns
    ''' the items read up to that point rather than Nothing.
    ''' </summary>
    Public Overrides Function LoadS7() As ObservableCollection(Of clsConfigS7Base)
        Dim tmplist As ObservableCollection(Of clsConfigS7Base) = New ObservableCollection(Of clsConfigS7Base)

        Dim sql_command = New SqlCommand

        Dim myReader As SqlDataReader = Nothing

        Try
            sql_command.CommandText = "SELECT * FROM TS7Base"
            sql_command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            myReader = sql_command.ExecuteReader()

            Dim item As clsConfigS7Base
            While myReader.Read()
                item = New clsConfigS7Base()
                item.ID = Convert.ToInt32(myReader.Item("ID"))
                ' Columns that are DBNull are skipped, so the property keeps the default set by
                ' clsConfigS7Base. Numeric columns go through ToString and Convert.ToInt32. A
                ' value that does not parse as an integer throws and ends the loop.
                If Not IsDBNull(myReader.Item("SNAME")) Then item.sName = myReader.Item("SNAME").ToString
                If Not IsDBNull(myReader.Item("IP")) Then item.IP = myReader.Item("IP").ToString
                If Not IsDBNull(myReader.Item("RACK")) Then item.Rack = Convert.ToInt32(myReader.Item("RACK").ToString)
                If Not IsDBNull(myReader.Item("SLOT")) Then item.Slot = Convert.ToInt32(myReader.Item("SLOT").ToString)
                If Not IsDBNull(myReader.Item("READINTERVAL")) Then item.ReadInterval = Convert.ToInt32(myReader.Item("READINTERVAL").ToString)
                If Not IsDBNull(myReader.Item("ISTAKTIV")) Then item.istAktiv = Convert.ToInt32(myReader.Item("ISTAKTIV").ToString)
                ' Both child loads run while this reader is still open and each opens its own
                ' connection. They are keyed by sName, so a base row with a null SNAME looks up
                ' children under the default sName value.
                item.WriteConfigs = LoadS7WriteConfig(item.sName, item)
                item.ReadConfigs = LoadS7ReadBase(item.sName, item)
                tmplist.Add(item)
            End While

        Catch e As Exception
            LogError(e, True, False)
        Finally
            ReleaseSQLObjects(sql_command.Connection, sql_command, myReader)
        End Try

        Return tmplist

    End Function

    ''' <summary>
    ''' Loads the write entries whose refsname equals the given name and points each one at Parent.
    ''' Parent is only read here, so passing it ByRef has no effect on the caller's variable. On
    ''' error, the entries loaded so far are returned.
    ''' </summary>
    Public Overrides Function LoadS7WriteConfig(refsname As String, ByRef Parent As clsConfigS7Base) As ObservableCollection(Of clsConfigS7WriteConfig)
        Dim tmplist As ObservableCollection(Of clsConfigS7WriteConfig) = New ObservableCollection(Of clsConfigS7WriteConfig)
        Dim sql_command As New SqlCommand
        Dim myReader As SqlDataReader = Nothing

        Try
            sql_command.CommandText = "SELECT * FROM TS7WriteConfigs where refsname=@refsname"
            sql_command.Parameters.AddWithValue("@refsname", refsname)
            sql_command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            myReader = sql_command.ExecuteReader()

            Dim item As clsConfigS7WriteConfig
            While myReader.Read()
                item = New clsConfigS7WriteConfig
                item.ID = Convert.ToInt32(myReader.Item("ID"))
                If Not IsDBNull(myReader.Item("REFSNAME")) Then item.refsName = myReader.Item("REFSNAME").ToString
                If Not IsDBNull(myReader.Item("REFDK")) Then item.refDKsName = myReader.Item("REFDK").ToString
                If Not IsDBNull(myReader.Item("DBNUMBER")) Then item.DBNumber = Convert.ToInt32(myReader.Item("DBNUMBER").ToString)
                If Not IsDBNull(myReader.Item("MPOSITION")) Then item.Position = Convert.ToInt32(myReader.Item("MPOSITION").ToString)
                If Not IsDBNull(myReader.Item("BITPOSITION")) Then item.BitPosition = Convert.ToInt32(myReader.Item("BITPOSITION").ToString)
                ' The stored integer is cast straight to the S7Types enum. A number with no
                ' matching member still produces an enum value.
                If Not IsDBNull(myReader.Item("TYP")) Then item.Typ = CType(Convert.ToInt32(myReader.Item("TYP").ToString), S7Types)
                If Not IsDBNull(myReader.Item("ISTAKTIV")) Then item.istAktiv = Convert.ToInt32(myReader.Item("ISTAKTIV").ToString)
                ' Each entry gets a reference back to its base configuration, which keeps the
                ' loaded tree navigable upward.
                item.Parent = Parent
                tmplist.Add(item)
            End While
        Catch e As Exception
            LogError(e, True, False)
        Finally
            ReleaseSQLObjects(sql_command.Connection, sql_command, myReader)
        End Try

        Return tmplist

    End Function

    ''' <summary>
    ''' Loads the read blocks whose refsname equals the given name. For each block it also loads
    ''' that block's sub configs and sets its Parent. On error, the blocks loaded so far are
    ''' returned.
    ''' </summary>
    Public Overrides Function LoadS7ReadBase(refsname As String, ByRef Parent As clsConfigS7Base) As ObservableCollection(Of clsConfigS7ReadMainConfig)
        Dim tmplist As ObservableCollection(Of clsConfigS7ReadMainConfig) = New ObservableCollection(Of clsConfigS7ReadMainConfig)
        Dim sql_command As New SqlCommand
        Dim myReader As SqlDataReader = Nothing

        Try
            sql_command.CommandText = "SELECT * FROM TS7ReadBase where refsname=@refsname"
            sql_command.Parameters.AddWithValue("@refsname", refsname)
            sql_command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            myReader = sql_command.ExecuteReader()

            Dim item As clsConfigS7ReadMainConfig
            While myReader.Read()
                item = New clsConfigS7ReadMainConfig
                item.ID = Convert.ToInt32(myReader.Item("ID"))
                If Not IsDBNull(myReader.Item("REFSNAME")) Then item.refsName = myReader.Item("REFSNAME").ToString
                If Not IsDBNull(myReader.Item("DBNUMBER")) Then item.DBNumber = Convert.ToInt32(myReader.Item("DBNUMBER").ToString)
                If Not IsDBNull(myReader.Item("BUFFERSIZE")) Then item.BufferSize = Convert.ToInt32(myReader.Item("BUFFERSIZE").ToString)
                If Not IsDBNull(myReader.Item("ISTAKTIV")) Then item.istAktiv = Convert.ToInt32(myReader.Item("ISTAKTIV").ToString)
                ' Sub configs are looked up by both the block's refsName and its DBNumber. A block
                ' whose DBNUMBER is null therefore uses the default DBNumber for this lookup.
                item.ReadSubConfigs = LoadS7ReadConfig(item.refsName, item.DBNumber, item)
                item.Parent = Parent
                tmplist.Add(item)
            End While
        Catch e As Exception
            LogError(e, True, False)
        Finally
            ReleaseSQLObjects(sql_command.Connection, sql_command, myReader)
        End Try

        Return tmplist

    End Function

End Class
