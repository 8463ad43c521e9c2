' Loads and saves configuration records in SQL Server: websocket connectors with their read and
' write mappings, web schemas, and named system values. Every method opens its own connection
' through GetNewSqlConnection, runs one statement or an update-then-insert pair, and hands
' connection, command and reader to ReleaseSQLObjects in Finally. Exceptions are logged through
' modLogWrapperDB.LogError and not rethrown. Loaders then return whatever they had collected,
' possibly nothing, and writers return -1. LoadWebsocketConnector drives
' LoadWebsocketConnectorReads and LoadWebsocketConnectorWrites, calling each once per connector
' row with that connector's SNAME as the REFHOST key.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports SiMon_Classes
Imports GarroDor

Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase

    ''' <summary>
    ''' Builds one clsHostWebsocketConnector per row of TWebsocketConnector and attaches its read
    ''' and write mappings. If a row fails partway, the connectors already added are still returned,
    ''' so the caller can get a partial list rather than an empty one.
    ''' </summary>
    Public Overrides Function LoadWebsocketConnector() As System.Collections.ObjectModel.ObservableCollection(Of SiMon_Classes.clsHostWebsocketConnector)
        Dim lstDOs = New ObservableCollection(Of clsHostWebsocketConnector)
        Dim cmd = New SqlCommand
        Dim reader As SqlDataReader = Nothing
        Try
            ' No ORDER BY is used, so the collection follows whatever row order the server
            ' returns.
            cmd.CommandText = "SELECT * FROM TWebsocketConnector"
            cmd.Parameters.Clear()
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            reader = cmd.ExecuteReader
            Dim DO1 As clsHostWebsocketConnector = New clsHostWebsocketConnector
            While reader.Read
                DO1 = New clsHostWebsocketConnector
                ' ID is converted without a DBNull check, so a NULL ID throws, the loop ends and
                ' only earlier rows are kept.
                DO1.ID = Convert.ToInt32(reader("ID"))
                ' Flags are read as text and turned into Boolean by the SQLStringToBool extension;
                ' a NULL column leaves the property at its default.
                If Not IsDBNull(reader("ACTIVE")) Then DO1.Active = reader("ACTIVE").ToString.SQLStringToBool
                If Not IsDBNull(reader("CHANNEL")) Then DO1.Channel = reader("CHANNEL").ToString
                If Not IsDBNull(reader("FORCEROUTER")) Then DO1.ForceRouter = reader("FORCEROUTER").ToString.SQLStringToBool
                If Not IsDBNull(reader("ISREMOTECONNECTION")) Then DO1.IsRemoteConnection = reader("ISREMOTECONNECTION").ToString.SQLStringToBool
                If Not IsDBNull(reader("NETWORK")) Then DO1.Network = reader("NETWORK").ToString
                If Not IsDBNull(reader("PORT")) Then DO1.Port = Convert.ToInt32(reader("PORT"))
                If Not IsDBNull(reader("SNAME")) Then DO1.sName = reader("SNAME").ToString
                If Not IsDBNull(reader("TARGET")) Then DO1.Target = reader("TARGET").ToString

                ' Both child loaders run while this reader is still open. Each obtains a separate
                ' connection from GetNewSqlConnection, so every connector row costs two more round
                ' trips. Their List results are copied into new ObservableCollections.
                DO1.Reads = New ObservableCollection(Of clsHostWebsocketRead)(LoadWebsocketConnectorReads(DO1.sName))
                DO1.Writes = New ObservableCollection(Of clsHostWebsocketWrite)(LoadWebsocketConnectorWrites(DO1.sName))

                lstDOs.Add(DO1)
            End While
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, reader)
        End Try
        Return lstDOs
    End Function

    ''' <summary>
    ''' Returns the TWebsocketConnectorRead rows whose REFHOST equals refsname. The list is empty
    ''' when nothing matches, and partial or empty if an error occurs.
    ''' </summary>
    Public Overrides Function LoadWebsocketConnectorReads(refsname As String) As List(Of clsHostWebsocketRead)
        Dim lstDOs = New List(Of clsHostWebsocketRead)
        Dim cmd = New SqlCommand
        Dim reader As SqlDataReader = Nothing
        Try
            cmd.CommandText = "SELECT * FROM TWebsocketConnectorRead WHERE REFHOST=@REFHOST"
            cmd.Parameters.Clear()
            ' The host name is bound as a parameter rather than concatenated into the SQL text.
            cmd.Parameters.AddWithValue("@REFHOST", refsname)
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            reader = cmd.ExecuteReader
            Dim DO1 As clsHostWebsocketRead = New clsHostWebsocketRead
            While reader.Read
                DO1 = New clsHostWebsocketRead
                DO1.ID = Convert.ToInt32(reader("ID"))
                If Not IsDBNull(reader("ACTIVE")) Then DO1.Active = reader("ACTIVE").ToString.SQLStringToBool
                If Not IsDBNull(reader("DKNEWNAME")) Then DO1.DKNewName = reader("DKNEWNAME").ToString
                If Not IsDBNull(reader("REFDKSNAME")) Then DO1.refDKSName = reader("REFDKSNAME").ToString
                If Not IsDBNull(reader("REFHOST")) Then DO1.refHost = reader("REFHOST").ToString
                lstDOs.Add(DO1)
            End While
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, reader)
        End Try
        Return lstDOs
    End Function

    ''' <summary>
    ''' Same mapping as LoadWebsocketConnectorReads, applied to TWebsocketConnectorWrite; both
    ''' tables share the column set ID, ACTIVE, DKNEWNAME, REFDKSNAME and REFHOST.
    ''' </summary>
    Public Overrides Function LoadWebsocketConnectorWrites(refsname As String) As List(Of clsHostWebsocketWrite)
        Dim lstDOs = New List(Of clsHostWebsocketWrite)
        Dim cmd = New SqlCommand
        Dim reader As SqlDataReader = Nothing
        Try
            cmd.CommandText = "SELECT * FROM TWebsocketConnectorWrite WHERE REFHOST=@REFHOST"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@REFHOST", refsname)
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            reader = cmd.ExecuteReader
            Dim DO1 As clsHostWebsocketWrite = New clsHostWebsocketWrite
            While reader.Read
                DO1 = New clsHostWebsocketWrite
                DO1.ID = Convert.ToInt32(reader("ID"))
                If Not IsDBNull(reader("ACTIVE")) Then DO1.Active = reader("ACTIVE").ToString.SQLStringToBool
                If Not IsDBNull(reader("DKNEWNAME")) Then DO1.DKNewName = reader("DKNEWNAME").ToString
                If Not IsDBNull(reader("REFDKSNAME")) Then DO1.refDKSName = reader("REFDKSNAME").ToString
                If Not IsDBNull(reader("REFHOST")) Then DO1.refHost = reader("REFHOST").ToString
                lstDOs.Add(DO1)
            End While
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, reader)
        End Try
        Return lstDOs
    End Function


    ''' <summary>
    ''' Returns the number of deleted rows: 0 when no schema has that sName, more than 1 if the name
    ''' is stored several times, and -1 after a logged error.
    ''' </summary>
    Public Overrides Function DeleteWWWSchemaBySName(sName As String) As Integer
        Dim cmd As SqlCommand = New SqlCommand
        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            cmd.CommandText = "DELETE FROM TWWWSchema WHERE sName=@sName"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)
            Return cmd.ExecuteNonQuery
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd)
        End Try
    End Function

    ''' <summary>
    ''' Always returns an object, never Nothing. With no matching row, or after an error, it is a
    ''' fresh clsWWWSchema holding defaults. With several matches, each row overwrites the same
    ''' object, so the last row read wins.
    ''' </summary>
    Public Overrides Function LoadWWWSchemataBySName(sName As String) As clsWWWSchema
        Dim SC = New clsWWWSchema
        Dim cmd As SqlCommand = New SqlCommand
        Dim reader As SqlDataReader = Nothing
        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            cmd.CommandText = "Select * FROM TWWWSchema where sName=@sName"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)

            reader = cmd.ExecuteReader
            While reader.Read
                ' ID is read as Int64 here, while LoadWWWSchemata converts the same column with
                ' ToInt32.
                If Not IsDBNull(reader("ID")) Then SC.ID = Convert.ToInt64(reader("ID"))
                If Not IsDBNull(reader("Bez")) Then SC.bez = reader("Bez").ToString
                If Not IsDBNull(reader("sName")) Then SC.sName = reader("sName").ToString
                If Not IsDBNull(reader("bHTML")) Then SC.bHTML = reader("bHTML").ToString
            End While
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, reader)
        End Try
        Return SC
    End Function

    ''' <summary>
    ''' Returns every schema sorted by Bez.
    ''' </summary>
    Public Overrides Function LoadWWWSchemata(Optional isOnline As Boolean = False) As ObservableCollection(Of clsWWWSchema)
        Dim lstDOs = New ObservableCollection(Of clsWWWSchema)
        Dim cmd As SqlCommand = New SqlCommand
        Dim reader As SqlDataReader = Nothing
        Try
            cmd.CommandText = "Select * FROM TWWWSchema"
            ' The sort clause is appended to the base SELECT, so the statement sent is "Select *
            ' FROM TWWWSchema ORDER BY Bez".
            cmd.CommandText = cmd.CommandText & " ORDER BY Bez"
            cmd.Parameters.Clear()
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            reader = cmd.ExecuteReader
            Dim DO1 As clsWWWSchema = New clsWWWSchema
            While reader.Read
                DO1 = New clsWWWSchema
                ' ID has no DBNull check here, so a NULL ID ends the load with the rows read so
                ' far.
                DO1.ID = Convert.ToInt32(reader("ID"))
                If Not IsDBNull(reader("Bez")) Then DO1.bez = reader("Bez").ToString
                If Not IsDBNull(reader("sName")) Then DO1.sName = reader("sName").ToString
                If Not IsDBNull(reader("bHTML")) Then DO1.bHTML = reader("bHTML").ToString
                lstDOs.Add(DO1)
            End While
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, reader)
        End Try
        Return lstDOs
    End Function

    ''' <summary>
    ''' Upserts by sName: the UPDATE runs first and the INSERT only when no row was changed. For a
    ''' new sName, the UPDATE returns 0 and the INSERT returns 1. For an existing one, the UPDATE
    ''' count is returned. -1 means a logged error.
    ''' </summary>
    Public Overrides Function schreibeWWWSchema(Schema As clsWWWSchema) As Integer
        Dim cmd As SqlCommand = New SqlCommand
        Dim iAsw As Integer = 0
        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            cmd.CommandText = "UPDATE TWWWSchema SET bez=@bez, bHTML=@bHTML  where sName=@sName"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@bez", Schema.bez)
            cmd.Parameters.AddWithValue("@bHTML", Schema.bHTML)
            cmd.Parameters.AddWithValue("@sName", Schema.sName)
            iAsw = cmd.ExecuteNonQuery
            If iAsw = 0 Then
                ' The INSERT reuses the three parameters already bound for the UPDATE; only the
                ' command text changes.
                cmd.CommandText = "INSERT INTO TWWWSchema (bez,bHTML,sName) VALUES (@bez,@bHTML,@sName)"
                iAsw = cmd.ExecuteNonQuery
            End If

            Return iAsw
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd)
        End Try
    End Function

    ''' <summary>
    ''' Same update-then-insert pattern keyed by bez. The table comes from
    ''' SIMON.TableNames.getXNSystemNameByConnType, and the connection is opened with the same
    ''' ConnType, so the table name and the database are chosen together.
    ''' </summary>
    Public Overrides Function schreibeXNSystem(xnSys As clsXNSystem, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Dim cmd As SqlCommand = New SqlCommand
        Dim iAsw As Integer = 0

        Try
            cmd.Connection = GetNewSqlConnection(ConnType, True, "")
            ' The table name is formatted into the SQL text because SQL parameters cannot stand
            ' for identifiers; the values themselves stay parameters.
            cmd.CommandText = String.Format("UPDATE {0} SET werttext=@werttext, wertnr=@wertnr where bez=@bez", SIMON.TableNames.getXNSystemNameByConnType(ConnType))
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@werttext", xnSys.WERTTEXT)
            cmd.Parameters.AddWithValue("@wertnr", xnSys.WERTNR)
            cmd.Parameters.AddWithValue("@bez", xnSys.BEZ)

            iAsw = cmd.ExecuteNonQuery
            If iAsw = 0 Then
                ' The INSERT reuses the @werttext, @wertnr and @bez values already added for the
                ' UPDATE.
                cmd.CommandText = String.Format("INSERT INTO {0} (werttext,wertnr,bez) VALUES (@werttext,@wertnr,@bez)", SIMON.TableNames.getXNSystemNameByConnType(ConnType))
                iAsw = cmd.ExecuteNonQuery
            End If
            Return iAsw
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd)
        End Try
    End Function

    ''' <summary>
    ''' History counterpart of schreibeXNSystem. It defaults to the History connection and resolves
    ''' its table through the same name lookup. It returns the affected row count, or -1 on error.
    ''' </summary>
    Public Overrides Function schreibeXNSystemHistory(xnSys As clsXNSystemHistory, Optional ConnType As DBConnectionType = DBConnectionType.History) As Integer
        Dim cmd As SqlCommand = New SqlCommand
        Dim iAsw As Integer = 0

        Try
            cmd.Connection = GetNewSqlConnection(ConnType, True, "")
            cmd.CommandText = String.Format("Update {0} SET wertnr=@wertnr, werttext=@werttext where bez=@bez", SIMON.TableNames.getXNSystemNameByConnType(ConnType))
            cmd.Parameters.AddWithValue("@bez", xnSys.BEZ)
            cmd.Parameters.AddWithValue("@wertnr", xnSys.WERTNR)
            cmd.Parameters.AddWithValue("@werttext", xnSys.WERTTEXT)
            iAsw = cmd.ExecuteNonQuery
            If iAsw = 0 Then
                ' Runs only when the UPDATE matched no bez. Column order differs from
                ' schreibeXNSystem, but the names bind the values, so the order does not matter.
                cmd.CommandText = String.Format("INSERT INTO {0} (bez, wertnr, werttext) VALUES (@bez, @wertnr, @werttext)", SIMON.TableNames.getXNSystemNameByConnType(ConnType))
                iAsw = cmd.ExecuteNonQuery
            End If
            Return iAsw
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd)
        End Try
    End Function

    ''' <summary>
    ''' Reads every row of the system table chosen by ConnType, defaulting to Config, and returns
    ''' the values as stored. Nothing is decrypted here.
    ''' </summary>
    Public Overrides Function LoadXNSystem(Optional ConnType As DBConnectionType = DBConnectionType.Config) As ObservableCollection(Of clsXNSystem)
        Dim lstDOs = New ObservableCollection(Of clsXNSystem)
        Dim cmd As SqlCommand = New SqlCommand
        Dim reader As SqlDataReader = Nothing
        Try
            cmd.CommandText = String.Format("SELECT * FROM {0}", SIMON.TableNames.getXNSystemNameByConnType(ConnType))

            cmd.Connection = GetNewSqlConnection(ConnType, True, "")
            reader = cmd.ExecuteReader

            Dim DO1 As clsXNSystem
            While reader.Read
                DO1 = New clsXNSystem
                DO1.ID = Convert.ToInt32(reader("ID"))
                If Not IsDBNull(reader("BEZ")) Then DO1.BEZ = reader("BEZ").ToString
                If Not IsDBNull(reader("WERTTEXT")) Then DO1.WERTTEXT = reader("WERTTEXT").ToString
                ' WERTNR is widened to Int64; a NULL leaves the property's default value.
                If Not IsDBNull(reader("WERTNR")) Then DO1.WERTNR = Convert.ToInt64(reader("WERTNR"))
                ' IsCrypted is only set to True when BEZ appears in XNSystemToCrypt; otherwise it
                ' keeps whatever default clsXNSystem gives it.
                If XNSystemToCrypt.Contains(DO1.BEZ) Then DO1.IsCrypted = True
                lstDOs.Add(DO1)
            End While
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, reader)
        End Try
        Return lstDOs
    End Function

    ''' <summary>
    ''' Same loading and IsCrypted marking as LoadXNSystem, but it produces clsXNSystemHistory
    ''' objects and defaults to the History connection.
    ''' </summary>
    Public Overrides Function LoadXNSystemHistory(Optional ConnType As DBConnectionType = DBConnectionType.History) As ObservableCollection(Of clsXNSystemHistory)
        Dim lstDOs = New ObservableCollection(Of clsXNSystemHistory)
        Dim cmd As SqlCommand = New SqlCommand
        Dim reader As SqlDataReader = Nothing
        Try
            cmd.CommandText = String.Format("SELECT * FROM {0}", SIMON.TableNames.getXNSystemNameByConnType(ConnType))

            cmd.Connection = GetNewSqlConnection(ConnType, True, "")
            reader = cmd.ExecuteReader

            Dim DO1 As clsXNSystemHistory
            While reader.Read
                DO1 = New clsXNSystemHistory
                DO1.ID = Convert.ToInt32(reader("ID"))
                If Not IsDBNull(reader("BEZ")) Then DO1.BEZ = reader("BEZ").ToString
                If Not IsDBNull(reader("WERTTEXT")) Then DO1.WERTTEXT = reader("WERTTEXT").ToString
                If Not IsDBNull(reader("WERTNR")) Then DO1.WERTNR = Convert.ToInt64(reader("WERTNR"))
                If XNSystemToCrypt.Contains(DO1.BEZ) Then DO1.IsCrypted = True
                lstDOs.Add(DO1)
            End While
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, reader)
        End Try
        Return lstDOs
    End Function

End Class
