' Persists rules (TRegel) with their detail rows (TRegelDetail) and result rows (TRegelErg) in the
' Firebird configuration database, deletes rules, and loads S7 connection settings with their
' write configurations. Every public method opens its own connection via GetNewFBConnection, runs
' parameterised SQL, logs exceptions through LogError, and passes its objects to ReleaseFBObjects
' in Finally. On an exception the writers return -1 and the loaders return what they had read so
' far. schreibeRegel is keyed on ID: it inserts a new rule and then its children, or it updates
' the rule and lets HandleRegelDetails and HandleRegelErg rewrite the children and prune stored
' rows no longer listed. schreibeRegelBySName instead tries an UPDATE and falls back to INSERT,
' then writes its children through the update-or-insert methods.
Imports SIMON
Imports SiMon_Classes
Imports FirebirdSql.Data.FirebirdClient
Imports System.Collections.ObjectModel
Imports SiMon_Classes.PortingFromFramework

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Chooses INSERT or UPDATE from the item's ID and returns the row ID. For ID &lt;= 0 the
    ''' RETURNING clause yields the generated ID through ExecuteScalar, so if the database assigns
    ''' 42, then 42 is returned. For ID &gt; 0 the passed ID is returned even when no row matched.
    ''' -1 signals a logged exception, which schreibeRegel and HandleRegelErg detect by testing for
    ''' &lt;= 0.
    ''' </summary>
    Public Overrides Function schreibeRegelErg(ByVal Regel As clsRegelErg) As Long
        Dim Result As Long = 0
        Dim sql_command As New FbCommand
        Try
            sql_command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            If Regel.ID <= 0 Then
                sql_command.CommandText =
                    "INSERT INTO TRegelErg (refsName,ErgTyp,ErgValue,RegTyp,TargetDataKonfig,Pos) VALUES " &
                    "(@refsName,@ErgTyp,@ErgValue,@RegTyp,@TargetDataKonfig,@Pos) returning ID"
            Else
                sql_command.CommandText =
                    "UPDATE TRegelErg " &
                    "Set refsName=@refsName," &
                    "ErgTyp=@ErgTyp," &
                    "ErgValue=@ErgValue," &
                    "RegTyp=@RegTyp," &
                    "TargetDataKonfig=@TargetDataKonfig," &
                    "Pos=@Pos " &
                    "where ID=@ID"
            End If

            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@refsName", Regel.refsName)
            sql_command.Parameters.AddWithValue("@ErgTyp", Regel.ErgTyp)
            sql_command.Parameters.AddWithValue("@ErgValue", Regel.ErgValue)
            sql_command.Parameters.AddWithValue("@RegTyp", Regel.RegTyp)
            sql_command.Parameters.AddWithValue("@TargetDataKonfig", Regel.TargetDataKonfig)
            sql_command.Parameters.AddWithValue("@Pos", Regel.Pos)
            sql_command.Parameters.AddWithValue("@ID", Regel.ID)

            ' This must branch the same way as the CommandText choice above, since only the INSERT
            ' produces a scalar.
            If Regel.ID <= 0 Then
                Result = Convert.ToInt64(sql_command.ExecuteScalar())
            Else
                sql_command.ExecuteNonQuery()
                Result = Regel.ID
            End If

        Catch ex As Exception
            Result = -1
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(sql_command.Connection, sql_command, Nothing)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Upserts without knowing whether the row exists: the UPDATE runs first, and 0 affected rows
    ''' (e.g. a new item matching no ID) triggers an INSERT with the same parameters that lets the
    ''' database assign the ID. Unlike schreibeRegelErg, it returns an affected-row count rather
    ''' than the ID, and the item's ID property stays unchanged.
    ''' </summary>
    Public Overrides Function schreibeRegelErgTry(ByVal Regel As clsRegelErg) As Long
        Dim sql_command As New FbCommand
        Dim Result As Integer
        Try
            sql_command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            sql_command.CommandText =
                    "UPDATE TRegelErg " &
                    "Set refsName=@refsName," &
                    "ErgTyp=@ErgTyp," &
                    "ErgValue=@ErgValue," &
                    "RegTyp=@RegTyp," &
                    "TargetDataKonfig=@TargetDataKonfig," &
                    "Pos=@Pos " &
                    "where ID=@ID"

            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@refsName", Regel.refsName)
            sql_command.Parameters.AddWithValue("@ErgTyp", Regel.ErgTyp)
            sql_command.Parameters.AddWithValue("@ErgValue", Regel.ErgValue)
            sql_command.Parameters.AddWithValue("@RegTyp", Regel.RegTyp)
            sql_command.Parameters.AddWithValue("@TargetDataKonfig", Regel.TargetDataKonfig)
            sql_command.Parameters.AddWithValue("@Pos", Regel.Pos)
            sql_command.Parameters.AddWithValue("@ID", Regel.ID)

            Result = sql_command.ExecuteNonQuery()

            If Result = 0 Then
                sql_command.CommandText =
                    "INSERT INTO TRegelErg (refsName,ErgTyp,ErgValue,RegTyp,TargetDataKonfig,Pos) VALUES " &
                    "(@refsName,@ErgTyp,@ErgValue,@RegTyp,@TargetDataKonfig,@Pos)"
                Result = sql_command.ExecuteNonQuery()
            End If
            Return Result

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(sql_command.Connection, sql_command, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Uses the same update-then-insert pattern for a detail row: the UPDATE matches on ID, and
    ''' refsName is only written as a value. It returns the affected-row count of the last statement
    ''' run, or -1 after a logged exception.
    ''' </summary>
    Public Overrides Function schreibeRegelDetailBySName(ByVal Regel As clsRegelDetail) As Long
        Dim sql_command As New FbCommand
        Dim Result As Integer
        Try
            sql_command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            sql_command.CommandText =
                    "UPDATE TRegelDetail " &
                    "Set refsName=@refsName," &
                    "Operator=@Operator," &
                    "refdatakonfig=@refdatakonfig," &
                    "ctyp=@ctyp," &
                    "cvalue=@cvalue " &
                    "where ID=@ID"

            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@refsName", Regel.refsName)
            sql_command.Parameters.AddWithValue("@Operator", Regel.COperator)
            sql_command.Parameters.AddWithValue("@refdatakonfig", Regel.refDataKonfig)

            sql_command.Parameters.AddWithValue("@ctyp", Regel.CTyp)
            sql_command.Parameters.AddWithValue("@cvalue", Regel.CValue)
            sql_command.Parameters.AddWithValue("@ID", Regel.ID)

            Result = sql_command.ExecuteNonQuery()

            If Result = 0 Then
                sql_command.CommandText =
                   "INSERT INTO TRegelDetail (refsName,Operator,refdatakonfig,ctyp,cvalue) VALUES " &
                   "(@refsName,@Operator,@refdatakonfig,@ctyp,@cvalue)"
                Result = sql_command.ExecuteNonQuery()
            End If
            Return Result

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(sql_command.Connection, sql_command, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Returns the number of TRegel rows deleted for the name, or -1 after a logged exception.
    ''' </summary>
    Public Overrides Function LoescheRegel(sName As String) As Integer
        Dim sql_command As New FbCommand

        Try
            ' Detail and result rows go first, each through its own call. Their return values are
            ' ignored, so the rule row is still deleted unless one of them throws.
            LoescheRegelDetail(sName)
            LoescheRegelErg(sName)

            sql_command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@sName", sName)
            sql_command.CommandText = "DELETE FROM TREGEL WHERE sName=@sName"
            Return sql_command.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(sql_command.Connection, sql_command, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Upserts a rule by sName, then writes every detail and result through the ID-keyed
    ''' update-or-insert methods, ignoring their results. Each child's refsName is used as already
    ''' set. It returns 1 once all statements ran without exception.
    ''' </summary>
    Public Overrides Function schreibeRegelBySName(Regel As clsRegel) As Integer
        Dim sql_command As New FbCommand
        Dim lresult As Integer
        Try
            sql_command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            sql_command.CommandText =
                "UPDATE TRegel " &
                "SET BOperator=@BOperator," &
                "TTargetDataKonfig=@TTargetDataKonfig," &
                "TTyp=@TTyp," &
                "TValue=@TValue," &
                "FTargetDataKonfig=@FTargetDataKonfig," &
                "FTyp=@FTyp," &
                "FValue=@FValue," &
                "IstAktiv=@IstAktiv," &
                "TriggerAlways=@TriggerAlways where " &
                "sName=@sName"

            ' Parameters are matched by name, so their order here need not follow the SQL text.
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

            lresult = sql_command.ExecuteNonQuery()

            ' The INSERT reuses the UPDATE's parameter set, so both statements write identical
            ' values.
            If lresult = 0 Then
                sql_command.CommandText = "INSERT INTO TRegel (sName,BOperator,TTargetDataKonfig,TTyp,TValue," &
                    "FTargetDataKonfig,FTyp,FValue,IstAktiv,TriggerAlways) VALUES (@sName,@BOperator,@TTargetDataKonfig,@TTyp,@TValue,@FTargetDataKonfig,@FTyp,@FValue,@IstAktiv,@TriggerAlways)"
                sql_command.ExecuteNonQuery()
            End If

            For Each atRegelDetail In Regel.RegelDetails
                schreibeRegelDetailBySName(atRegelDetail)
            Next

            For Each atRegelErg In Regel.RegelErg
                schreibeRegelErgTry(atRegelErg)
            Next

            Return 1

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(sql_command.Connection, sql_command, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' A new rule (ID &lt;= 0) is inserted and receives its generated ID, then each detail and
    ''' result is inserted; the method returns -1 at the first child whose write yields an ID &lt;=
    ''' 0. An existing rule is updated by sName and its child lists are synchronised. It returns 1
    ''' on success.
    ''' </summary>
    Public Overrides Function schreibeRegel(Regel As clsRegel) As Integer
        Dim sql_command As New FbCommand
        Try
            sql_command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            If Regel.ID <= 0 Then
                ' A leading '!' asks for a matching boolean DataKonfig. "!Pump" becomes "Pump",
                ' and a DataKonfig with sName and bez "Pump", type _Bool and no history is
                ' upserted before the rule is stored under the stripped name.
                If Regel.sName.StartsWith("!"c) Then
                    Regel.sName = Regel.sName.Remove(0, 1)
                    WriteDataKonfigs(GetDKWriteInput(enumDKWriteType.upsertWithoutLastValues),
                                     (New clsDataKonfig With {.sName = Regel.sName,
                                                              .bez = Regel.sName.Replace("!", ""),
                                                              .valuetyp = clsDataKonfig.DataKonfigTyp._Bool,
                                                              .history = clsDataKonfig.enumHistory.NoHistory}).ToList())
                End If

                sql_command.CommandText = "INSERT INTO TRegel (sName,BOperator,TTargetDataKonfig,TTyp,TValue," &
                    "FTargetDataKonfig,FTyp,FValue,IstAktiv,TriggerAlways) VALUES (@sName,@BOperator,@TTargetDataKonfig,@TTyp,@TValue,@FTargetDataKonfig,@FTyp,@FValue,@IstAktiv,@TriggerAlways) returning ID"
            Else
                sql_command.CommandText =
                "UPDATE TRegel " &
                "SET BOperator=@BOperator," &
                "TTargetDataKonfig=@TTargetDataKonfig," &
                "TTyp=@TTyp," &
                "TValue=@TValue," &
                "FTargetDataKonfig=@FTargetDataKonfig," &
                "FTyp=@FTyp," &
                "FValue=@FValue," &
                "IstAktiv=@IstAktiv," &
                "TriggerAlways=@TriggerAlways where " &
                "sName=@sName"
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

            ' Children are written only after the rule row exists. Each child gets the rule's
            ' sName as refsName, because that name links the tables.
            If Regel.ID <= 0 Then
                Regel.ID = Convert.ToInt64(sql_command.ExecuteScalar())
                For Each atRegelDetail In Regel.RegelDetails
                    atRegelDetail.refsName = Regel.sName
                    atRegelDetail.ID = schreibeRegelDetail(atRegelDetail)
                    If atRegelDetail.ID <= 0 Then Return -1
                Next
                For Each atRegelErg In Regel.RegelErg
                    atRegelErg.refsName = Regel.sName
                    atRegelErg.ID = schreibeRegelErg(atRegelErg)
                    If atRegelErg.ID <= 0 Then Return -1
                Next
            Else
                ' The rule UPDATE must run before the helpers, because they clear this command's
                ' parameters, replace its CommandText and reuse its connection for their DELETE
                ' statements.
                sql_command.ExecuteNonQuery()

                ' An empty list runs the cleanup with no exclusions, so existing detail and result
                ' rows for this rule are removed when the rule now has none.
                HandleRegelDetails(sql_command, Regel)
                HandleRegelErg(sql_command, Regel)
            End If

            Return 1

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(sql_command.Connection, sql_command, Nothing)
        End Try
    End Function

    Private Sub HandleRegelDetails(sql_command As FbCommand, regel As clsRegel)
        Dim sb As New System.Text.StringBuilder

        ' The item writes use their own commands, so parameters collected here feed only the final
        ' DELETE.
        sql_command.Parameters.Clear()
        sql_command.Parameters.AddWithValue("@refsName", regel.sName)

        For Each atRegelDetail In regel.RegelDetails
            atRegelDetail.refsName = regel.sName
            ' A failed write throws before the delete below, so the item keeps its former ID and
            ' no stored row is removed.
            Dim newID As Long = schreibeRegelDetail(atRegelDetail)
            ' Throwing lets schreibeRegel's Catch log the error and return -1.
            If newID <= 0 Then Throw New InvalidOperationException("RegelDetail konnte nicht geschrieben werden.")
            atRegelDetail.ID = newID
            If atRegelDetail.ID > 0 Then
                ' The list position gives each exclusion its own parameter name.
                Dim idx As Integer = regel.RegelDetails.IndexOf(atRegelDetail)
                sb.Append(" AND ID!=@ID").Append(idx)
                sql_command.Parameters.AddWithValue("@ID" & idx, atRegelDetail.ID)
            End If
        Next

        Dim sbTemp As String = sb.ToString()
        sql_command.CommandText = "DELETE FROM TRegelDetail WHERE refsName=@refsName" & sbTemp
        sql_command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Does the same write-then-prune for result rows: each result is saved via schreibeRegelErg
    ''' and its ID is excluded. Every other TRegelErg row with the rule's name is then deleted.
    ''' </summary>
    Private Sub HandleRegelErg(sql_command As FbCommand, regel As clsRegel)
        Dim sb As New System.Text.StringBuilder

        sql_command.Parameters.Clear()
        sql_command.Parameters.AddWithValue("@refsName", regel.sName)

        For Each atRegelErg In regel.RegelErg
            atRegelErg.refsName = regel.sName
            Dim newID As Long = schreibeRegelErg(atRegelErg)
            If newID <= 0 Then Throw New InvalidOperationException("RegelErg konnte nicht geschrieben werden.")
            atRegelErg.ID = newID
            If atRegelErg.ID > 0 Then
                Dim idx As Integer = regel.RegelErg.IndexOf(atRegelErg)
                sb.Append(" AND ID!=@ID").Append(idx)
                sql_command.Parameters.AddWithValue("@ID" & idx, atRegelErg.ID)
            End If
        Next

        Dim sbTemp As String = sb.ToString()
        sql_command.CommandText = "DELETE FROM TRegelErg WHERE refsName=@refsName" & sbTemp
        sql_command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Reads all TS7Base rows and attaches write and read configurations looked up by each row's
    ''' sName. NULL columns keep the property defaults, while ID is read without a NULL check. The
    ''' nested loads run while this reader is still open and use their own connections. An empty
    ''' result can mean either no rows or an early logged failure.
    ''' </summary>
    Public Overrides Function LoadS7() As ObservableCollection(Of clsConfigS7Base)
        Dim myList As New ObservableCollection(Of clsConfigS7Base)
        Dim sql_command As New FbCommand
        Dim sql_reader As FbDataReader = Nothing

        Try
            sql_command.CommandText = "SELECT * FROM TS7Base"

            sql_command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            sql_reader = sql_command.ExecuteReader

            While sql_reader.Read
                Dim atDataRegelDetail As New clsConfigS7Base
                With atDataRegelDetail
                    .ID = Convert.ToInt32(sql_reader("ID"))
                    If Not IsDBNull(sql_reader("SNAME")) Then .sName = sql_reader("SNAME").ToString
                    If Not IsDBNull(sql_reader("IP")) Then .IP = sql_reader("IP").ToString
                    If Not IsDBNull(sql_reader("RACK")) Then .Rack = Convert.ToInt32(sql_reader("RACK").ToString)
                    If Not IsDBNull(sql_reader("SLOT")) Then .Slot = Convert.ToInt32(sql_reader("SLOT").ToString)
                    If Not IsDBNull(sql_reader("READINTERVAL")) Then .ReadInterval = Convert.ToInt32(sql_reader("READINTERVAL").ToString)
                    If Not IsDBNull(sql_reader("ISTAKTIV")) Then .istAktiv = Convert.ToInt32(sql_reader("ISTAKTIV").ToString)

                    ' The object is passed as parent so its children can refer back to it. If
                    ' SNAME was NULL, the lookup uses sName's default value.
                    .WriteConfigs = LoadS7WriteConfig(.sName, atDataRegelDetail)
                    .ReadConfigs = LoadS7ReadBase(.sName, atDataRegelDetail)

                End With
                myList.Add(atDataRegelDetail)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(sql_command.Connection, sql_command, sql_reader)
        End Try

        Return myList
    End Function

    ''' <summary>
    ''' Returns the write configurations whose refsname matches, each linked to Parent. The
    ''' MPOSITION column maps to Position, and the numeric TYP is cast to S7Types, so a stored 3
    ''' becomes the member with value 3. After a logged exception the rows read so far are returned.
    ''' </summary>
    Public Overrides Function LoadS7WriteConfig(refsname As String, ByRef Parent As clsConfigS7Base) As ObservableCollection(Of clsConfigS7WriteConfig)
        Dim myList As New ObservableCollection(Of clsConfigS7WriteConfig)
        Dim sql_command As New FbCommand
        Dim sql_reader As FbDataReader = Nothing

        Try
            sql_command.CommandText = "SELECT * FROM TS7WriteConfigs where refsname=@refsname"
            sql_command.Parameters.AddWithValue("@refsname", refsname)
            sql_command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            sql_reader = sql_command.ExecuteReader

            While sql_reader.Read
                Dim atDataRegelDetail As New clsConfigS7WriteConfig
                With atDataRegelDetail
                    .ID = Convert.ToInt32(sql_reader("ID"))
                    If Not IsDBNull(sql_reader("REFSNAME")) Then .refsName = sql_reader("REFSNAME").ToString
                    If Not IsDBNull(sql_reader("REFDK")) Then .refDKsName = sql_reader("REFDK").ToString
                    If Not IsDBNull(sql_reader("DBNUMBER")) Then .DBNumber = Convert.ToInt32(sql_reader("DBNUMBER").ToString)
                    If Not IsDBNull(sql_reader("MPOSITION")) Then .Position = Convert.ToInt32(sql_reader("MPOSITION").ToString)
                    If Not IsDBNull(sql_reader("BITPOSITION")) Then .BitPosition = Convert.ToInt32(sql_reader("BITPOSITION").ToString)
                    If Not IsDBNull(sql_reader("TYP")) Then .Typ = CType(Convert.ToInt32(sql_reader("TYP").ToString), S7Types)
                    If Not IsDBNull(sql_reader("ISTAKTIV")) Then .istAktiv = Convert.ToInt32(sql_reader("ISTAKTIV").ToString)
                    ' All entries share the one parent object passed in, which LoadS7 supplies as
                    ' the base it is filling.
                    .Parent = Parent
                End With
                myList.Add(atDataRegelDetail)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(sql_command.Connection, sql_command, sql_reader)
        End Try

        Return myList
    End Function
End Class
