' Stores and loads configuration records in SQLite: OPC client definitions with their read and
' write address lists, and rules with their detail and result rows. Every method opens a fresh
' connection of type DBConnectionType.Config through GetNewSqliteConnection and releases it in its
' Finally block. Saves use an update-then-insert pattern. writeConfigOPCClient drives the two
' private address writers after saving the client row. LoadRegeln can call LoadRegelnDetail and
' LoadRegelnErg once per rule to fill each rule's child collections. Errors are logged through
' LogError rather than thrown, and the caller sees either a sentinel value or a partial
' collection.
Imports System.Collections.ObjectModel
Imports Microsoft.Data.Sqlite
Imports SiMon_Classes
Imports GarroDor.DB

Partial Public Class SQLDBHandlingSQLite
    Inherits SIMON.SQLDBHandlingBase

#Region "OPC Client"

    ''' <summary>
    ''' Returns the write addresses stored for one OPC client, matched on refsname, or Nothing if
    ''' any step fails. Callers therefore must tell a null result (error) apart from an empty
    ''' collection (no rows).
    ''' </summary>
    Public Overrides Function readConfigOPCClientWriteAdd(refsname As String) As ObservableCollection(Of clsConfigOPCClientItem)
        Dim dr As SqliteDataReader = Nothing
        Dim configItems As New ObservableCollection(Of clsConfigOPCClientItem)
        Dim cmd As New SqliteCommand
        Try
            cmd.CommandText = String.Format("SELECT * FROM {0} WHERE refsname = @sname", "TCONFIGOPCCLIENTWRITEADD")
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", refsname)
            dr = cmd.ExecuteReader
            While dr.Read()
                Dim newConfigItem As New clsConfigOPCClientItem
                ' NULL columns are skipped, so the item keeps whatever default
                ' clsConfigOPCClientItem gives that property.
                If Not IsDBNull(dr("refsname")) Then newConfigItem.RefSName = dr("refsname").ToString
                If Not IsDBNull(dr("dk")) Then newConfigItem.DKName = dr("dk").ToString
                If Not IsDBNull(dr("nodeid")) Then newConfigItem.NodeID = dr("nodeid").ToString
                If Not IsDBNull(dr("faktor")) Then newConfigItem.Faktor = CInt(dr("faktor"))
                ' Links the item to its cached data configuration entry by looking up DKName. The
                ' return value of TryGetValue is ignored, so an unknown name does not stop the row
                ' from being added.
                _newDataConfigCache.TryGetValue(newConfigItem.DKName, newConfigItem.DK)
                configItems.Add(newConfigItem)
            End While
            Return configItems
        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, dr)
        End Try
    End Function

    ''' <summary>
    ''' Saves a client and both of its address lists and returns the total number of affected rows,
    ''' or -1 if the client-row step throws. For a first save of a client with 3 read and 2 write
    ''' addresses, the sum is 1 + 3 + 2 = 6.
    ''' </summary>
    Public Overrides Function writeConfigOPCClient(opcClient As clsConfigOPCClient) As Integer
        Dim nrOfWrittenLines As Integer = 0
        Dim cmd As New SqliteCommand
        Try
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            'Write to Table TCONFIGOPCCLIENT
            cmd.CommandText = String.Format("UPDATE {0} SET bez=@bez, endpoint=@endpoint, active=@active, interval=@interval where sname=@sname", "TCONFIGOPCCLIENT")
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", opcClient.SName)
            cmd.Parameters.AddWithValue("@bez", opcClient.Bez)
            cmd.Parameters.AddWithValue("@endpoint", opcClient.EndPoint)
            cmd.Parameters.AddWithValue("@active", opcClient.Aktiv)
            cmd.Parameters.AddWithValue("@interval", opcClient.Interval)
            ' Upsert: the UPDATE keyed on sname affects 0 rows when the client is new, and only
            ' then is the INSERT run. The INSERT reuses the parameters already bound for the
            ' UPDATE, so both statements must keep the same parameter names.
            Dim nrOfWrittenLinesInSQL = cmd.ExecuteNonQuery()
            If nrOfWrittenLinesInSQL = 0 Then
                cmd.CommandText = String.Format("INSERT INTO {0} (SNAME, BEZ, ENDPOINT, ACTIVE, INTERVAL) VALUES (@sname, @bez, @endpoint, @active, @interval)", "TCONFIGOPCCLIENT")
                nrOfWrittenLinesInSQL = cmd.ExecuteNonQuery()
            End If
            nrOfWrittenLines += nrOfWrittenLinesInSQL

            'Write to Table TCONFIGOPCCLIENTREADADD
            nrOfWrittenLinesInSQL = WriteOPCClientReadAddresses(opcClient.ReadAddrs)
            ' A writer reports failure as -1, and the > 0 guard keeps that value from being
            ' subtracted. A failed address write therefore adds nothing to the total instead of
            ' turning it negative.
            If nrOfWrittenLinesInSQL > 0 Then nrOfWrittenLines += nrOfWrittenLinesInSQL

            'Write to Table TCONFIGOPCCLIENTWRITEADD
            nrOfWrittenLinesInSQL = WriteOPCClientWriteAddresses(opcClient.WriteAddrs)
            If nrOfWrittenLinesInSQL > 0 Then nrOfWrittenLines += nrOfWrittenLinesInSQL

            Return nrOfWrittenLines
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Upserts each read address into TCONFIGOPCCLIENTREADADD, keyed on the pair refsname and dk.
    ''' It returns the summed row count, or -1 as soon as any item throws. Stored addresses that are
    ''' absent from items are left untouched, because this method only updates or inserts.
    ''' </summary>
    Private Function WriteOPCClientReadAddresses(items As IEnumerable(Of clsConfigOPCClientItem)) As Integer
        Dim nrOfWrittenLines As Integer = 0
        Dim cmd As New SqliteCommand
        Try
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            For Each item In items
                ' dk appears both in SET and in WHERE with the same value, so the UPDATE never
                ' changes the key. It only refreshes nodeid, teiler and faktor on a row that
                ' already exists.
                cmd.CommandText = String.Format("UPDATE {0} SET dk=@dk, nodeid=@nodeid, teiler=@teiler, faktor=@faktor where refsname=@refsname and dk=@dk", "TCONFIGOPCCLIENTREADADD")
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@refsname", item.RefSName)
                cmd.Parameters.AddWithValue("@dk", item.DKName)
                cmd.Parameters.AddWithValue("@nodeid", item.NodeID)
                ' teiler is always written as 1, whatever the item holds.
                cmd.Parameters.AddWithValue("@teiler", 1)
                cmd.Parameters.AddWithValue("@faktor", item.Faktor)
                Dim nrOfWrittenLinesInSQL = cmd.ExecuteNonQuery()
                If nrOfWrittenLinesInSQL = 0 Then
                    ' Reached only when no row matched refsname and dk. The INSERT reuses the five
                    ' bound parameters, so a new address counts as 1 affected row.
                    cmd.CommandText = String.Format("INSERT INTO {0} (refsname, dk, nodeid, teiler, faktor) VALUES (@refsname, @dk, @nodeid, @teiler, @faktor)", "TCONFIGOPCCLIENTREADADD")
                    nrOfWrittenLinesInSQL += cmd.ExecuteNonQuery()
                End If
                nrOfWrittenLines += nrOfWrittenLinesInSQL
            Next
        Catch ex As Exception
            LogError(ex, True, False)
            ' Returning inside Try still runs Finally, so the connection is released on the error
            ' path too. Items processed before the failure remain written.
            Return -1
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, Nothing)
        End Try

        Return nrOfWrittenLines
    End Function

    ''' <summary>
    ''' Same upsert as WriteOPCClientReadAddresses, but against TCONFIGOPCCLIENTWRITEADD. A change
    ''' to either method's key or columns needs the matching change in the other and in
    ''' readConfigOPCClientWriteAdd.
    ''' </summary>
    Private Function WriteOPCClientWriteAddresses(items As IEnumerable(Of clsConfigOPCClientItem)) As Integer
        Dim nrOfWrittenLines As Integer = 0
        Dim cmd As New SqliteCommand
        Try
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            For Each item In items
                cmd.CommandText = String.Format("UPDATE {0} SET dk=@dk, nodeid=@nodeid, teiler=@teiler, faktor=@faktor where refsname=@refsname and dk=@dk", "TCONFIGOPCCLIENTWRITEADD")
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@refsname", item.RefSName)
                cmd.Parameters.AddWithValue("@dk", item.DKName)
                cmd.Parameters.AddWithValue("@nodeid", item.NodeID)
                ' As for read addresses, teiler is stored as the constant 1.
                cmd.Parameters.AddWithValue("@teiler", 1)
                cmd.Parameters.AddWithValue("@faktor", item.Faktor)
                Dim nrOfWrittenLinesInSQL = cmd.ExecuteNonQuery()
                If nrOfWrittenLinesInSQL = 0 Then
                    cmd.CommandText = String.Format("INSERT INTO {0} (refsname, dk, nodeid, teiler, faktor) VALUES (@refsname, @dk, @nodeid, @teiler, @faktor)", "TCONFIGOPCCLIENTWRITEADD")
                    nrOfWrittenLinesInSQL += cmd.ExecuteNonQuery()
                End If
                nrOfWrittenLines += nrOfWrittenLinesInSQL
            Next
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, Nothing)
        End Try

        Return nrOfWrittenLines
    End Function

    ''' <summary>
    ''' Deletes the client row, then its address rows. It returns the total number of deleted rows,
    ''' 0 when no client with that SName exists, and -1 on an exception.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigOPCCLient(opcClient As clsConfigOPCClient) As Integer
        Dim nrOfWrittenLines As Integer = 0
        Dim cmd As New SqliteCommand
        Try
            cmd.CommandText = String.Format("DELETE FROM {0} WHERE SNAME = @sname", "TCONFIGOPCCLIENT")
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", opcClient.SName)
            Dim nrOfWrittenLinesInSQL = cmd.ExecuteNonQuery
            ' Returns early when the client row is missing, so address rows under that name are
            ' not deleted in that case.
            If nrOfWrittenLinesInSQL = 0 Then Return 0
            nrOfWrittenLines += nrOfWrittenLinesInSQL

            ' The address table is cleared only when the passed object lists at least one read
            ' address. Stored rows stay if the in-memory collection is empty. The delete itself
            ' matches on REFSNAME, not on individual addresses.
            If opcClient.ReadAddrs.Count > 0 Then
                cmd.CommandText = String.Format("DELETE FROM {0} WHERE REFSNAME = @refsname", "TCONFIGOPCCLIENTREADADD")
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@refsname", opcClient.SName)
                nrOfWrittenLinesInSQL = cmd.ExecuteNonQuery
                ' A client that listed read addresses but had none stored is logged as a warning,
                ' and the delete is not treated as failed.
                If nrOfWrittenLinesInSQL = 0 Then LogInfo($"WARNING: There were no read-addresses found to delete while deleting OPC-Client: {opcClient.SName}.", True, False)
                nrOfWrittenLines += nrOfWrittenLinesInSQL
            End If

            ' The same rule applies to write addresses: the delete runs only when WriteAddrs is
            ' non-empty, and it removes every row whose REFSNAME equals the client's SName.
            If opcClient.WriteAddrs.Count > 0 Then
                cmd.CommandText = String.Format("DELETE FROM {0} WHERE REFSNAME = @refsname", "TCONFIGOPCCLIENTWRITEADD")
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@refsname", opcClient.SName)
                nrOfWrittenLinesInSQL = cmd.ExecuteNonQuery
                If nrOfWrittenLinesInSQL = 0 Then LogInfo($"WARNING: There were no write-addresses found to delete while deleting OPC-Client: {opcClient.SName}.", True, False)
                nrOfWrittenLines += nrOfWrittenLinesInSQL
            End If

            Return nrOfWrittenLines
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function

#End Region

#Region "Load configurations"

#Region "Regeln; RegelDetails; and RegelErgs"
    ''' <summary>
    ''' An empty refsName (the default) loads detail rows for all rules. Otherwise only that rule's
    ''' rows are loaded. On an exception the error is logged and the rows read so far are returned,
    ''' so a partial collection can look like a complete one.
    ''' </summary>
    Public Overrides Function LoadRegelnDetail(Optional refsName As String = "") As ObservableCollection(Of clsRegelDetail)
        Dim regelnDetail As New ObservableCollection(Of clsRegelDetail)
        Dim DR As SqliteDataReader = Nothing

        Dim cmd As New SqliteCommand
        Try
            cmd.Parameters.Clear()
            If refsName = "" Then
                cmd.CommandText = String.Format("SELECT * FROM {0} ORDER BY refsName", "TREGELDETAIL")
            Else
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE refsName=@refsName ORDER BY refsName", "TREGELDETAIL")
                ' The parameter is added only in the filtered branch, because the unfiltered query
                ' contains no @refsName placeholder.
                cmd.Parameters.AddWithValue("@refsName", refsName)
            End If
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            DR = cmd.ExecuteReader
            While DR.Read()
                Dim RegelDetail As New clsRegelDetail With {
                        .ID = Convert.ToInt32(DR("ID"))
                    }
                With RegelDetail
                    If Not IsDBNull(DR("refsName")) Then .refsName = DR("refsName").ToString
                    If Not IsDBNull(DR("Operator")) Then .COperator = DR("Operator").ToString
                    If Not IsDBNull(DR("refDataKonfig")) Then .refDataKonfig = DR("refDataKonfig").ToString
                    ' CTyp is stored as an integer and cast directly to clsRegel.RegelCTyp, so the
                    ' stored values must match that enum's numbering.
                    If Not IsDBNull(DR("CTyp")) Then .CTyp = CType(Convert.ToInt32(DR("CTyp")), clsRegel.RegelCTyp)
                    If Not IsDBNull(DR("CValue")) Then .CValue = DR("CValue").ToString
                End With
                regelnDetail.Add(RegelDetail)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, DR)
        End Try
        Return regelnDetail
    End Function

    ''' <summary>
    ''' Loads result rows for one rule, or for all rules when refsName is empty, with the same
    ''' partial-result behaviour on error as LoadRegelnDetail. Here ID and Pos are read as 64-bit
    ''' values.
    ''' </summary>
    Public Overrides Function LoadRegelnErg(Optional refsName As String = "") As ObservableCollection(Of clsRegelErg)
        Dim regelnErg As New ObservableCollection(Of clsRegelErg)
        Dim DR As SqliteDataReader = Nothing

        Dim cmd As New SqliteCommand
        Try
            cmd.Parameters.Clear()
            If refsName = "" Then
                ' Ordering by refsName, ErgTyp, Pos groups each rule's results by ErgTyp and keeps
                ' them in position order inside each group.
                cmd.CommandText = String.Format("SELECT * FROM {0} ORDER BY refsName, ErgTyp, Pos", "TREGELERG")
            Else
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE refsName=@refsName ORDER BY refsName, ErgTyp, Pos", "TREGELERG")
                cmd.Parameters.AddWithValue("@refsName", refsName)
            End If
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            DR = cmd.ExecuteReader
            While DR.Read()
                Dim RegelErg As New clsRegelErg With {
                        .ID = Convert.ToInt64(DR("ID"))
                    }
                With RegelErg
                    If Not IsDBNull(DR("refsName")) Then .refsName = DR("refsName").ToString
                    ' Convert.ToBoolean turns a stored number into True for any non-zero value and
                    ' False for 0.
                    If Not IsDBNull(DR("ErgTyp")) Then .ErgTyp = Convert.ToBoolean(DR("ErgTyp"))
                    If Not IsDBNull(DR("ErgValue")) Then .ErgValue = DR("ErgValue").ToString
                    ' RegTyp is mapped onto the same clsRegel.RegelCTyp enum as the detail rows'
                    ' CTyp.
                    If Not IsDBNull(DR("RegTyp")) Then .RegTyp = CType(Convert.ToInt32(DR("RegTyp")), clsRegel.RegelCTyp)
                    If Not IsDBNull(DR("TargetDataKonfig")) Then .TargetDataKonfig = DR("TargetDataKonfig").ToString
                    If Not IsDBNull(DR("Pos")) Then .Pos = Convert.ToInt64(DR("Pos"))
                End With
                regelnErg.Add(RegelErg)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, DR)
        End Try
        Return regelnErg
    End Function

    ''' <summary>
    ''' Loads every rule ordered by sName. When WithDetail is True, each rule's details and results
    ''' are filled in using its own sName as the key.
    ''' </summary>
    Public Overrides Function LoadRegeln(Optional WithDetail As Boolean = True) As ObservableCollection(Of clsRegel)
        Dim regeln As New ObservableCollection(Of clsRegel)
        Dim DR As SqliteDataReader = Nothing

        Dim cmd As New SqliteCommand
        Try
            cmd.CommandText = String.Format("SELECT * FROM {0} ORDER BY sName", "TREGEL")
            cmd.Parameters.Clear()
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            DR = cmd.ExecuteReader
            While DR.Read()
                Dim Regel As New clsRegel With {
                        .ID = Convert.ToInt32(DR("ID"))
                    }
                With Regel
                    ' IstAktiv is read as Int64, not as Boolean as TriggerAlways is below.
                    If Not IsDBNull(DR("IstAktiv")) Then .IstAktiv = Convert.ToInt64(DR("IstAktiv"))
                    If Not IsDBNull(DR("sName")) Then .sName = DR("sName").ToString
                    If Not IsDBNull(DR("BOperator")) Then .BOperator = DR("BOperator").ToString
                    If Not IsDBNull(DR("TTargetDataKonfig")) Then .TTargetDataKonfig = DR("TTargetDataKonfig").ToString
                    If Not IsDBNull(DR("TTyp")) Then .TTyp = CType(Convert.ToInt32(DR("TTyp")), clsRegel.RegelCTyp)
                    If Not IsDBNull(DR("TValue")) Then .TValue = DR("TValue").ToString
                    If Not IsDBNull(DR("FTargetDataKonfig")) Then .FTargetDataKonfig = DR("FTargetDataKonfig").ToString
                    If Not IsDBNull(DR("FTyp")) Then .FTyp = CType(Convert.ToInt32(DR("FTyp")), clsRegel.RegelCTyp)
                    If Not IsDBNull(DR("FValue")) Then .FValue = DR("FValue").ToString
                    If Not IsDBNull(DR("TriggerAlways")) Then .TriggerAlways = Convert.ToBoolean(DR("TriggerAlways"))
                    ' Each rule triggers two more queries, each on its own connection, while this
                    ' reader stays open. Five rules make 1 + 2 × 5 = 11 queries. Passing False
                    ' skips the child queries and leaves RegelDetails and RegelErg as the class
                    ' initialises them.
                    If WithDetail Then
                        ' sName is set a few lines above. If that column is NULL, sName keeps its
                        ' default, and an empty string would make LoadRegelnDetail load the
                        ' details of all rules.
                        .RegelDetails = LoadRegelnDetail(.sName)
                        .RegelErg = LoadRegelnErg(.sName)
                    End If
                End With
                regeln.Add(Regel)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, DR)
        End Try
        Return regeln
    End Function

#End Region

#End Region

#Region "Regeln; RegelDetails; and RegelErgs"
    ''' <summary>
    ''' Deletes one detail row by its ID. It returns 1 when the row existed, 0 when no row has that
    ''' ID, and -1 on an exception.
    ''' </summary>
    Public Overrides Function LoescheRegelDetail(ID As Long) As Integer
        Dim cmd As New SqliteCommand
        Try
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            cmd.CommandText = String.Format("DELETE FROM {0} WHERE ID=@ID", "TREGELDETAIL")
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", ID)

            Return cmd.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Overload that deletes all detail rows of one rule by matching refsName, and returns how many
    ''' rows were removed. The rule itself in TREGEL and its rows in TREGELERG are not touched.
    ''' </summary>
    Public Overrides Function LoescheRegelDetail(sName As String) As Integer
        Dim cmd As New SqliteCommand
        Try
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            cmd.CommandText = String.Format("DELETE FROM {0} WHERE refsName=@sName", "TREGELDETAIL")
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)

            Return cmd.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function

#End Region

End Class
