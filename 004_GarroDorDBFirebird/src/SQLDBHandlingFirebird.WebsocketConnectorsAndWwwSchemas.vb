' Reads and writes websocket connector settings, their read and write mappings, web schemas and
' system values in a Firebird configuration database. Every method opens its own connection with
' GetNewFBConnection and hands the connection, command and reader back to ReleaseFBObjects in a
' Finally block, so no connection outlives a single call. Mapping rows are tied to a connector by
' storing the connector's sName in REFHOST. Loading a connector therefore pulls its reads and
' writes through that value, and deleting a connector clears both mapping tables the same way.
' Write and delete methods return affected row counts or -1 on error, while load methods return
' whatever was collected before an error.
Imports FirebirdSql.Data.FirebirdClient
Imports SiMon_Classes
Imports GarroDor.DB
Imports System.Collections.ObjectModel

Partial Public Class SQLDBHandlingFirebird
    Inherits SIMON.SQLDBHandlingBase

    ''' <summary>
    ''' Replaces the whole write mapping set for one host: every existing row whose REFHOST equals
    ''' refsname is deleted first, then each entry of inputWrites is stored. The result counts only
    ''' the stored rows, so three writes give 3, and an empty list still clears the host and returns
    ''' 0. If a statement fails midway, the rows already written stay in place and -1 is returned.
    ''' </summary>
    Public Overrides Function schreibeWebsocketConnectorWrites(ByVal inputWrites As List(Of clsHostWebsocketWrite), ByVal refsname As String) As Integer
        Dim functionReturnValue As Integer = 0
        ' --- Variablendeklation fÃ¼r Datenbankabfrage
        Dim cmdDB As New FbCommand

        Try
            ' The delete runs before the loop, so rows for this host that are missing from
            ' inputWrites do not survive. It uses its own connection, and its count is not added
            ' to the result.
            Me.DeleteWebsocketConnectorWrites(refsname)

            cmdDB.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")
            ' Firebird's UPDATE OR INSERT with MATCHING updates the row having the same REFDKSNAME
            ' and REFHOST pair, or inserts a new one. Two input entries with the same pair end up
            ' as one row, yet each still adds 1 to the count.
            cmdDB.CommandText = "UPDATE OR INSERT INTO TWebsocketConnectorWrite " &
                    "(ACTIVE,DKNEWNAME,REFDKSNAME,REFHOST) " &
                    "VALUES (@ACTIVE,@DKNEWNAME,@REFDKSNAME,@REFHOST) MATCHING (REFDKSNAME,REFHOST)"

            For Each Write As clsHostWebsocketWrite In inputWrites
                ' The same command is reused for each entry, so the parameters are cleared before
                ' the current entry's values are bound.
                cmdDB.Parameters.Clear()
                ' BoolToDBString turns the flag into the string form kept in ACTIVE, which the
                ' load methods read back with FBStringToBool.
                cmdDB.Parameters.AddWithValue("@ACTIVE", BoolToDBString(Write.Active))
                cmdDB.Parameters.AddWithValue("@DKNEWNAME", Write.DKNewName)
                cmdDB.Parameters.AddWithValue("@REFDKSNAME", Write.refDKSName)
                cmdDB.Parameters.AddWithValue("@REFHOST", Write.refHost)

                functionReturnValue += cmdDB.ExecuteNonQuery
            Next
        Catch ex As Exception
            ' ErrorMessage
            LogError(ex, True, False)
            functionReturnValue = -1
        Finally
            ' Runs on both success and failure, so the connection opened above is always handed
            ' back.
            Me.ReleaseFBObjects(cmdDB.Connection, cmdDB, Nothing)
        End Try

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Removes one connector and its mappings in three separate steps, each on its own connection:
    ''' the TWebsocketConnector row by SNAME, then its read rows and its write rows, matched through
    ''' REFHOST. The steps are not wrapped in a shared transaction. The result adds up the rows
    ''' removed by all three; for example, 1 connector row, 2 reads and 4 writes return 7.
    ''' </summary>
    Public Overrides Function DeleteWebsocketConnector(WebsocketConnector As clsHostWebsocketConnector) As Integer
        Dim functionReturnValue As Integer = 0

        Dim commandDB As New FbCommand
        Dim intCount As Integer = 0

        Try
            ' --- Verbindung zur Datenbank wird erstellt
            commandDB.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")

            commandDB.CommandText = "DELETE" + " " +
                        "FROM TWebsocketConnector" + " " +
                        "WHERE SNAME=@SNAME"
            commandDB.Parameters.Clear()
            commandDB.Parameters.AddWithValue("@SNAME", WebsocketConnector.sName)
            intCount += commandDB.ExecuteNonQuery

            ' The connector's sName is the value the mapping tables hold in REFHOST, which is why
            ' it is passed as the reference name here.
            intCount += Me.DeleteWebsocketConnectorReads(WebsocketConnector.sName)
            intCount += Me.DeleteWebsocketConnectorWrites(WebsocketConnector.sName)

            functionReturnValue = intCount
        Catch ex As Exception
            LogError(ex, True, False)
            functionReturnValue = -1
        Finally
            Me.ReleaseFBObjects(commandDB.Connection, commandDB, Nothing)
        End Try

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Deletes every read mapping whose REFHOST equals refsname and returns the row count. A name
    ''' that matches nothing returns 0, and -1 signals an error.
    ''' </summary>
    Public Overrides Function DeleteWebsocketConnectorReads(refsname As String) As Integer
        Dim functionReturnValue As Integer = 0
        Dim RowsAffected As Integer = 0

        ' --- Variablendeklation fÃ¼r Datenbankabfrage
        Dim cmdDB As New FbCommand

        Try
            cmdDB.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")
            cmdDB.CommandText = "DELETE FROM TWebsocketConnectorRead WHERE REFHOST=@REFHOST"
            cmdDB.Parameters.Clear()
            cmdDB.Parameters.AddWithValue("@REFHOST", refsname)

            RowsAffected = cmdDB.ExecuteNonQuery
            functionReturnValue = RowsAffected
        Catch ex As Exception
            ' ErrorMessage
            LogError(ex, True, False)
            functionReturnValue = -1
        Finally
            Me.ReleaseFBObjects(cmdDB.Connection, cmdDB, Nothing)
        End Try

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Works like DeleteWebsocketConnectorReads, but on the write mapping table. It is also called
    ''' by schreibeWebsocketConnectorWrites before that method re-inserts the host's rows.
    ''' </summary>
    Public Overrides Function DeleteWebsocketConnectorWrites(refsname As String) As Integer
        Dim functionReturnValue As Integer = 0
        Dim RowsAffected As Integer = 0

        ' --- Variablendeklation fÃ¼r Datenbankabfrage
        Dim cmdDB As New FbCommand

        Try
            cmdDB.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")
            cmdDB.CommandText = "DELETE FROM TWebsocketConnectorWrite WHERE REFHOST=@REFHOST"
            cmdDB.Parameters.Clear()
            cmdDB.Parameters.AddWithValue("@REFHOST", refsname)

            RowsAffected = cmdDB.ExecuteNonQuery
            functionReturnValue = RowsAffected
        Catch ex As Exception
            ' ErrorMessage
            LogError(ex, True, False)
            functionReturnValue = -1
        Finally
            Me.ReleaseFBObjects(cmdDB.Connection, cmdDB, Nothing)
        End Try

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Builds every connector from TWebsocketConnector, including its reads and writes. For each
    ''' row, two more queries run, each opening its own connection while this reader is still open.
    ''' On error the connectors gathered so far are returned, with no error value.
    ''' </summary>
    Public Overrides Function LoadWebsocketConnector() As ObservableCollection(Of clsHostWebsocketConnector)
        Dim functionReturnValue As New ObservableCollection(Of clsHostWebsocketConnector)
        Dim cmdDB As New FbCommand
        Dim readDB As FbDataReader = Nothing
        Dim tmpWWW As New clsHostWebsocketConnector

        Try
            cmdDB.CommandText = "SELECT * FROM TWebsocketConnector"
            cmdDB.Parameters.Clear()
            cmdDB.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")
            readDB = cmdDB.ExecuteReader

            While readDB.Read
                ' A fresh object is created for each row so that entries already added to the
                ' collection are not overwritten by later rows.
                Dim newWWW As New clsHostWebsocketConnector()

                newWWW.id = Convert.ToInt32(readDB("ID"))
                tmpWWW = newWWW

                ' Nullable columns are only assigned when they hold a value, so DBNull leaves the
                ' property at the default that clsHostWebsocketConnector gives it.
                If Not IsDBNull(readDB("ACTIVE")) Then tmpWWW.Active = readDB("ACTIVE").ToString.FBStringToBool()
                If Not IsDBNull(readDB("CHANNEL")) Then tmpWWW.Channel = readDB("CHANNEL").ToString()
                If Not IsDBNull(readDB("FORCEROUTER")) Then tmpWWW.ForceRouter = readDB("FORCEROUTER").ToString.FBStringToBool()
                If Not IsDBNull(readDB("ISREMOTECONNECTION")) Then tmpWWW.IsRemoteConnection = readDB("ISREMOTECONNECTION").ToString.FBStringToBool()
                If Not IsDBNull(readDB("NETWORK")) Then tmpWWW.Network = readDB("NETWORK").ToString()
                If Not IsDBNull(readDB("PORT")) Then tmpWWW.Port = Convert.ToInt32(readDB("PORT"))
                If Not IsDBNull(readDB("SNAME")) Then tmpWWW.sName = readDB("SNAME").ToString()
                If Not IsDBNull(readDB("TARGET")) Then tmpWWW.Target = readDB("TARGET").ToString()

                ' Reads and writes are looked up by the connector's sName, read just above. If
                ' SNAME was null, the lookup uses whatever default sName holds.
                tmpWWW.Reads = New ObservableCollection(Of clsHostWebsocketRead)(Me.LoadWebsocketConnectorReads(tmpWWW.sName))
                tmpWWW.Writes = New ObservableCollection(Of clsHostWebsocketWrite)(Me.LoadWebsocketConnectorWrites(tmpWWW.sName))

                functionReturnValue.Add(tmpWWW)
            End While
        Catch ex As Exception
            ' ErrorMessage
            LogError(ex, True, False)
        Finally
            Me.ReleaseFBObjects(cmdDB.Connection, cmdDB, readDB)
        End Try

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Returns all read mappings whose REFHOST equals refsname, in the order the database yields
    ''' them. A failure is logged and ends the list early instead of raising an error.
    ''' </summary>
    Public Overrides Function LoadWebsocketConnectorReads(refsname As String) As List(Of clsHostWebsocketRead)
        Dim functionReturnValue As New List(Of clsHostWebsocketRead)
        Dim cmdDB As New FbCommand
        Dim readDB As FbDataReader = Nothing
        Dim tmpRead As New clsHostWebsocketRead

        Try
            cmdDB.CommandText = "SELECT * FROM TWebsocketConnectorRead WHERE REFHOST=@REFHOST"
            cmdDB.Parameters.Clear()
            cmdDB.Parameters.AddWithValue("@REFHOST", refsname)

            cmdDB.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")
            readDB = cmdDB.ExecuteReader

            While readDB.Read
                ' A new instance for each row keeps every list entry a separate object.
                Dim newRead As New clsHostWebsocketRead()

                newRead.id = Convert.ToInt32(readDB("ID"))
                tmpRead = newRead

                If Not IsDBNull(readDB("ACTIVE")) Then tmpRead.Active = readDB("ACTIVE").ToString.FBStringToBool()
                If Not IsDBNull(readDB("DKNEWNAME")) Then tmpRead.DKNewName = readDB("DKNEWNAME").ToString()
                If Not IsDBNull(readDB("REFDKSNAME")) Then tmpRead.refDKSName = readDB("REFDKSNAME").ToString()
                If Not IsDBNull(readDB("REFHOST")) Then tmpRead.refHost = readDB("REFHOST").ToString()

                functionReturnValue.Add(tmpRead)
            End While
        Catch ex As Exception
            ' ErrorMessage
            LogError(ex, True, False)
        Finally
            Me.ReleaseFBObjects(cmdDB.Connection, cmdDB, readDB)
        End Try

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Mirrors LoadWebsocketConnectorReads, but for TWebsocketConnectorWrite, and maps the same
    ''' four optional columns plus ID.
    ''' </summary>
    Public Overrides Function LoadWebsocketConnectorWrites(refsname As String) As List(Of clsHostWebsocketWrite)
        Dim functionReturnValue As New List(Of clsHostWebsocketWrite)
        Dim cmdDB As New FbCommand
        Dim readDB As FbDataReader = Nothing
        Dim tmpWrite As New clsHostWebsocketWrite

        Try
            cmdDB.CommandText = "SELECT * FROM TWebsocketConnectorWrite WHERE REFHOST=@REFHOST"
            cmdDB.Parameters.Clear()
            cmdDB.Parameters.AddWithValue("@REFHOST", refsname)

            cmdDB.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")
            readDB = cmdDB.ExecuteReader

            While readDB.Read
                Dim newWrite As New clsHostWebsocketWrite()

                newWrite.id = Convert.ToInt32(readDB("ID"))
                tmpWrite = newWrite

                If Not IsDBNull(readDB("ACTIVE")) Then tmpWrite.Active = readDB("ACTIVE").ToString.FBStringToBool()
                If Not IsDBNull(readDB("DKNEWNAME")) Then tmpWrite.DKNewName = readDB("DKNEWNAME").ToString()
                If Not IsDBNull(readDB("REFDKSNAME")) Then tmpWrite.refDKSName = readDB("REFDKSNAME").ToString()
                If Not IsDBNull(readDB("REFHOST")) Then tmpWrite.refHost = readDB("REFHOST").ToString()

                functionReturnValue.Add(tmpWrite)
            End While
        Catch ex As Exception
            ' ErrorMessage
            LogError(ex, True, False)
        Finally
            Me.ReleaseFBObjects(cmdDB.Connection, cmdDB, readDB)
        End Try

        Return functionReturnValue
    End Function


    ''' <summary>
    ''' Removes the schema rows whose sName matches and returns how many went. Zero means no match
    ''' and -1 an error.
    ''' </summary>
    Public Overrides Function DeleteWWWSchemaBySName(sName As String) As Integer
        Dim functionReturnValue As Integer = 0
        Dim RowsAffected As Integer = 0

        ' --- Variablendeklation fÃ¼r Datenbankabfrage
        Dim cmdDB As New FbCommand

        Try
            cmdDB.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")
            cmdDB.CommandText = "DELETE FROM TWWWSchema WHERE sName=@sName"
            cmdDB.Parameters.Clear()
            cmdDB.Parameters.AddWithValue("@sName", sName)

            RowsAffected = cmdDB.ExecuteNonQuery
            functionReturnValue = RowsAffected
        Catch ex As Exception
            ' ErrorMessage
            LogError(ex, True, False)
            functionReturnValue = -1
        Finally
            Me.ReleaseFBObjects(cmdDB.Connection, cmdDB, Nothing)
        End Try

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Loads one schema by sName into a single object. If several rows match, each later row
    ''' overwrites the fields set by the one before. If none match, or an error occurs, a new
    ''' clsWWWSchema with default values is returned rather than Nothing.
    ''' </summary>
    Public Overrides Function LoadWWWSchemataBySName(sName As String) As clsWWWSchema
        Dim functionReturnValue As New clsWWWSchema
        Dim cmdDB As New FbCommand
        Dim readDB As FbDataReader = Nothing

        Try
            cmdDB.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")
            cmdDB.CommandText = "Select * FROM TWWWSchema where sName=@sName"
            cmdDB.Parameters.Clear()
            cmdDB.Parameters.AddWithValue("@sName", sName)

            readDB = cmdDB.ExecuteReader

            While readDB.Read
                ' Here ID is read as Int64 and checked for DBNull, unlike the bulk loader below.
                If Not IsDBNull(readDB("ID")) Then functionReturnValue.ID = Convert.ToInt64(readDB("ID"))
                If Not IsDBNull(readDB("Bez")) Then functionReturnValue.bez = (readDB("Bez")).ToString
                If Not IsDBNull(readDB("sName")) Then functionReturnValue.sName = (readDB("sName")).ToString
                If Not IsDBNull(readDB("bHTML")) Then functionReturnValue.bHTML = (readDB("bHTML")).ToString
            End While

        Catch ex As Exception
            ' ErrorMessage
            LogError(ex, True, False)
        Finally
            Me.ReleaseFBObjects(cmdDB.Connection, cmdDB, readDB)
        End Try

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Returns all schemas sorted by Bez. The isOnline argument is not consulted by this body.
    ''' </summary>
    Public Overrides Function LoadWWWSchemata(Optional isOnline As Boolean = False) As ObservableCollection(Of clsWWWSchema)
        Dim functionReturnValue As New ObservableCollection(Of clsWWWSchema)
        Dim cmdDB As New FbCommand
        Dim readDB As FbDataReader = Nothing
        Dim tmpWWW As New clsWWWSchema

        Try
            ' The ORDER BY is appended separately, so this base query can be used without sorting.
            cmdDB.CommandText = "Select * FROM TWWWSchema"
            cmdDB.CommandText &= " ORDER BY Bez"
            cmdDB.Parameters.Clear()

            cmdDB.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")
            readDB = cmdDB.ExecuteReader

            While readDB.Read
                Dim newWWW As New clsWWWSchema()

                newWWW.id = Convert.ToInt32(readDB("ID"))
                tmpWWW = newWWW
                If Not IsDBNull(readDB("Bez")) Then tmpWWW.bez = (readDB("Bez")).ToString
                If Not IsDBNull(readDB("sName")) Then tmpWWW.sName = (readDB("sName")).ToString
                If Not IsDBNull(readDB("bHTML")) Then tmpWWW.bHTML = (readDB("bHTML")).ToString

                functionReturnValue.Add(tmpWWW)
            End While
        Catch ex As Exception
            ' ErrorMessage
            LogError(ex, True, False)
        Finally
            Me.ReleaseFBObjects(cmdDB.Connection, cmdDB, readDB)
        End Try

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Saves a schema keyed by sName: an UPDATE is tried first, and only if it touches no row is a
    ''' new row inserted. A new sName returns 1 from the insert. An existing name returns the number
    ''' of rows updated, which can be more than 1 if the name repeats.
    ''' </summary>
    Public Overrides Function schreibeWWWSchema(Schema As clsWWWSchema) As Integer
        Dim functionReturnValue As Integer = 0
        Dim cmdDB As New FbCommand
        Dim RowsAffected As Integer = 0

        Try
            cmdDB.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")
            cmdDB.CommandText = "UPDATE TWWWSchema SET bez=@bez, bHTML=@bHTML  where sName=@sName"
            cmdDB.Parameters.Clear()
            cmdDB.Parameters.AddWithValue("@bez", Schema.bez)
            cmdDB.Parameters.AddWithValue("@bHTML", Schema.bHTML)
            cmdDB.Parameters.AddWithValue("@sName", Schema.sName)

            RowsAffected = cmdDB.ExecuteNonQuery()
            If RowsAffected = 0 Then
                ' Parameters are not cleared, so the INSERT reuses the @bez, @bHTML and @sName
                ' values bound for the UPDATE.
                cmdDB.CommandText = "INSERT INTO TWWWSchema (bez,bHTML,sName) VALUES (@bez,@bHTML,@sName)"
                RowsAffected = cmdDB.ExecuteNonQuery()
            End If
            functionReturnValue = RowsAffected
        Catch ex As Exception
            ' ErrorMessage
            LogError(ex, True, False)
            functionReturnValue = -1
        Finally
            Me.ReleaseFBObjects(cmdDB.Connection, cmdDB, Nothing)
        End Try

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Saves a system value keyed by bez. The update-then-insert pattern is the same as in
    ''' schreibeWWWSchema, but here ConnType picks both the database connection and the table name.
    ''' That keeps the value in the table that belongs to the chosen connection.
    ''' </summary>
    Public Overrides Function schreibeXNSystem(xnSys As clsXNSystem, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Dim functionReturnValue As Integer = 0
        Dim cmdDB As New FbCommand
        Dim RowsAffected As Integer = 0

        Try
            cmdDB.Connection = Me.GetNewFBConnection(ConnType, True, "")
            ' The table name cannot be passed as a parameter, so it is inserted into the SQL text
            ' from TableNames.getXNSystemNameByConnType. Only the values travel as parameters.
            cmdDB.CommandText = $"UPDATE {SIMON.TableNames.getXNSystemNameByConnType(ConnType)} SET werttext=@werttext, wertnr=@wertnr where bez=@bez"
            cmdDB.Parameters.Clear()
            cmdDB.Parameters.AddWithValue("@werttext", xnSys.WERTTEXT)
            cmdDB.Parameters.AddWithValue("@wertnr", xnSys.WERTNR)
            cmdDB.Parameters.AddWithValue("@bez", xnSys.BEZ)

            RowsAffected = cmdDB.ExecuteNonQuery
            If RowsAffected = 0 Then
                ' The same table name is computed again, so the insert goes into the same table
                ' the update tried. The bound parameters carry over to it as well.
                cmdDB.CommandText = $"INSERT INTO {SIMON.TableNames.getXNSystemNameByConnType(ConnType)} (werttext,wertnr,bez) VALUES (@werttext,@wertnr,@bez)"
                RowsAffected = cmdDB.ExecuteNonQuery
            End If
            functionReturnValue = RowsAffected
        Catch ex As Exception
            ' ErrorMessage
            LogError(ex, True, False)
            functionReturnValue = -1
        Finally
            Me.ReleaseFBObjects(cmdDB.Connection, cmdDB, Nothing)
        End Try

        Return functionReturnValue
    End Function
End Class
