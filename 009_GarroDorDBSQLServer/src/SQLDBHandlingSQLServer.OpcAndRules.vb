' Stores and loads OPC client settings and rules in the SQL Server configuration database. An OPC
' client is one TConfigOPCClient row plus read and write address rows that point back to it
' through refsname. A rule is one TRegel row plus TRegelDetail and TRegelErg rows keyed by the
' rule's sName. Every method opens its own Config connection with GetNewSqlConnection and releases
' it in its Finally block. Errors are logged instead of thrown, and each method signals failure in
' its own way: Nothing, -1, or a list holding only the rows read before the error.
Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization.Formatters
Imports System.Security.Cryptography
Imports CryptoLib
Imports SiMon.modMain
Imports SiMon_Classes
Imports GarroDor.DB
Imports SiMon_Classes.clsRegel

Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase

#Region "Datahandling"

    ''' <summary>
    ''' Builds one clsConfigOPCClientItem per write-address row of the given client; NULL columns
    ''' leave the item's property at its default, an empty result set gives an empty collection, and
    ''' any exception gives Nothing instead.
    ''' </summary>
    Public Overrides Function readConfigOPCClientWriteAdd(refsname As String) As ObservableCollection(Of clsConfigOPCClientItem)
        Dim SQLreader As SqlClient.SqlDataReader = Nothing
        Dim x_config_writeaddrs As New ObservableCollection(Of clsConfigOPCClientItem)
        Dim sqlcmd_getConfigWriteAdd As New SqlClient.SqlCommand

        Try

            sqlcmd_getConfigWriteAdd.CommandText = "SELECT * FROM TConfigOPCClientWriteAdd WHERE refsname = @sname"
            ' The connection is created per call and owned by this method; the Finally block hands
            ' it to ReleaseSQLObjects together with the command and the reader.
            sqlcmd_getConfigWriteAdd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            sqlcmd_getConfigWriteAdd.Parameters.Clear()
            sqlcmd_getConfigWriteAdd.Parameters.AddWithValue("@sname", refsname)

            SQLreader = sqlcmd_getConfigWriteAdd.ExecuteReader

            Do While SQLreader.Read()
                Dim x_data As New clsConfigOPCClientItem

                If IsDBNull(SQLreader.Item("refsname")) = False Then
                    x_data.RefSName = SQLreader.Item("refsname").ToString
                End If
                If IsDBNull(SQLreader.Item("dk")) = False Then
                    x_data.DKName = SQLreader.Item("dk").ToString
                End If
                If IsDBNull(SQLreader.Item("nodeid")) = False Then
                    x_data.NodeID = SQLreader.Item("nodeid").ToString
                End If
                If IsDBNull(SQLreader.Item("faktor")) = False Then
                    ' CInt throws on a value it cannot convert, which drops into the Catch, so the
                    ' rows already read are discarded and the caller gets Nothing.
                    x_data.Faktor = CInt(SQLreader.Item("faktor"))
                End If

                'DatenKonfig zuweisen
                Me._newDataConfigCache.TryGetValue(x_data.DKName, x_data.DK)

                ' The TryGetValue just above fills DK from _newDataConfigCache by DKName, so that
                ' cache must be loaded before this method is called; a DKName not in the cache
                ' leaves DK at its default.
                x_config_writeaddrs.Add(x_data)

            Loop

            Return x_config_writeaddrs

        Catch ex As Exception
            LogError(ex, True, False)
            ' Nothing, not an empty collection, is how callers can tell a failed read apart from a
            ' client that has no write addresses.
            Return Nothing
        Finally
            ReleaseSQLObjects(sqlcmd_getConfigWriteAdd.Connection, sqlcmd_getConfigWriteAdd, SQLreader)
        End Try

    End Function

    ''' <summary>
    ''' Saves a client and its addresses as upserts: each statement tries UPDATE first and falls
    ''' back to INSERT when no row matched. The return value is the sum of affected rows, e.g. a new
    ''' client with two read addresses and one write address gives 1 + 2 + 1 = 4. Any exception
    ''' gives -1.
    ''' </summary>
    Public Overrides Function writeConfigOPCClient(opcClient As clsConfigOPCClient) As Integer
        Dim sqlcmd_opcclient As New SqlClient.SqlCommand
        Dim x As Integer
        Dim allx As Integer = 0

        Try

            sqlcmd_opcclient.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            ' The row is matched on sname, so renaming a client cannot happen here; a changed
            ' SName simply inserts a second client row.
            sqlcmd_opcclient.CommandText = "UPDATE TConfigOPCClient SET sname=@sname, bez=@bez, endpoint=@endpoint, " &
                                    "active=@active, interval=@interval where sname=@sname"
            sqlcmd_opcclient.Parameters.Clear()
            sqlcmd_opcclient.Parameters.AddWithValue("@sname", opcClient.SName)
            sqlcmd_opcclient.Parameters.AddWithValue("@bez", opcClient.Bez)
            sqlcmd_opcclient.Parameters.AddWithValue("@endpoint", opcClient.EndPoint)
            sqlcmd_opcclient.Parameters.AddWithValue("@active", opcClient.Aktiv)
            sqlcmd_opcclient.Parameters.AddWithValue("@interval", opcClient.Interval)

            x = sqlcmd_opcclient.ExecuteNonQuery()
            ' Zero rows updated means no client with this sname exists yet; the INSERT reuses the
            ' same parameters, and x += makes x the insert count.
            If x = 0 Then
                sqlcmd_opcclient.CommandText = "INSERT INTO TConfigOPCClient ( sname, bez, endpoint, active, interval) " &
                                        "VALUES ( @sname, @bez, @endpoint, @active, @interval)"
                x += sqlcmd_opcclient.ExecuteNonQuery()
            End If
            allx += x

            ' Read addresses go to TConfigOPCClientReadAdd and are matched on the pair (refsname,
            ' dk), so one client can have only one read address per data configuration.
            For Each writeAdd As clsConfigOPCClientItem In opcClient.ReadAddrs
                sqlcmd_opcclient.CommandText = "UPDATE TConfigOPCClientReadAdd SET " &
                                        "refsname=@refsname, dk=@dk, nodeid=@nodeid, " &
                                        "teiler=@teiler, faktor=@faktor where refsname=@refsname and dk=@dk"
                ' Clearing is required because the parameter set differs from the client statement
                ' and from the previous iteration; adding the same names again would duplicate
                ' them.
                sqlcmd_opcclient.Parameters.Clear()
                sqlcmd_opcclient.Parameters.AddWithValue("@refsname", writeAdd.RefSName)
                sqlcmd_opcclient.Parameters.AddWithValue("@dk", writeAdd.DKName)
                sqlcmd_opcclient.Parameters.AddWithValue("@nodeid", writeAdd.NodeID)
                ' teiler is written as the constant 1 for every address, whatever the item holds.
                sqlcmd_opcclient.Parameters.AddWithValue("@teiler", 1)
                sqlcmd_opcclient.Parameters.AddWithValue("@faktor", writeAdd.Faktor)

                x = sqlcmd_opcclient.ExecuteNonQuery()
                ' No existing (refsname, dk) row, so the address is inserted with the same
                ' parameter values.
                If x = 0 Then
                    sqlcmd_opcclient.CommandText = "INSERT INTO TConfigOPCClientReadAdd " &
                                            "(refsname, dk, nodeid, teiler, faktor) VALUES (@refsname, @dk, @nodeid, @teiler, @faktor)"
                    x += sqlcmd_opcclient.ExecuteNonQuery()
                End If
                allx += x

            Next

            ' The same upsert as for read addresses, but against TConfigOPCClientWriteAdd using
            ' the items in WriteAddrs.
            For Each writeAdd As clsConfigOPCClientItem In opcClient.WriteAddrs
                sqlcmd_opcclient.CommandText = "UPDATE TConfigOPCClientWriteAdd SET " &
                                        "refsname=@refsname, dk=@dk, nodeid=@nodeid, " &
                                        "teiler=@teiler, faktor=@faktor where refsname=@refsname and dk=@dk"
                sqlcmd_opcclient.Parameters.Clear()
                sqlcmd_opcclient.Parameters.AddWithValue("@refsname", writeAdd.RefSName)
                sqlcmd_opcclient.Parameters.AddWithValue("@dk", writeAdd.DKName)
                sqlcmd_opcclient.Parameters.AddWithValue("@nodeid", writeAdd.NodeID)
                sqlcmd_opcclient.Parameters.AddWithValue("@teiler", 1)
                sqlcmd_opcclient.Parameters.AddWithValue("@faktor", writeAdd.Faktor)

                x = sqlcmd_opcclient.ExecuteNonQuery()
                If x = 0 Then
                    sqlcmd_opcclient.CommandText = "INSERT INTO TConfigOPCClientWriteAdd " &
                                            "(refsname, dk, nodeid, teiler, faktor) VALUES (@refsname, @dk, @nodeid, @teiler, @faktor)"
                    x += sqlcmd_opcclient.ExecuteNonQuery()
                End If
                allx += x

            Next

            ' The sum of all updated or inserted rows, with the client row counted first.
            Return allx

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(sqlcmd_opcclient.Connection, sqlcmd_opcclient, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Deletes a client row and then its address rows. When no client row matches, 0 is returned at
    ''' once and no address table is touched. Otherwise the result is the total rows deleted, e.g. 1
    ''' client + 3 read + 2 write = 6, or -1 on error.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigOPCCLient(opcClient As clsConfigOPCClient) As Integer
        Dim sqlcmd_opcclient As New SqlClient.SqlCommand
        Dim x As Integer
        Dim allx As Integer = 0

        Try

            sqlcmd_opcclient.CommandText = "DELETE FROM TCONFIGOPCCLIENT WHERE SNAME = @sname"
            sqlcmd_opcclient.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            sqlcmd_opcclient.Parameters.Clear()
            sqlcmd_opcclient.Parameters.AddWithValue("@sname", opcClient.SName)

            x = sqlcmd_opcclient.ExecuteNonQuery()

            ' An unknown sname ends the call here, so orphaned address rows for that name are
            ' never removed by this method.
            If x = 0 Then Return 0

            allx += x

            ' The choice rests on the in-memory list and not on the database: when ReadAddrs is
            ' empty, any read-address rows still stored for this client are left in place.
            If Not opcClient.ReadAddrs.Count = 0 Then
                sqlcmd_opcclient.CommandText = "DELETE FROM TCONFIGOPCCLIENTREADADD WHERE REFSNAME = @refsname"
                sqlcmd_opcclient.Parameters.Clear()
                sqlcmd_opcclient.Parameters.AddWithValue("@refsname", opcClient.SName)

                x = sqlcmd_opcclient.ExecuteNonQuery()

                ' Finding nothing to delete is only logged as a warning; the call still counts as
                ' a success.
                If x = 0 Then LogInfo($"WARNING: There were no read-addresses found to delete while deleting OPC-Client: {opcClient.SName}.", True, False)

                allx += x
            End If

            If Not opcClient.WriteAddrs.Count = 0 Then
                sqlcmd_opcclient.CommandText = "DELETE FROM TCONFIGOPCCLIENTWRITEADD WHERE REFSNAME = @refsname"
                sqlcmd_opcclient.Parameters.Clear()
                sqlcmd_opcclient.Parameters.AddWithValue("@refsname", opcClient.SName)

                x = sqlcmd_opcclient.ExecuteNonQuery()

                If x = 0 Then LogInfo($"WARNING: There were no write-addresses found to delete while deleting OPC-Client: {opcClient.SName}.", True, False)

                allx += x
            End If

            ' The total of deleted client, read-address and write-address rows.
            Return allx

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(sqlcmd_opcclient.Connection, sqlcmd_opcclient, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Loads rule details, either all of them or only those of one rule. An exception is logged and
    ''' the rows read up to that point are still returned, so the result is never Nothing and may be
    ''' partial.
    ''' </summary>
    Public Overrides Function LoadRegelnDetail(Optional refsName As String = "") As ObservableCollection(Of clsRegelDetail)

        Dim x_returnliste As New ObservableCollection(Of clsRegelDetail)
        Dim sqlcmd_read_RegelDetail As New SqlClient.SqlCommand
        Dim SQLreader As SqlClient.SqlDataReader = Nothing

        Try
            sqlcmd_read_RegelDetail.Parameters.Clear()

            ' An empty refsName selects every detail row; because VB's string = treats Nothing
            ' like "", passing Nothing does the same.
            If refsName = "" Then
                sqlcmd_read_RegelDetail.CommandText = "SELECT * FROM TRegelDetail ORDER BY refsName"
            Else
                sqlcmd_read_RegelDetail.CommandText = "SELECT * FROM TRegelDetail WHERE refsName=@refsName ORDER BY refsName"
                sqlcmd_read_RegelDetail.Parameters.AddWithValue("@refsName", refsName)
            End If

            sqlcmd_read_RegelDetail.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            SQLreader = sqlcmd_read_RegelDetail.ExecuteReader

            Do While SQLreader.Read()
                Dim x_data As New clsRegelDetail

                ' ID is read without a NULL check; a NULL ID makes Convert.ToInt32 throw, which
                ' stops the loop and returns the rows collected so far.
                x_data.ID = Convert.ToInt32(SQLreader.Item("ID"))
                If Not IsDBNull(SQLreader.Item("refsName")) Then
                    x_data.refsName = SQLreader.Item("refsName").ToString
                End If
                If Not IsDBNull(SQLreader.Item("Operator")) Then
                    x_data.COperator = SQLreader.Item("Operator").ToString
                End If
                If Not IsDBNull(SQLreader.Item("refDataKonfig")) Then
                    x_data.refDataKonfig = SQLreader.Item("refDataKonfig").ToString
                End If
                If Not IsDBNull(SQLreader.Item("CTyp")) Then
                    ' DirectCast to RegelCTyp only succeeds when the boxed column value has the
                    ' enum's underlying type; otherwise it throws and the read ends early.
                    x_data.CTyp = DirectCast(SQLreader.Item("CTyp"), RegelCTyp)
                End If
                If Not IsDBNull(SQLreader.Item("CValue")) Then
                    x_data.CValue = SQLreader.Item("CValue").ToString
                End If

                x_returnliste.Add(x_data)
            Loop

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(sqlcmd_read_RegelDetail.Connection, sqlcmd_read_RegelDetail, SQLreader)
        End Try

        Return x_returnliste

    End Function

    ''' <summary>
    ''' Loads rule results, optionally for a single rule. The ORDER BY groups rows per rule, then by
    ''' ErgTyp, then by Pos, so callers receive each group in position order. Error handling matches
    ''' LoadRegelnDetail: the result is logged and partial, never Nothing.
    ''' </summary>
    Public Overrides Function LoadRegelnErg(Optional refsName As String = "") As ObservableCollection(Of clsRegelErg)

        Dim x_returnliste As New ObservableCollection(Of clsRegelErg)
        Dim sqlcmd_read_RegelErg As New SqlClient.SqlCommand
        Dim SQLreader As SqlClient.SqlDataReader = Nothing

        Try
            sqlcmd_read_RegelErg.Parameters.Clear()

            If refsName = "" Then
                sqlcmd_read_RegelErg.CommandText = "SELECT * FROM TRegelErg ORDER BY refsName, ErgTyp, Pos"
            Else
                sqlcmd_read_RegelErg.CommandText = "SELECT * FROM TRegelErg WHERE refsName=@refsName ORDER BY refsName, ErgTyp, Pos"
                sqlcmd_read_RegelErg.Parameters.AddWithValue("@refsName", refsName)
            End If

            sqlcmd_read_RegelErg.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            SQLreader = sqlcmd_read_RegelErg.ExecuteReader

            Do While SQLreader.Read()
                Dim x_data As New clsRegelErg

                x_data.ID = Convert.ToInt64(SQLreader.Item("ID"))
                If Not IsDBNull(SQLreader.Item("refsName")) Then
                    x_data.refsName = SQLreader.Item("refsName").ToString
                End If
                If Not IsDBNull(SQLreader.Item("ErgTyp")) Then
                    ' Convert.ToBoolean maps any nonzero numeric value to True and zero to False.
                    x_data.ErgTyp = Convert.ToBoolean(SQLreader.Item("ErgTyp"))
                End If
                If Not IsDBNull(SQLreader.Item("ErgValue")) Then
                    x_data.ErgValue = SQLreader.Item("ErgValue").ToString
                End If
                If Not IsDBNull(SQLreader.Item("RegTyp")) Then
                    x_data.RegTyp = DirectCast(SQLreader.Item("RegTyp"), RegelCTyp)
                End If
                If Not IsDBNull(SQLreader.Item("TargetDataKonfig")) Then
                    x_data.TargetDataKonfig = SQLreader.Item("TargetDataKonfig").ToString
                End If
                If Not IsDBNull(SQLreader.Item("Pos")) Then
                    x_data.Pos = Convert.ToInt64(SQLreader.Item("Pos"))
                End If

                x_returnliste.Add(x_data)
            Loop

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(sqlcmd_read_RegelErg.Connection, sqlcmd_read_RegelErg, SQLreader)
        End Try

        Return x_returnliste

    End Function

    ''' <summary>
    ''' Loads all rules ordered by sName. With WithDetail each rule also gets its details and
    ''' results, which costs two extra queries per rule, each on its own connection while this
    ''' reader stays open: 10 rules mean 1 + 20 queries.
    ''' </summary>
    Public Overrides Function LoadRegeln(Optional WithDetail As Boolean = True) As ObservableCollection(Of clsRegel)

        Dim x_returnliste As New ObservableCollection(Of clsRegel)
        Dim sqlcmd_read_Regel As New SqlClient.SqlCommand
        Dim SQLreader As SqlClient.SqlDataReader = Nothing

        Try
            sqlcmd_read_Regel.CommandText = "SELECT * FROM TRegel ORDER BY sName"
            sqlcmd_read_Regel.Parameters.Clear()

            sqlcmd_read_Regel.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            SQLreader = sqlcmd_read_Regel.ExecuteReader

            Do While SQLreader.Read()
                Dim x_data As New clsRegel

                x_data.ID = Convert.ToInt32(SQLreader.Item("ID"))
                If Not IsDBNull(SQLreader.Item("IstAktiv")) Then
                    ' IstAktiv is stored through Convert.ToInt64, so any numeric column type is
                    ' accepted, not only a flag.
                    x_data.IstAktiv = Convert.ToInt64(SQLreader.Item("IstAktiv"))
                End If
                If Not IsDBNull(SQLreader.Item("sName")) Then
                    x_data.sName = SQLreader.Item("sName").ToString
                End If
                If Not IsDBNull(SQLreader.Item("BOperator")) Then
                    x_data.BOperator = SQLreader.Item("BOperator").ToString
                End If

                If Not IsDBNull(SQLreader.Item("TTargetDataKonfig")) Then
                    x_data.TTargetDataKonfig = SQLreader.Item("TTargetDataKonfig").ToString
                End If
                If Not IsDBNull(SQLreader.Item("TTyp")) Then
                    ' TTyp and FTyp below use the same DirectCast to RegelCTyp, so their column
                    ' values must have the enum's underlying type.
                    x_data.TTyp = DirectCast(SQLreader.Item("TTyp"), RegelCTyp)
                End If
                If Not IsDBNull(SQLreader.Item("TValue")) Then
                    x_data.TValue = SQLreader.Item("TValue").ToString
                End If

                If Not IsDBNull(SQLreader.Item("FTargetDataKonfig")) Then
                    x_data.FTargetDataKonfig = SQLreader.Item("FTargetDataKonfig").ToString
                End If
                If Not IsDBNull(SQLreader.Item("FTyp")) Then
                    x_data.FTyp = DirectCast(SQLreader.Item("FTyp"), RegelCTyp)
                End If
                If Not IsDBNull(SQLreader.Item("FValue")) Then
                    x_data.FValue = SQLreader.Item("FValue").ToString
                End If

                If Not IsDBNull(SQLreader.Item("TriggerAlways")) Then
                    ' TriggerAlways follows the same numeric-to-Boolean rule as ErgTyp: nonzero
                    ' means True.
                    x_data.TriggerAlways = Convert.ToBoolean(SQLreader.Item("TriggerAlways"))
                End If

                If WithDetail Then
                    ' If a rule's sName is empty, the filter in LoadRegelnDetail and LoadRegelnErg
                    ' is dropped, and every detail and result row in the tables is attached to
                    ' that rule.
                    x_data.RegelDetails = LoadRegelnDetail(x_data.sName)
                    x_data.RegelErg = LoadRegelnErg(x_data.sName)
                End If

                x_returnliste.Add(x_data)
            Loop

        Catch ex As Exception
            ' An error in a nested detail or result load is handled inside that call, so it does
            ' not reach this Catch; only errors on the rule rows themselves end this loop early.
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(sqlcmd_read_Regel.Connection, sqlcmd_read_Regel, SQLreader)
        End Try

        Return x_returnliste

    End Function

    ''' <summary>
    ''' Deletes one detail row by its ID and returns the number of rows removed: 1 when it existed,
    ''' 0 when it did not, -1 on error.
    ''' </summary>
    Public Overrides Function LoescheRegelDetail(ID As Long) As Integer
        Dim x_return As Integer

        Dim sqlcmd_del_RegelDetail As New SqlClient.SqlCommand

        Try
            sqlcmd_del_RegelDetail.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            sqlcmd_del_RegelDetail.CommandText = "DELETE FROM TREGELDETAIL WHERE ID=@ID"
            sqlcmd_del_RegelDetail.Parameters.Clear()
            sqlcmd_del_RegelDetail.Parameters.AddWithValue("@ID", ID)

            x_return = sqlcmd_del_RegelDetail.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
            x_return = -1
        Finally
            ReleaseSQLObjects(sqlcmd_del_RegelDetail.Connection, sqlcmd_del_RegelDetail, Nothing)
        End Try

        Return x_return
    End Function

    ''' <summary>
    ''' Deletes every detail row of one rule by refsName; the return value is the number of rows
    ''' removed, or -1 on error.
    ''' </summary>
    Public Overrides Function LoescheRegelDetail(sName As String) As Integer
        Dim x_return As Integer

        Dim sqlcmd_del_RegelDetail As New SqlClient.SqlCommand

        Try
            sqlcmd_del_RegelDetail.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            sqlcmd_del_RegelDetail.CommandText = "DELETE FROM TREGELDETAIL WHERE refsName=@sName"
            sqlcmd_del_RegelDetail.Parameters.Clear()
            sqlcmd_del_RegelDetail.Parameters.AddWithValue("@sName", sName)

            x_return = sqlcmd_del_RegelDetail.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
            x_return = -1
        Finally
            ReleaseSQLObjects(sqlcmd_del_RegelDetail.Connection, sqlcmd_del_RegelDetail, Nothing)
        End Try

        Return x_return
    End Function

    ''' <summary>
    ''' Deletes one result row by its ID, with the same return convention as the detail delete by
    ''' ID.
    ''' </summary>
    Public Overrides Function LoescheRegelErg(ID As Long) As Integer
        Dim x_return As Integer

        Dim sqlcmd_del_RegelErg As New SqlClient.SqlCommand

        Try
            sqlcmd_del_RegelErg.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            sqlcmd_del_RegelErg.CommandText = "DELETE FROM TREGELERG WHERE ID=@ID"
            sqlcmd_del_RegelErg.Parameters.Clear()
            sqlcmd_del_RegelErg.Parameters.AddWithValue("@ID", ID)

            x_return = sqlcmd_del_RegelErg.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
            x_return = -1
        Finally
            ReleaseSQLObjects(sqlcmd_del_RegelErg.Connection, sqlcmd_del_RegelErg, Nothing)
        End Try

        Return x_return
    End Function

    ''' <summary>
    ''' Deletes every result row of one rule by refsName and returns the number removed, or -1 on
    ''' error.
    ''' </summary>
    Public Overrides Function LoescheRegelErg(sName As String) As Integer
        Dim x_return As Integer

        Dim sqlcmd_del_RegelErg As New SqlClient.SqlCommand

        Try
            sqlcmd_del_RegelErg.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            sqlcmd_del_RegelErg.CommandText = "DELETE FROM TREGELERG WHERE refsName=@sName"
            sqlcmd_del_RegelErg.Parameters.Clear()
            sqlcmd_del_RegelErg.Parameters.AddWithValue("@sName", sName)

            x_return = sqlcmd_del_RegelErg.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
            x_return = -1
        Finally
            ReleaseSQLObjects(sqlcmd_del_RegelErg.Connection, sqlcmd_del_RegelErg, Nothing)
        End Try

        Return x_return
    End Function

    ''' <summary>
    ''' Saves one rule detail and returns its ID. An ID of 0 or less means a new row: it is inserted
    ''' and the database-generated ID is returned. A positive ID updates that row. Any exception
    ''' returns -1.
    ''' </summary>
    Public Overrides Function schreibeRegelDetail(Regel As clsRegelDetail) As Long
        Dim x_return As Long = 0

        Dim sqlcmd_save_RegelDetail As New SqlClient.SqlCommand

        Try
            sqlcmd_save_RegelDetail.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            ' OUTPUT Inserted.ID makes the INSERT return the new identity value as a one-row
            ' result, which ExecuteScalar reads below.
            If Regel.ID <= 0 Then
                sqlcmd_save_RegelDetail.CommandText = "INSERT INTO TRegelDetail (refsName,Operator,refdatakonfig,ctyp,cvalue)" &
                    " OUTPUT Inserted.ID" &
                    " VALUES (@refsName,@Operator,@refdatakonfig,@ctyp,@cvalue) "
            Else
                sqlcmd_save_RegelDetail.CommandText = "UPDATE TRegelDetail" &
                    " Set refsName=@refsName,Operator=@Operator,refdatakonfig=@refdatakonfig,ctyp=@ctyp,cvalue=@cvalue" &
                    " where ID=@ID"
            End If

            sqlcmd_save_RegelDetail.Parameters.Clear()
            sqlcmd_save_RegelDetail.Parameters.AddWithValue("@refsName", Regel.refsName)
            sqlcmd_save_RegelDetail.Parameters.AddWithValue("@Operator", Regel.COperator)
            sqlcmd_save_RegelDetail.Parameters.AddWithValue("@refdatakonfig", Regel.refDataKonfig)
            sqlcmd_save_RegelDetail.Parameters.AddWithValue("@ctyp", Regel.CTyp)
            sqlcmd_save_RegelDetail.Parameters.AddWithValue("@cvalue", Regel.CValue)
            ' @ID is added for both statements; the INSERT text does not reference it, so it has
            ' no effect there.
            sqlcmd_save_RegelDetail.Parameters.AddWithValue("@ID", Regel.ID)

            If Regel.ID <= 0 Then
                ' ExecuteScalar returns the first column of the first row, which is the OUTPUT
                ' identity value, e.g. a new row with ID 57 makes this method return 57.
                x_return = Convert.ToInt64(sqlcmd_save_RegelDetail.ExecuteScalar())
            Else
                sqlcmd_save_RegelDetail.ExecuteNonQuery()
                ' The affected-row count is not checked, so an update whose ID matches no row
                ' still returns Regel.ID just as a successful update does.
                x_return = Regel.ID
            End If

        Catch ex As Exception
            ' -1 tells callers the save failed; it cannot be confused with a real ID because
            ' inserted IDs come from the database and updates return the positive ID that was
            ' passed in.
            x_return = -1
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(sqlcmd_save_RegelDetail.Connection, sqlcmd_save_RegelDetail, Nothing)
        End Try

        Return x_return
    End Function

#End Region

End Class
