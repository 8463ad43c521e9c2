' Loads and saves S7 connection settings and XAML schema rows in the SQLite configuration
' database. On load, LoadS7ReadBase reads the read-base rows for one connection name and calls
' LoadS7ReadConfig for each to attach its sub rows, matched by name and DB number;
' LoadS7WriteConfig fills the write list. On save, schreibeS7BySName upserts the base row, deletes
' the child rows for that name and rewrites them through schreibeS7WriteConfig and
' schreibeS7ReadBase, which in turn calls schreibeS7ReadSub. Every upsert runs an UPDATE first and
' an INSERT only when zero rows were affected. Each method gets its own connection from
' GetNewSqliteConnection and releases it in Finally, except when a caller passes one to
' schreibeSchemaXAML, and errors are logged rather than rethrown.
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports Microsoft.Data.Sqlite
Imports SiMon_Classes
Imports GarroDor.DB.SQLite.modLogWrapperDB

Partial Public Class SQLDBHandlingSQLite
    Inherits SIMON.SQLDBHandlingBase


#Region "S7Config"

    ''' <summary>
    ''' Returns one item per write-config row whose refsname matches, each linked to Parent; columns
    ''' that are NULL leave the matching property at its default, and on any exception the error is
    ''' logged and the items read so far are returned.
    ''' </summary>
    Public Overrides Function LoadS7WriteConfig(refsname As String, ByRef Parent As clsConfigS7Base) As ObservableCollection(Of clsConfigS7WriteConfig)
        ' Assigning the implicit return variable before the Try means a failed query still yields
        ' an empty collection, never Nothing.
        LoadS7WriteConfig = New ObservableCollection(Of clsConfigS7WriteConfig)
        Dim sqliteDBCommand As New SqliteCommand()
        Dim sqliteDBDataReader As SqliteDataReader = Nothing

        Try

            With sqliteDBCommand
                ' Only the table name is formatted into the SQL, taken from the enum member name;
                ' the connection name travels as a parameter.
                .CommandText = String.Format("SELECT * FROM {0} where refsname=@refsname", S7Tables.WriteConfigs.ToString())
                .Parameters.AddWithValue("@refsname", refsname)
                ' The connection created here belongs to this method and is handed to
                ' ReleaseSqliteObjects in Finally together with the command and reader.
                .Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
                sqliteDBDataReader = .ExecuteReader()
            End With

            Do While sqliteDBDataReader.Read()
                Dim newS7 = New clsConfigS7WriteConfig
                ' ID is converted without a NULL check, so a row with NULL ID throws, ends the
                ' loop and leaves only the earlier rows in the result.
                newS7.ID = Convert.ToInt32(sqliteDBDataReader("ID"))
                With newS7
                    If Not IsDBNull(sqliteDBDataReader("REFSNAME")) Then .refsName = sqliteDBDataReader("REFSNAME").ToString()
                    If Not IsDBNull(sqliteDBDataReader("REFDK")) Then .refDKsName = sqliteDBDataReader("REFDK").ToString()
                    ' Values pass through ToString before Convert.ToInt32, so numbers stored as
                    ' text also load, while non-numeric text throws and stops loading at that row.
                    If Not IsDBNull(sqliteDBDataReader("DBNUMBER")) Then .DBNumber = Convert.ToInt32(sqliteDBDataReader("DBNUMBER").ToString())
                    If Not IsDBNull(sqliteDBDataReader("MPOSITION")) Then .Position = Convert.ToInt32(sqliteDBDataReader("MPOSITION").ToString())
                    If Not IsDBNull(sqliteDBDataReader("BITPOSITION")) Then .BitPosition = Convert.ToInt32(sqliteDBDataReader("BITPOSITION").ToString())
                    ' The stored integer is cast to S7Types without range checking, so a number
                    ' with no matching enum member is kept as is.
                    If Not IsDBNull(sqliteDBDataReader("TYP")) Then .Typ = CType(Convert.ToInt32(sqliteDBDataReader("TYP").ToString()), S7Types)
                    If Not IsDBNull(sqliteDBDataReader("ISTAKTIV")) Then .istAktiv = Convert.ToInt32(sqliteDBDataReader("ISTAKTIV").ToString())
                    .Parent = Parent
                End With
                LoadS7WriteConfig.Add(newS7)
            Loop

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            With sqliteDBCommand
                ' The reader stays Nothing when the failure happened before ExecuteReader
                ' returned.
                ReleaseSqliteObjects(.Connection, sqliteDBCommand, sqliteDBDataReader)
            End With
        End Try

    End Function

    ''' <summary>
    ''' Builds a two-level tree: each read-base row for the connection name becomes a main config
    ''' whose ReadSubConfigs are loaded immediately with a separate query.
    ''' </summary>
    Public Overrides Function LoadS7ReadBase(refsname As String, ByRef Parent As clsConfigS7Base) As ObservableCollection(Of clsConfigS7ReadMainConfig)
        LoadS7ReadBase = New ObservableCollection(Of clsConfigS7ReadMainConfig)
        Dim sqliteDBCommand As New SqliteCommand()
        Dim sqliteDBDataReader As SqliteDataReader = Nothing

        Try

            With sqliteDBCommand
                .CommandText = String.Format("SELECT * FROM {0} where refsname=@refsname", S7Tables.ReadBase.ToString())
                .Parameters.AddWithValue("@refsname", refsname)
                .Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
                sqliteDBDataReader = .ExecuteReader()
            End With

            Do While sqliteDBDataReader.Read()
                Dim newS7 = New clsConfigS7ReadMainConfig
                newS7.ID = Convert.ToInt32(sqliteDBDataReader("ID"))
                With newS7
                    If Not IsDBNull(sqliteDBDataReader("REFSNAME")) Then .refsName = sqliteDBDataReader("REFSNAME").ToString()
                    If Not IsDBNull(sqliteDBDataReader("DBNUMBER")) Then .DBNumber = Convert.ToInt32(sqliteDBDataReader("DBNUMBER").ToString())
                    If Not IsDBNull(sqliteDBDataReader("BUFFERSIZE")) Then .BufferSize = Convert.ToInt32(sqliteDBDataReader("BUFFERSIZE").ToString())
                    If Not IsDBNull(sqliteDBDataReader("ISTAKTIV")) Then .istAktiv = Convert.ToInt32(sqliteDBDataReader("ISTAKTIV").ToString())
                    ' This nested query opens a second connection while the outer reader is still
                    ' open, and it filters on refsName and DBNumber just set, so a NULL DBNUMBER
                    ' column searches with whatever DBNumber held by default.
                    .ReadSubConfigs = LoadS7ReadConfig(.refsName, .DBNumber, newS7)
                    .Parent = Parent
                End With
                LoadS7ReadBase.Add(newS7)
            Loop

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            With sqliteDBCommand
                ReleaseSqliteObjects(.Connection, sqliteDBCommand, sqliteDBDataReader)
            End With
        End Try

    End Function

    ''' <summary>
    ''' Sub rows belong to a main config through the pair of connection name and DB number; a sub
    ''' row with the right name but another refdbnumber is not returned here.
    ''' </summary>
    Public Overrides Function LoadS7ReadConfig(refsname As String, refdbnumber As Integer, ByRef Parent As clsConfigS7ReadMainConfig) As ObservableCollection(Of clsConfigS7ReadSubConfig)
        LoadS7ReadConfig = New ObservableCollection(Of clsConfigS7ReadSubConfig)
        Dim sqliteDBCommand As New SqliteCommand()
        Dim sqliteDBDataReader As SqliteDataReader = Nothing

        Try

            With sqliteDBCommand
                .CommandText = String.Format("SELECT * FROM {0} where refsname=@refsname AND refdbnumber=@refdbnumber", S7Tables.ReadConfigs.ToString())
                .Parameters.AddWithValue("@refsname", refsname)
                .Parameters.AddWithValue("@refdbnumber", refdbnumber)
                .Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
                sqliteDBDataReader = .ExecuteReader()
            End With

            Do While sqliteDBDataReader.Read()
                Dim newS7 = New clsConfigS7ReadSubConfig
                newS7.ID = Convert.ToInt32(sqliteDBDataReader("ID"))
                With newS7
                    If Not IsDBNull(sqliteDBDataReader("REFSNAME")) Then .refsName = sqliteDBDataReader("REFSNAME").ToString()
                    If Not IsDBNull(sqliteDBDataReader("REFDBNUMBER")) Then .refDBNumber = Convert.ToInt32(sqliteDBDataReader("REFDBNUMBER").ToString())
                    If Not IsDBNull(sqliteDBDataReader("MPOSITION")) Then .Position = Convert.ToInt32(sqliteDBDataReader("MPOSITION").ToString())
                    If Not IsDBNull(sqliteDBDataReader("BITPOSITION")) Then .BitPosition = Convert.ToInt32(sqliteDBDataReader("BITPOSITION").ToString())
                    If Not IsDBNull(sqliteDBDataReader("TYP")) Then .Typ = CType(Convert.ToInt32(sqliteDBDataReader("TYP").ToString()), S7Types)
                    If Not IsDBNull(sqliteDBDataReader("REFDK")) Then .refDKsName = sqliteDBDataReader("REFDK").ToString()
                    If Not IsDBNull(sqliteDBDataReader("ISTAKTIV")) Then .istAktiv = Convert.ToInt32(sqliteDBDataReader("ISTAKTIV").ToString())
                    .Parent = Parent
                End With
                LoadS7ReadConfig.Add(newS7)
            Loop

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            With sqliteDBCommand
                ReleaseSqliteObjects(.Connection, sqliteDBCommand, sqliteDBDataReader)
            End With
        End Try

    End Function

    ''' <summary>
    ''' Saves one connection and all its children and returns the sum of affected rows, deletions
    ''' included, or -1 if this method itself fails. Example: an existing base row is updated (1),
    ''' its 2 write rows are deleted (2) and reinserted (2), giving 5 before the read part is added.
    ''' </summary>
    Public Overrides Function schreibeS7BySName(S7Main As clsConfigS7Base) As Integer
        Dim sqliteDBCommand As New SqliteCommand()
        Dim rowCount = 0

        Try

            With sqliteDBCommand
                .Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

                Dim strUpdateCmd As String = String.Format("UPDATE {0} SET ip=@ip,rack=@rack,slot=@slot,readinterval=@readinterval,istaktiv=@istaktiv where sName=@sName", S7Tables.Base.ToString())
                Dim strInsertCmd As String = String.Format("INSERT INTO {0} (sname, ip, rack, slot, readinterval, istaktiv) VALUES (@sName, @ip, @rack, @slot, @readinterval, @istaktiv)", S7Tables.Base.ToString())
                Dim CurrentRowCount As Integer


                .CommandText = strUpdateCmd

                .Parameters.Clear()
                .Parameters.AddWithValue("@ip", S7Main.IP)
                .Parameters.AddWithValue("@rack", S7Main.Rack)
                .Parameters.AddWithValue("@slot", S7Main.Slot)
                .Parameters.AddWithValue("@readinterval", S7Main.ReadInterval)
                .Parameters.AddWithValue("@istaktiv", S7Main.istAktiv)
                .Parameters.AddWithValue("@sName", S7Main.sName)

                ' The UPDATE is matched on sName; when no row matches, the same parameter set is
                ' reused by the INSERT below.
                CurrentRowCount = .ExecuteNonQuery

                If CurrentRowCount = 0 Then
                    .CommandText = strInsertCmd
                    CurrentRowCount = .ExecuteNonQuery
                End If
                rowCount += CurrentRowCount

                ' Deleting every write row for this name first makes rows removed from the
                ' collection disappear; afterwards the child UPDATE usually matches nothing and
                ' falls through to INSERT, unless two items share the same refDK, in which case
                ' the later one updates the row the earlier one inserted.
                rowCount += DoExecuteNonQuery(String.Format("DELETE FROM {0} where refsName=@refsName", S7Tables.WriteConfigs.ToString()), DBConnectionType.Config, New List(Of DbParameter) From {New SqliteParameter("@refsName", S7Main.sName)})
                CurrentRowCount = schreibeS7WriteConfig(S7Main.WriteConfigs)
                ' Child writers log their own errors and return -1; this check keeps a failed
                ' child from lowering the total, and the method goes on with the read part.
                If S7Main.WriteConfigs.Count > 0 AndAlso CurrentRowCount > 0 Then rowCount += CurrentRowCount

                rowCount += DoExecuteNonQuery(String.Format("DELETE FROM {0} where refsName=@refsName", S7Tables.ReadBase.ToString()), DBConnectionType.Config, New List(Of DbParameter) From {New SqliteParameter("@refsName", S7Main.sName)})
                ' Sub rows are deleted by connection name across all DB numbers, so read bases and
                ' their sub rows are replaced together.
                rowCount += DoExecuteNonQuery(String.Format("DELETE FROM {0} where refsName=@refsName", S7Tables.ReadConfigs.ToString()), DBConnectionType.Config, New List(Of DbParameter) From {New SqliteParameter("@refsName", S7Main.sName)})
                CurrentRowCount = schreibeS7ReadBase(S7Main.ReadConfigs)
                If S7Main.ReadConfigs.Count > 0 AndAlso CurrentRowCount > 0 Then rowCount += CurrentRowCount

            End With

            Return rowCount
        Catch ex As Exception
            LogError(ex, True, False)
            ' Statements that already ran before the exception are not undone here; -1 only
            ' signals that the save did not finish.
            Return -1
        Finally
            With sqliteDBCommand
                ReleaseSqliteObjects(.Connection, sqliteDBCommand, Nothing)
            End With
        End Try

    End Function

    ''' <summary>
    ''' Upserts each write config keyed by refsName and refDK and returns the summed affected rows,
    ''' or -1 on error; an empty collection returns 0 after opening and releasing a connection.
    ''' </summary>
    Public Overrides Function schreibeS7WriteConfig(WriteConfigs As ObservableCollection(Of clsConfigS7WriteConfig)) As Integer
        Dim sqliteDBCommand As New SqliteCommand()
        Dim rowCount = 0

        Try

            With sqliteDBCommand
                .Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

                Dim strUpdateCmd As String = String.Format("UPDATE {0} SET dbnumber=@dbnumber,mposition=@mposition,bitposition=@bitposition,typ=@typ,istaktiv=@istaktiv where refsName=@refsName and refDK=@refDK", S7Tables.WriteConfigs.ToString())
                Dim strInsertCmd As String = String.Format("INSERT INTO {0} (refsName,refDK,dbnumber,mposition,bitposition,typ,istaktiv) VALUES (@refsName,@refDK,@dbnumber,@mposition,@bitposition,@typ,@istaktiv)", S7Tables.WriteConfigs.ToString())
                Dim CurrentRowCount As Integer

                For Each WriteConfig In WriteConfigs
                    .CommandText = strUpdateCmd

                    ' Clearing the parameters each pass is needed because one command object
                    ' serves every item and both statement texts.
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@dbnumber", WriteConfig.DBNumber)
                    .Parameters.AddWithValue("@mposition", WriteConfig.Position)
                    .Parameters.AddWithValue("@bitposition", WriteConfig.BitPosition)
                    .Parameters.AddWithValue("@typ", WriteConfig.Typ)
                    .Parameters.AddWithValue("@istaktiv", WriteConfig.istAktiv)
                    .Parameters.AddWithValue("@refsName", WriteConfig.refsName)
                    .Parameters.AddWithValue("@refDK", WriteConfig.refDKsName)
                    CurrentRowCount = .ExecuteNonQuery

                    ' A zero count means no row had this name and refDK pair, so the same
                    ' parameters are used to insert it.
                    If CurrentRowCount = 0 Then
                        .CommandText = strInsertCmd
                        CurrentRowCount = .ExecuteNonQuery
                    End If
                    rowCount += CurrentRowCount
                Next

            End With

            Return rowCount
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            With sqliteDBCommand
                ReleaseSqliteObjects(.Connection, sqliteDBCommand, Nothing)
            End With
        End Try

    End Function

    ''' <summary>
    ''' Upserts each read base and then writes its sub configs, adding both counts into one total; a
    ''' failure logged by a sub writer is left out of the total rather than stopping the loop.
    ''' </summary>
    Public Overrides Function schreibeS7ReadBase(ReadBase As ObservableCollection(Of clsConfigS7ReadMainConfig)) As Integer
        Dim sqliteDBCommand As New SqliteCommand()
        Dim rowCount = 0

        Try

            With sqliteDBCommand
                .Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

                ' The UPDATE key is refsName together with the DB number, so each read base
                ' of a connection keeps its own row.
                Dim strUpdateCmd As String = String.Format("UPDATE {0} SET dbnumber=@dbnumber,buffersize=@buffersize,istaktiv=@istaktiv where refsName=@refsName and dbnumber=@dbnumber", S7Tables.ReadBase.ToString())
                Dim strInsertCmd As String = String.Format("INSERT INTO {0} (refsName,dbnumber,buffersize,istaktiv) VALUES (@refsName,@dbnumber,@buffersize,@istaktiv)", S7Tables.ReadBase.ToString())
                Dim CurrentRowCount As Integer

                ' Each item is a main config, and its row is written before its sub rows so both
                ' reach the tables in the same pass.
                For Each readSubConfig In ReadBase
                    .CommandText = strUpdateCmd

                    .Parameters.Clear()
                    .Parameters.AddWithValue("@dbnumber", readSubConfig.DBNumber)
                    .Parameters.AddWithValue("@buffersize", readSubConfig.BufferSize)
                    .Parameters.AddWithValue("@istaktiv", readSubConfig.istAktiv)
                    .Parameters.AddWithValue("@refsName", readSubConfig.refsName)
                    CurrentRowCount = .ExecuteNonQuery

                    If CurrentRowCount = 0 Then
                        .CommandText = strInsertCmd
                        CurrentRowCount = .ExecuteNonQuery
                    End If
                    rowCount += CurrentRowCount

                    ' The sub writer opens its own connection while this one stays open; the count
                    ' is added only when the item has sub configs and the call did not return -1.
                    CurrentRowCount = schreibeS7ReadSub(readSubConfig.ReadSubConfigs)
                    If readSubConfig.ReadSubConfigs.Count > 0 AndAlso CurrentRowCount > 0 Then rowCount += CurrentRowCount

                Next

            End With

            Return rowCount
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            With sqliteDBCommand
                ReleaseSqliteObjects(.Connection, sqliteDBCommand, Nothing)
            End With
        End Try

    End Function

    ''' <summary>
    ''' Upserts sub configs keyed by refsName, refdbnumber and refdk and returns the summed affected
    ''' rows, or -1 on error.
    ''' </summary>
    Public Overrides Function schreibeS7ReadSub(ReadBase As ObservableCollection(Of clsConfigS7ReadSubConfig)) As Integer
        Dim sqliteDBCommand As New SqliteCommand()
        Dim rowCount = 0

        Try

            With sqliteDBCommand
                .Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

                Dim strUpdateCmd As String = String.Format("UPDATE {0} SET mposition = @mposition,bitposition = @bitposition,typ = @typ,istaktiv = @istaktiv where refsName=@refsName and refdbnumber=@refdbnumber and refdk=@refdk", S7Tables.ReadConfigs.ToString())
                Dim strInsertCmd As String = String.Format("INSERT INTO {0} (refsName,refdbnumber,mposition,bitposition,typ,refdk,istaktiv) VALUES (@refsName,@refdbnumber,@mposition,@bitposition,@typ,@refdk,@istaktiv)", S7Tables.ReadConfigs.ToString())
                Dim CurrentRowCount As Integer

                For Each readSubConfig In ReadBase
                    .CommandText = strUpdateCmd

                    .Parameters.Clear()
                    .Parameters.AddWithValue("@mposition", readSubConfig.Position)
                    .Parameters.AddWithValue("@bitposition", readSubConfig.BitPosition)
                    .Parameters.AddWithValue("@typ", readSubConfig.Typ)
                    .Parameters.AddWithValue("@istaktiv", readSubConfig.istAktiv)
                    .Parameters.AddWithValue("@refsName", readSubConfig.refsName)
                    ' The DB number key comes from the sub config's own refDBNumber, not from its
                    ' parent, so a sub config whose refDBNumber differs from its parent's DBNumber
                    ' is stored under that other read base and loads with it.
                    .Parameters.AddWithValue("@refdbnumber", readSubConfig.refDBNumber)
                    .Parameters.AddWithValue("@refdk", readSubConfig.refDKsName)
                    CurrentRowCount = .ExecuteNonQuery

                    If CurrentRowCount = 0 Then
                        .CommandText = strInsertCmd
                        CurrentRowCount = .ExecuteNonQuery
                    End If
                    rowCount += CurrentRowCount
                Next

            End With

            Return rowCount
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            With sqliteDBCommand
                ReleaseSqliteObjects(.Connection, sqliteDBCommand, Nothing)
            End With
        End Try

    End Function

#End Region

#Region "XAML"

    ''' <summary>
    ''' Returns how many schema rows with this sName were deleted: 0 when none matched, -1 when the
    ''' delete failed.
    ''' </summary>
    Public Overrides Function DeleteSchemaBySName(sName As String) As Integer
        Dim sqliteDBCommand As New SqliteCommand()
        Try

            With sqliteDBCommand
                .Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

                .CommandText = String.Format("DELETE FROM {0} WHERE sName=@sName", SchemaTables.XAML.ToString())
                .Parameters.Clear()
                .Parameters.AddWithValue("@sName", sName)

                ' Returning from inside the Try still runs Finally, so the connection is released
                ' after the count is taken.
                Return .ExecuteNonQuery
            End With


        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            With sqliteDBCommand
                ReleaseSqliteObjects(.Connection, sqliteDBCommand, Nothing)
            End With
        End Try

    End Function

    ''' <summary>
    ''' Returns every XAML schema row sorted by Bez; on error the rows read so far are returned and
    ''' the error is logged.
    ''' </summary>
    Public Overrides Function LoadSchemataXAML(Optional BackUP As Boolean = False, Optional isOnline As Boolean = False) As ObservableCollection(Of clsSchemaXAML)
        LoadSchemataXAML = New ObservableCollection(Of clsSchemaXAML)

        Dim sqliteDBCommand As New SqliteCommand()
        Dim sqliteDBDataReader As SqliteDataReader = Nothing

        Try

            With sqliteDBCommand
                .CommandText = String.Format("Select * FROM {0} ORDER BY Bez", SchemaTables.XAML.ToString())
                .Parameters.Clear()
                .Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
                sqliteDBDataReader = .ExecuteReader()
            End With

            Do While sqliteDBDataReader.Read()
                Dim newSXAML = New clsSchemaXAML
                If Not IsDBNull(sqliteDBDataReader("Bez")) Then newSXAML.bez = sqliteDBDataReader("Bez").ToString
                If Not IsDBNull(sqliteDBDataReader("sName")) Then newSXAML.sName = sqliteDBDataReader("sName").ToString()
                ' Comparing with DBNull.Value has the same effect as the IsDBNull checks above; a
                ' NULL bXAML leaves the property at its default.
                If Not (sqliteDBDataReader("bXAML")).Equals(DBNull.Value) Then newSXAML.bXAML = sqliteDBDataReader("bXAML").ToString
                LoadSchemataXAML.Add(newSXAML)
                newSXAML = Nothing
            Loop

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            With sqliteDBCommand
                ReleaseSqliteObjects(.Connection, sqliteDBCommand, Nothing)
            End With
        End Try
    End Function

    ''' <summary>
    ''' Upserts one schema keyed by sName and returns 1 when the statements ran, without checking
    ''' how many rows the INSERT affected, or -1 on error; an optional caller connection lets the
    ''' write share that connection.
    ''' </summary>
    Public Overrides Function schreibeSchemaXAML(SchemaXAML As clsSchemaXAML, Optional DBConn As DbConnection = Nothing) As Integer
        Dim sqliteDBCommand As New SqliteCommand()

        Try

            With sqliteDBCommand
                .CommandText = String.Format("UPDATE {0} SET bez=@bez, bXAML=@bXAML where sName=@sName", SchemaTables.XAML.ToString())
                .Parameters.Clear()
                .Parameters.AddWithValue("@bez", SchemaXAML.bez)
                .Parameters.AddWithValue("@bXAML", SchemaXAML.bXAML)
                .Parameters.AddWithValue("@sName", SchemaXAML.sName)
                If DBConn Is Nothing Then
                    .Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
                Else
                    ' A connection that is not a SqliteConnection makes DirectCast throw, which is
                    ' logged and returns -1.
                    .Connection = DirectCast(DBConn, SqliteConnection)
                End If
                Dim rowCount = .ExecuteNonQuery
                ' A zero count means no row has this sName yet, so the same three parameters are
                ' reused to insert it.
                If rowCount = 0 Then
                    .CommandText = String.Format("INSERT INTO {0} (bez,bXAML,sName) VALUES (@bez,@bXAML,@sName)", SchemaTables.XAML.ToString())
                    .ExecuteNonQuery()
                End If
            End With

            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            With sqliteDBCommand
                ' Only a connection created in this method is released; a connection passed in
                ' stays open and remains the caller's to close.
                If DBConn Is Nothing Then
                    ReleaseSqliteObjects(.Connection, sqliteDBCommand, Nothing)
                Else
                    ReleaseSqliteObjects(Nothing, sqliteDBCommand, Nothing)
                End If
            End With
        End Try

    End Function

#End Region


End Class
