' Stores and loads OPC client settings and rule definitions in a Firebird database, as part of a
' partial class built on SQLDBHandlingBase. Each method gets its own connection from
' GetNewFBConnection, runs parameterised SQL, and releases its objects in a Finally block. Errors
' are passed to LogError, and the method then returns -1, Nothing, or the rows read so far. OPC
' address rows point to their client through REFSNAME = SNAME, and rule detail and result rows
' point to their rule through refsName = sName. LoadRegeln reads the rules and, when asked, fills
' each rule by calling LoadRegelnDetail and LoadRegelnErg.
Imports System.Collections
Imports FirebirdSql.Data.FirebirdClient
Imports SiMon_Classes
Imports GarroDor.DB

Partial Public Class SQLDBHandlingFirebird
    Inherits SIMON.SQLDBHandlingBase

#Region "OPC Client-Config"
    ''' <summary>
    ''' Returns the write-address rows of one OPC client (refsname = client SNAME). Each item gets
    ''' its DK object from _newDataConfigCache, looked up by DKName. No matching rows give an empty
    ''' collection, but any exception gives Nothing, so callers must handle both.
    ''' </summary>
    Public Overrides Function readConfigOPCClientWriteAdd(ByVal refsname As String) As ObjectModel.ObservableCollection(Of clsConfigOPCClientItem)
        Dim DbReader As FbDataReader = Nothing
        Dim arr As ObjectModel.ObservableCollection(Of clsConfigOPCClientItem) = New ObjectModel.ObservableCollection(Of clsConfigOPCClientItem)

        Dim DbCommand As New FbCommand
        Try
            DbCommand.CommandText = "SELECT * FROM TConfigOPCClientWriteAdd WHERE refsname = @sname"
            DbCommand.Connection = GetNewFBConnection

            DbCommand.Parameters.Clear()
            DbCommand.Parameters.AddWithValue("@sname", refsname)

            DbReader = DbCommand.ExecuteReader()

            While DbReader.Read
                Dim act As New clsConfigOPCClientItem

                ' A NULL column is skipped, so the property keeps the default value set by the
                ' clsConfigOPCClientItem constructor.
                If Not IsDBNull(DbReader("refsname")) Then act.RefSName = DbReader("refsname").ToString()
                If Not IsDBNull(DbReader("dk")) Then act.DKName = DbReader("dk").ToString()
                If Not IsDBNull(DbReader("nodeid")) Then act.NodeID = DbReader("nodeid").ToString()
                ' CInt throws if faktor can't be converted to Integer; the Catch then discards the
                ' whole list and returns Nothing.
                If Not IsDBNull(DbReader("faktor")) Then act.Faktor = CInt(DbReader("faktor"))

                ' act.DK is passed ByRef through TryGetValue. Under the usual TryGetValue
                ' contract, a missing name writes back the default value, so DK ends up Nothing
                ' and is not left stale.
                _newDataConfigCache.TryGetValue(act.DKName, act.DK)

                arr.Add(act)
            End While

            Return arr
        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ' Runs on both the normal Return and the error Return, so the connection, command and
            ' reader are freed in every case.
            ReleaseFBObjects(DbCommand.Connection, DbCommand, DbReader)
        End Try
    End Function

    ''' <summary>
    ''' Saves a client and all its addresses with Firebird UPDATE OR INSERT, one statement per row,
    ''' all on one command and connection. It returns the sum of affected rows; for example, a
    ''' client with 2 read and 3 write addresses gives 1 + 2 + 3 = 6 when each statement touches one
    ''' row. Any exception returns -1, even if earlier statements already ran.
    ''' </summary>
    Public Overrides Function writeConfigOPCClient(ByVal opcClient As clsConfigOPCClient) As Integer
        Dim DbCommand As New FbCommand
        Dim LoopCount As Integer = 0
        Try
            DbCommand.Connection = GetNewFBConnection()

            ' MATCHING (SNAME) makes SNAME the lookup key: an existing row with that SNAME is
            ' updated, otherwise a new row is inserted.
            DbCommand.CommandText = "UPDATE OR INSERT INTO TCONFIGOPCCLIENT(ID, SNAME, BEZ, ENDPOINT, ACTIVE, INTERVAL) VALUES (@id, @sname, @bez, @endpoint, @active, @interval) MATCHING (SNAME)"

            DbCommand.Parameters.Clear()
            DbCommand.Parameters.Add("@id", 0)
            DbCommand.Parameters.Add("@sname", opcClient.SName)
            DbCommand.Parameters.Add("@bez", opcClient.Bez)
            DbCommand.Parameters.Add("@endpoint", opcClient.EndPoint)
            DbCommand.Parameters.Add("@active", opcClient.Aktiv)
            DbCommand.Parameters.Add("@interval", opcClient.Interval)

            ' ExecuteNonQuery is called without parentheses; VB still invokes it and adds the
            ' affected-row count.
            LoopCount += DbCommand.ExecuteNonQuery

            ' The command text is set once before the loop. Inside the loop the parameters are
            ' cleared and re-added, so each address runs with only its own values. A row is
            ' identified by the pair (REFSNAME, DK), and TEILER is always written as 1.
            DbCommand.CommandText = "UPDATE OR INSERT INTO TCONFIGOPCCLIENTREADADD(ID, REFSNAME, DK, NODEID, TEILER, FAKTOR) VALUES(@id, @refsname, @dk, @nodeid, @teiler, @faktor) MATCHING(REFSNAME, DK)"
            For Each ra As clsConfigOPCClientItem In opcClient.ReadAddrs
                DbCommand.Parameters.Clear()
                DbCommand.Parameters.Add("@id", 0)
                DbCommand.Parameters.Add("@refsname", ra.RefSName)
                DbCommand.Parameters.Add("@dk", ra.DKName)
                DbCommand.Parameters.Add("@nodeid", ra.NodeID)
                DbCommand.Parameters.Add("@teiler", 1)
                DbCommand.Parameters.Add("@faktor", ra.Faktor)

                LoopCount += DbCommand.ExecuteNonQuery
            Next ra

            ' Only addresses in the collections are written. Rows saved earlier under a DK that is
            ' no longer in the collection stay in the table, because this method deletes nothing.
            DbCommand.CommandText = "UPDATE OR INSERT INTO TCONFIGOPCCLIENTWRITEADD(ID, REFSNAME, DK, NODEID, TEILER, FAKTOR) VALUES(@id, @refsname, @dk, @nodeid, @teiler, @faktor) MATCHING(REFSNAME, DK)"
            For Each wa As clsConfigOPCClientItem In opcClient.WriteAddrs

                DbCommand.Parameters.Clear()
                DbCommand.Parameters.Add("@id", 0)
                DbCommand.Parameters.Add("@refsname", wa.RefSName)
                DbCommand.Parameters.Add("@dk", wa.DKName)
                DbCommand.Parameters.Add("@nodeid", wa.NodeID)
                DbCommand.Parameters.Add("@teiler", 1)
                DbCommand.Parameters.Add("@faktor", wa.Faktor)

                LoopCount += DbCommand.ExecuteNonQuery

            Next wa

            Return LoopCount
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(DbCommand.Connection, DbCommand)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a client by SNAME, then its read and write addresses. It returns the total of
    ''' deleted rows, or -1 on error. If no client row matched, it returns 0 at once and the address
    ''' tables are not touched.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigOPCCLient(ByVal opcClient As clsConfigOPCClient) As Integer
        Dim DbCommand As New FbCommand
        Dim LoopCount As Integer = 0
        Try
            DbCommand.CommandText = "DELETE FROM TCONFIGOPCCLIENT WHERE SNAME = @sname"
            DbCommand.Connection = GetNewFBConnection
            Dim result As Integer
            DbCommand.Parameters.Clear()
            DbCommand.Parameters.AddWithValue("@sname", opcClient.SName)
            result = DbCommand.ExecuteNonQuery
            If result = 0 Then Return 0
            LoopCount += result

            ' The address table is only purged when the passed object holds read addresses. Rows
            ' in the database are not checked when the in-memory list is empty.
            If opcClient.ReadAddrs.Count > 0 Then

                DbCommand.CommandText = "DELETE FROM TCONFIGOPCCLIENTREADADD WHERE REFSNAME = @refsname"
                DbCommand.Parameters.Clear()
                DbCommand.Parameters.AddWithValue("@refsname", opcClient.SName)
                result = DbCommand.ExecuteNonQuery
                ' Finding no address rows is only logged as a warning; the client row is already
                ' deleted and the method keeps going.
                If result = 0 Then LogInfo($"WARNING: There were no read-addresses found to delete while deleting OPC-Client: {opcClient.SName}.", True, False)
                LoopCount += result
            End If
            If opcClient.WriteAddrs.Count > 0 Then

                DbCommand.CommandText = "DELETE FROM TCONFIGOPCCLIENTWRITEADD WHERE REFSNAME = @refsname"
                DbCommand.Parameters.Clear()
                DbCommand.Parameters.AddWithValue("@refsname", opcClient.SName)
                result = DbCommand.ExecuteNonQuery
                If result = 0 Then LogInfo($"WARNING: There were no write-addresses found to delete while deleting OPC-Client: {opcClient.SName}.", True, False)
                LoopCount += result
            End If
            Return LoopCount
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ' No reader was opened here, so Nothing is passed in its place.
            ReleaseDBObjects(DbCommand.Connection, DbCommand, Nothing)
        End Try
    End Function

#End Region

#Region "Regeln"

    ''' <summary>
    ''' Loads rule detail rows, all of them when refsName is empty, otherwise only that rule's. The
    ''' result is never Nothing: on an exception the rows read so far are returned, so a partial
    ''' list can look like a complete one.
    ''' </summary>
    Public Overrides Function LoadRegelnDetail(Optional refsName As String = "") As ObjectModel.ObservableCollection(Of clsRegelDetail)
        Dim arr As ObjectModel.ObservableCollection(Of clsRegelDetail) = New ObjectModel.ObservableCollection(Of clsRegelDetail)

        Dim DbCommand As New FbCommand
        Dim DbReader As FbDataReader = Nothing

        Try
            DbCommand.Parameters.Clear()
            If refsName = "" Then
                DbCommand.CommandText = "SELECT * FROM TRegelDetail ORDER BY refsName"
            Else
                DbCommand.CommandText = "SELECT * FROM TRegelDetail WHERE refsName=@refsName ORDER BY refsName"
                DbCommand.Parameters.AddWithValue("@refsName", refsName)
            End If
            DbCommand.Connection = GetNewFBConnection

            DbReader = DbCommand.ExecuteReader()

            While DbReader.Read()
                Dim neueRegelDetail As New clsRegelDetail

                ' ID has no NULL check; a NULL ID makes Convert.ToInt32 throw, and loading stops
                ' at that row.
                neueRegelDetail.ID = Convert.ToInt32(DbReader("ID"))
                If Not IsDBNull(DbReader("refsName")) Then neueRegelDetail.refsName = DbReader("refsName").ToString()
                If Not IsDBNull(DbReader("Operator")) Then neueRegelDetail.COperator = DbReader("Operator").ToString()
                If Not IsDBNull(DbReader("refDataKonfig")) Then neueRegelDetail.refDataKonfig = DbReader("refDataKonfig").ToString()
                ' DirectCast unboxes the column value straight to the enum. This works only when
                ' the value's runtime type matches the enum's underlying type; otherwise it throws
                ' and the load ends with the rows read so far.
                If Not IsDBNull(DbReader("CTyp")) Then neueRegelDetail.CTyp = DirectCast(DbReader("CTyp"), clsRegel.RegelCTyp)
                If Not IsDBNull(DbReader("CValue")) Then neueRegelDetail.CValue = DbReader("CValue").ToString()

                arr.Add(neueRegelDetail)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(DbCommand.Connection, DbCommand, DbReader)
        End Try

        Return arr
    End Function

    ''' <summary>
    ''' Loads rule result rows, all of them or those of one refsName. They are ordered by refsName,
    ''' then ErgTyp, then Pos, so each rule's results arrive grouped by type and in position order.
    ''' Like the detail loader, it returns a partial list on error.
    ''' </summary>
    Public Overrides Function LoadRegelnErg(Optional refsName As String = "") As System.Collections.ObjectModel.ObservableCollection(Of clsRegelErg)
        Dim arr As System.Collections.ObjectModel.ObservableCollection(Of clsRegelErg) = New ObjectModel.ObservableCollection(Of clsRegelErg)

        Dim DbCommand As New FbCommand
        Dim DbReader As FbDataReader = Nothing

        Try
            DbCommand.Parameters.Clear()
            If refsName = "" Then
                DbCommand.CommandText = "SELECT * FROM TRegelErg ORDER BY refsName, ErgTyp, Pos"
            Else
                DbCommand.CommandText = "SELECT * FROM TRegelErg WHERE refsName=@refsName ORDER BY refsName, ErgTyp, Pos"
                DbCommand.Parameters.AddWithValue("@refsName", refsName)
            End If
            DbCommand.Connection = GetNewFBConnection

            DbReader = DbCommand.ExecuteReader()

            While DbReader.Read()
                Dim neueRegelErg As New clsRegelErg

                neueRegelErg.ID = Convert.ToInt64(DbReader("ID"))
                If Not IsDBNull(DbReader("refsName")) Then neueRegelErg.refsName = DbReader("refsName").ToString()
                ' Convert.ToBoolean maps a numeric column to False for 0 and True for any other
                ' value.
                If Not IsDBNull(DbReader("ErgTyp")) Then neueRegelErg.ErgTyp = Convert.ToBoolean(DbReader("ErgTyp"))
                If Not IsDBNull(DbReader("ErgValue")) Then neueRegelErg.ErgValue = DbReader("ErgValue").ToString()
                If Not IsDBNull(DbReader("RegTyp")) Then neueRegelErg.RegTyp = DirectCast(DbReader("RegTyp"), clsRegel.RegelCTyp)
                If Not IsDBNull(DbReader("TargetDataKonfig")) Then neueRegelErg.TargetDataKonfig = DbReader("TargetDataKonfig").ToString()
                If Not IsDBNull(DbReader("Pos")) Then neueRegelErg.Pos = Convert.ToInt64(DbReader("Pos"))

                arr.Add(neueRegelErg)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(DbCommand.Connection, DbCommand, DbReader)
        End Try

        Return arr
    End Function

    ''' <summary>
    ''' Reads all rules ordered by sName. With WithDetail, each rule also gets its detail and result
    ''' lists. On error the rules read so far are returned, never Nothing.
    ''' </summary>
    Public Overrides Function LoadRegeln(Optional WithDetail As Boolean = True) As ObjectModel.ObservableCollection(Of clsRegel)
        Dim arrRegeln As New ObjectModel.ObservableCollection(Of clsRegel)

        Dim DbCommand As New FbCommand
        Dim DbReader As FbDataReader = Nothing

        Try
            DbCommand.CommandText = "SELECT * FROM TRegel ORDER BY sName"
            DbCommand.Parameters.Clear()
            DbCommand.Connection = GetNewFBConnection

            DbReader = DbCommand.ExecuteReader()

            While DbReader.Read()
                Dim neueRegel As New clsRegel

                neueRegel.ID = Convert.ToInt32(DbReader("ID"))
                If Not IsDBNull(DbReader("IstAktiv")) Then neueRegel.IstAktiv = Convert.ToInt64(DbReader("IstAktiv"))
                If Not IsDBNull(DbReader("sName")) Then neueRegel.sName = DbReader("sName").ToString()
                If Not IsDBNull(DbReader("BOperator")) Then neueRegel.BOperator = DbReader("BOperator").ToString()
                If Not IsDBNull(DbReader("TTargetDataKonfig")) Then neueRegel.TTargetDataKonfig = DbReader("TTargetDataKonfig").ToString()
                ' TTyp and FTyp are assigned the raw column object, so VB's implicit conversion to
                ' the property type applies.
                If Not IsDBNull(DbReader("TTyp")) Then neueRegel.TTyp = DbReader("TTyp")
                If Not IsDBNull(DbReader("TValue")) Then neueRegel.TValue = DbReader("TValue").ToString()
                If Not IsDBNull(DbReader("FTargetDataKonfig")) Then neueRegel.FTargetDataKonfig = DbReader("FTargetDataKonfig").ToString()
                If Not IsDBNull(DbReader("FTyp")) Then neueRegel.FTyp = DbReader("FTyp")
                If Not IsDBNull(DbReader("FValue")) Then neueRegel.FValue = DbReader("FValue").ToString()
                If Not IsDBNull(DbReader("TriggerAlways")) Then neueRegel.TriggerAlways = Convert.ToBoolean(DbReader("TriggerAlways"))

                ' Each rule starts two nested loads, and each opens its own connection while this
                ' reader is still open. For example, 10 rules use 1 + 2 × 10 = 21 connections. The
                ' nested loaders catch their own errors, so a failed detail load leaves a partial
                ' list and the outer loop continues.
                If WithDetail Then
                    neueRegel.RegelDetails = LoadRegelnDetail(neueRegel.sName)
                    neueRegel.RegelErg = LoadRegelnErg(neueRegel.sName)
                End If

                arrRegeln.Add(neueRegel)

            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(DbCommand.Connection, DbCommand, DbReader)
        End Try

        Return arrRegeln
    End Function

    ''' <summary>
    ''' Deletes one detail row by ID. It returns the number of deleted rows (0 if the ID is
    ''' unknown), or -1 on error.
    ''' </summary>
    Public Overrides Function LoescheRegelDetail(ByVal ID As Long) As Integer
        Dim DbCommand As New FbCommand
        Dim result As Integer

        Try

            DbCommand.Connection = GetNewFBConnection

            DbCommand.CommandText = "DELETE FROM TREGELDETAIL WHERE ID=@ID"
            DbCommand.Parameters.Clear()
            DbCommand.Parameters.AddWithValue("@ID", ID)
            result = DbCommand.ExecuteNonQuery
            Return result
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(DbCommand.Connection, DbCommand)
        End Try
    End Function

    ''' <summary>
    ''' String overload: deletes every detail row of the rule whose sName is given, and returns the
    ''' count or -1.
    ''' </summary>
    Public Overrides Function LoescheRegelDetail(ByVal sName As String) As Integer
        Dim DbCommand As New FbCommand
        Dim result As Integer

        Try

            DbCommand.Connection = GetNewFBConnection

            DbCommand.CommandText = "DELETE FROM TREGELDETAIL WHERE refsName=@sName"
            DbCommand.Parameters.Clear()
            DbCommand.Parameters.AddWithValue("@sName", sName)
            result = DbCommand.ExecuteNonQuery
            Return result
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(DbCommand.Connection, DbCommand)
        End Try
    End Function

    ''' <summary>
    ''' Deletes one result row by ID. It returns the number of deleted rows, or -1 on error.
    ''' </summary>
    Public Overrides Function LoescheRegelErg(ByVal ID As Long) As Integer
        Dim DbCommand As New FbCommand
        Dim result As Integer

        Try

            DbCommand.Connection = GetNewFBConnection

            DbCommand.CommandText = "DELETE FROM TREGELERG WHERE ID=@ID"
            DbCommand.Parameters.Clear()
            DbCommand.Parameters.AddWithValue("@ID", ID)
            result = DbCommand.ExecuteNonQuery
            Return result
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(DbCommand.Connection, DbCommand)
        End Try
    End Function

    ''' <summary>
    ''' String overload: deletes all result rows of one rule by refsName, and returns the count or
    ''' -1.
    ''' </summary>
    Public Overrides Function LoescheRegelErg(ByVal sName As String) As Integer
        Dim DbCommand As New FbCommand
        Dim result As Integer

        Try

            DbCommand.Connection = GetNewFBConnection

            DbCommand.CommandText = "DELETE FROM TREGELERG WHERE refsName=@sName"
            DbCommand.Parameters.Clear()
            DbCommand.Parameters.AddWithValue("@sName", sName)
            result = DbCommand.ExecuteNonQuery
            Return result
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(DbCommand.Connection, DbCommand)
        End Try
    End Function

    ''' <summary>
    ''' Inserts or updates one detail row and returns its ID. An ID of 0 or less means new: the
    ''' INSERT uses RETURNING ID, and ExecuteScalar reads the generated key. Otherwise it runs an
    ''' UPDATE and returns the ID that was passed in, even when no row matched.
    ''' </summary>
    Public Overrides Function schreibeRegelDetail(ByVal Regel As clsRegelDetail) As Int64
        Dim DbCommand As New FbCommand
        Dim dbResult As Int64 = 0
        Try
            DbCommand.Connection = GetNewFBConnection

            If Regel.ID <= 0 Then
                DbCommand.CommandText = "INSERT INTO TRegelDetail (refsName,Operator,refdatakonfig,ctyp,cvalue) VALUES (@refsName,@Operator,@refdatakonfig,@ctyp,@cvalue) returning ID"
            Else
                DbCommand.CommandText = "UPDATE TRegelDetail Set refsName=@refsName,Operator=@Operator,refdatakonfig=@refdatakonfig,ctyp=@ctyp,cvalue=@cvalue where ID=@ID"
            End If
            DbCommand.Parameters.Clear()
            DbCommand.Parameters.AddWithValue("@refsName", Regel.refsName)
            DbCommand.Parameters.AddWithValue("@Operator", Regel.COperator)
            DbCommand.Parameters.AddWithValue("@refdatakonfig", Regel.refDataKonfig)
            DbCommand.Parameters.AddWithValue("@ctyp", Regel.CTyp)
            DbCommand.Parameters.AddWithValue("@cvalue", Regel.CValue)
            ' @ID is bound in both branches, but only the UPDATE text refers to it.
            DbCommand.Parameters.AddWithValue("@ID", Regel.ID)

            If Regel.ID <= 0 Then
                ' For example, Regel.ID = 0 and the database generates 57, so 57 is returned. The
                ' caller must copy it back into Regel.ID, because this method doesn't set it.
                dbResult = Convert.ToInt64(DbCommand.ExecuteScalar())
            Else
                DbCommand.ExecuteNonQuery()
                dbResult = Regel.ID
            End If

        Catch ex As Exception
            ' -1 is the error marker; a valid ID is 1 or more.
            dbResult = -1
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(DbCommand.Connection, DbCommand)
        End Try
        Return dbResult
    End Function

#End Region

End Class
