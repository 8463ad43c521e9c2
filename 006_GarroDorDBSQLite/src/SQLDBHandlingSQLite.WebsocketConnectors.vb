' Stores websocket connector settings and each connector's read and write item lists in the SQLite
' config database, and deletes WWW schema rows by name. Saving a connector first updates or
' inserts its main row, keyed by SNAME. It then passes the reads and writes to helpers that delete
' every child row whose REFHOST equals that sName and add the given items again. Loading walks the
' main table and fetches each connector's reads and writes by that same sName, so sName is the
' link between parent and child rows. Each method opens its own connection and releases it in
' Finally; errors are logged and returned as -1 for writes and deletes, and as a partial
' collection for loads.
Imports Microsoft.Data.Sqlite
Imports SiMon_Classes
Imports System.Linq
Imports System.Collections.ObjectModel

Partial Public Class SQLDBHandlingSQLite
    Inherits SIMON.SQLDBHandlingBase

#Region "Websocket Connector"

    ''' <summary>
    ''' Create or update a Websocket Connector data
    ''' </summary>
    ''' <param name="WebsocketConnector"></param>
    ''' <returns>1 if all rows were written, otherwise 0; -1 on error</returns>
    Public Overrides Function schreibeWebsocketConnector(ByVal WebsocketConnector As clsHostWebsocketConnector) As Integer
        ' One command object serves both the UPDATE and the fallback INSERT, so the parameters
        ' bound below are shared by both statements.
        Dim dbCommand As New SqliteCommand

        Try
            ' Child rows are written by helpers that open their own connections, and nothing here
            ' wraps the main row and the children in one transaction, so a failure in one step
            ' leaves the earlier steps written.
            dbCommand.Connection = Me.GetNewSqliteConnection(DBConnectionType.Config, True, "")
            ' Only the table name is formatted into the SQL text, because parameters cannot name a
            ' table; every value goes through a parameter.
            dbCommand.CommandText = String.Format("UPDATE {0} set " &
                                                  "ACTIVE=@ACTIVE," &
                                                  "CHANNEL=@CHANNEL," &
                                                  "FORCEROUTER=@FORCEROUTER," &
                                                  "ISREMOTECONNECTION=@ISREMOTECONNECTION," &
                                                  "NETWORK=@NETWORK," &
                                                  "PORT=@PORT," &
                                                  "TARGET=@TARGET " &
                                                  "where SNAME=@SNAME", "TWebsocketConnector")

            dbCommand.Parameters.Clear()
            ' Booleans are stored as DB strings via BoolToDBString and are turned back into
            ' booleans with FBStringToBool when loading.
            dbCommand.Parameters.AddWithValue("@ACTIVE", WebsocketConnector.Active.BoolToDBString)
            dbCommand.Parameters.AddWithValue("@CHANNEL", WebsocketConnector.Channel)
            dbCommand.Parameters.AddWithValue("@FORCEROUTER", WebsocketConnector.ForceRouter.BoolToDBString)
            dbCommand.Parameters.AddWithValue("@ISREMOTECONNECTION", WebsocketConnector.IsRemoteConnection.BoolToDBString)
            dbCommand.Parameters.AddWithValue("@NETWORK", WebsocketConnector.Network)
            dbCommand.Parameters.AddWithValue("@PORT", WebsocketConnector.Port)
            dbCommand.Parameters.AddWithValue("@TARGET", WebsocketConnector.Target)
            dbCommand.Parameters.AddWithValue("@SNAME", WebsocketConnector.sName)

            Dim dbRowsAffected As Integer = dbCommand.ExecuteNonQuery
            ' Zero affected rows means no row has this SNAME yet, so the same command is switched
            ' to an INSERT that reuses the parameters already bound, since the parameter names
            ' match.
            If dbRowsAffected = 0 Then
                dbCommand.CommandText = String.Format("INSERT INTO {0} (ACTIVE,CHANNEL,FORCEROUTER,ISREMOTECONNECTION,NETWORK,PORT,TARGET,SNAME) VALUES (@ACTIVE,@CHANNEL,@FORCEROUTER,@ISREMOTECONNECTION,@NETWORK,@PORT,@TARGET,@SNAME)",
                                                      "TWebsocketConnector")
                dbRowsAffected = dbCommand.ExecuteNonQuery
            End If

            'Now the Write and Read items

            Dim readList As List(Of clsHostWebsocketRead) = WebsocketConnector.Reads.ToList
            Dim writeList As List(Of clsHostWebsocketWrite) = WebsocketConnector.Writes.ToList

            ' Each helper replaces all children of this sName and returns the number of rows it
            ' wrote, or -1 if it failed.
            Dim dbRowsReadsAffected As Integer = schreibeWebsocketConnectorReads(readList, WebsocketConnector.sName)
            Dim dbRowsWritesAffected As Integer = schreibeWebsocketConnectorWrites(writeList, WebsocketConnector.sName)

            ' The main row counts as written only when exactly one row changed; a count of 2 (two
            ' rows sharing the SNAME) makes this False.
            Dim rowMainOK As Boolean = dbRowsAffected = 1
            ' Example: 3 reads and 2 writes need the helpers to return 3 and 2. With empty lists
            ' both counts are 0 and the check passes, unless a helper fails and returns -1.
            Dim rowReadsOK As Boolean = dbRowsReadsAffected = readList.Count
            Dim rowWritesOK As Boolean = dbRowsWritesAffected = writeList.Count

            ' Returns 1 when AllTrue accepts the three checks and 0 otherwise; -1 comes only from
            ' the Catch, which separates a thrown error from a mismatched row count.
            Return If(AllTrue(rowMainOK, rowReadsOK, rowWritesOK), 1, 0)
        Catch ex As Exception
            ' The error is logged and the caller gets -1. Rows already written before the
            ' exception stay in the table.
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ' Runs on success and on error, so the connection and command are released even after
            ' an early Return.
            Me.ReleaseSqliteObjects(dbCommand.Connection, dbCommand, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Updates or Inserts the websocket reads to the table
    ''' </summary>
    ''' <param name="inputReads">The reads to modify</param>
    ''' <param name="refsname">The reference host sName</param>
    ''' <returns>The affected rows</returns>
    Public Overrides Function schreibeWebsocketConnectorReads(ByVal inputReads As List(Of clsHostWebsocketRead), ByVal refsname As String) As Integer
        ' Running total of affected rows, which the caller compares with the list count.
        Dim dbReturn As Integer = 0
        Dim dbCommand As New SqliteCommand

        Try

            'First delete all items for the Link
            DeleteWebsocketConnectorReads(refsname)

            ' The delete just before has removed every row with REFHOST = refsname, and its result
            ' is not checked. For items whose refHost equals refsname, the UPDATE therefore
            ' usually matches nothing and the item goes on to the INSERT.
            dbCommand.Connection = Me.GetNewSqliteConnection(DBConnectionType.Config, True, "")
            ' The UPDATE identifies an item by the pair REFDKSNAME and REFHOST, and rewrites only
            ' ACTIVE and DKNEWNAME.
            dbCommand.CommandText = String.Format("UPDATE {0} set " &
                                          "ACTIVE=@ACTIVE," &
                                          "DKNEWNAME=@DKNEWNAME WHERE REFDKSNAME=@REFDKSNAME AND REFHOST=@REFHOST",
                                          "TWebsocketConnectorRead")

            'Loop over all
            For Each aWriteItem In inputReads
                ' Parameters are rebuilt for each item so that values from the previous item do
                ' not carry over.
                dbCommand.Parameters.Clear()
                dbCommand.Parameters.AddWithValue("@ACTIVE", aWriteItem.Active.BoolToDBString)
                dbCommand.Parameters.AddWithValue("@DKNEWNAME", aWriteItem.DKNewName)
                dbCommand.Parameters.AddWithValue("@REFDKSNAME", aWriteItem.refDKSName)
                dbCommand.Parameters.AddWithValue("@REFHOST", aWriteItem.refHost)

                Dim dbRowsAffected As Integer = 0
                dbRowsAffected = dbCommand.ExecuteNonQuery
                ' Once an UPDATE misses, CommandText is set to the INSERT and is never reset, so
                ' every later item in the loop runs the INSERT directly.
                If dbRowsAffected = 0 Then
                    dbCommand.CommandText = String.Format("INSERT INTO {0} (ACTIVE,DKNEWNAME,REFDKSNAME,REFHOST) VALUES (@ACTIVE,@DKNEWNAME,@REFDKSNAME,@REFHOST)",
                                                      "TWebsocketConnectorRead")
                    dbRowsAffected = dbCommand.ExecuteNonQuery
                End If
                ' Example: three items that are each inserted add 1 each, giving 3, which matches
                ' readList.Count in schreibeWebsocketConnector.
                dbReturn += dbRowsAffected
            Next


        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            ' Returns -1 even if some items were already written; those rows stay in the table.
            Return -1
        Finally
            Me.ReleaseSqliteObjects(dbCommand.Connection, dbCommand, Nothing)
        End Try

        ' Reached only when no exception occurred; the value is the sum of the affected rows over
        ' all items.
        Return dbReturn

    End Function

    ''' <summary>
    ''' Updates or Inserts the websocket writes to the table
    ''' </summary>
    ''' <param name="inputWrites">The writes to modify</param>
    ''' <param name="refsname">The reference host sName</param>
    ''' <returns>The affected rows</returns>
    Public Overrides Function schreibeWebsocketConnectorWrites(ByVal inputWrites As List(Of clsHostWebsocketWrite), ByVal refsname As String) As Integer
        ' Sum of affected rows for the writes, built the same way as for the reads but against
        ' TWebsocketConnectorWrite.
        Dim dbReturn As Integer = 0
        Dim dbCommand As New SqliteCommand

        Try
            'First delete all items for the Link
            DeleteWebsocketConnectorWrites(refsname)

            ' All write rows of refsname were deleted just before on a separate connection, so
            ' items matching refsname are normally inserted rather than updated.
            dbCommand.Connection = Me.GetNewSqliteConnection(DBConnectionType.Config, True, "")
            ' The write table is keyed by REFDKSNAME and REFHOST, just like the read table.
            dbCommand.CommandText = String.Format("UPDATE {0} set " &
                                          "ACTIVE=@ACTIVE," &
                                          "DKNEWNAME=@DKNEWNAME WHERE REFDKSNAME=@REFDKSNAME AND REFHOST=@REFHOST",
                                                  "TWebsocketConnectorWrite")

            'Loop over all
            For Each aWriteItem In inputWrites
                dbCommand.Parameters.Clear()
                dbCommand.Parameters.AddWithValue("@ACTIVE", aWriteItem.Active.BoolToDBString)
                dbCommand.Parameters.AddWithValue("@DKNEWNAME", aWriteItem.DKNewName)
                dbCommand.Parameters.AddWithValue("@REFDKSNAME", aWriteItem.refDKSName)
                dbCommand.Parameters.AddWithValue("@REFHOST", aWriteItem.refHost)

                Dim dbRowsAffected As Integer = 0
                dbRowsAffected = dbCommand.ExecuteNonQuery
                ' As with the reads, the first miss switches CommandText to the INSERT for the
                ' rest of the loop.
                If dbRowsAffected = 0 Then
                    dbCommand.CommandText = String.Format("INSERT INTO {0} (ACTIVE,DKNEWNAME,REFDKSNAME,REFHOST) VALUES (@ACTIVE,@DKNEWNAME,@REFDKSNAME,@REFHOST)",
                                                      "TWebsocketConnectorWrite")
                    dbRowsAffected = dbCommand.ExecuteNonQuery
                End If
                ' The caller compares this sum with writeList.Count to decide whether the save
                ' fully succeeded.
                dbReturn += dbRowsAffected
            Next

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            ' A failure after some inserts returns -1, and the rows written so far are kept.
            Return -1
        Finally
            Me.ReleaseSqliteObjects(dbCommand.Connection, dbCommand, Nothing)
        End Try
        Return dbReturn

    End Function

    ''' <summary>
    ''' Delete a WebsocketConnector
    ''' </summary>
    ''' <param name="WebsocketConnector"></param>
    ''' <returns>The affected rows</returns>
    Public Overrides Function DeleteWebsocketConnector(ByVal WebsocketConnector As clsHostWebsocketConnector) As Integer
        Dim dbCommand As New SqliteCommand
        ' Adds the main-row delete and both child deletes together. Example: 1 connector row plus
        ' 4 reads plus 2 writes gives 7.
        Dim deleteCount As Integer = 0
        Try
            dbCommand.Connection = Me.GetNewSqliteConnection(DBConnectionType.Config, True, "")
            dbCommand.CommandText = String.Format("DELETE FROM {0} WHERE SNAME=@SNAME", "TWebsocketConnector")
            dbCommand.Parameters.Clear()
            dbCommand.Parameters.AddWithValue("@SNAME", WebsocketConnector.sName)
            deleteCount += dbCommand.ExecuteNonQuery

            ' The child deletes report failure as -1 instead of throwing, and that -1 is added
            ' into the total (1 + -1 + 2 = 2). Only an exception in this method returns -1.
            deleteCount += DeleteWebsocketConnectorReads(WebsocketConnector.sName)
            deleteCount += DeleteWebsocketConnectorWrites(WebsocketConnector.sName)

            Return deleteCount
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            Me.ReleaseSqliteObjects(dbCommand.Connection, dbCommand, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Delete the Reads for a Hosts
    ''' </summary>
    ''' <param name="refsname">The reference host sName</param>
    ''' <returns>The change count</returns>
    Public Overrides Function DeleteWebsocketConnectorReads(ByVal refsname As String) As Integer
        Dim dbCommand As New SqliteCommand
        Try
            dbCommand.Connection = Me.GetNewSqliteConnection(DBConnectionType.Config, True, "")
            ' Removes every read row linked to the host name. The save helper also calls this
            ' before it writes the reads again.
            dbCommand.CommandText = String.Format("DELETE FROM {0} WHERE REFHOST=@REFHOST", "TWebsocketConnectorRead")
            dbCommand.Parameters.Clear()
            dbCommand.Parameters.AddWithValue("@REFHOST", refsname)
            Return dbCommand.ExecuteNonQuery
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            Me.ReleaseSqliteObjects(dbCommand.Connection, dbCommand, Nothing)
        End Try
    End Function

    ''' <summary>
    '''  Delete the Writes for a Hosts
    ''' </summary>
    ''' <param name="refsname">The reference host sName</param>
    ''' <returns>The change count</returns>
    Public Overrides Function DeleteWebsocketConnectorWrites(ByVal refsname As String) As Integer
        Dim dbCommand As New SqliteCommand
        Try
            dbCommand.Connection = Me.GetNewSqliteConnection(DBConnectionType.Config, True, "")
            ' Removes every write row linked to the host name. The result is the number of deleted
            ' rows, 0 when there are none, or -1 on error.
            dbCommand.CommandText = String.Format("DELETE FROM {0} WHERE REFHOST=@REFHOST", "TWebsocketConnectorWrite")
            dbCommand.Parameters.Clear()
            dbCommand.Parameters.AddWithValue("@REFHOST", refsname)
            Return dbCommand.ExecuteNonQuery
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            Me.ReleaseSqliteObjects(dbCommand.Connection, dbCommand, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Get all Websocked connectors
    ''' </summary>
    ''' <returns>All Websocked connectors</returns>
    Public Overrides Function LoadWebsocketConnector() As ObservableCollection(Of clsHostWebsocketConnector)
        Dim collection = New ObservableCollection(Of clsHostWebsocketConnector)

        Dim dbCommand As New SqliteCommand
        Dim dbReader As SqliteDataReader = Nothing

        Try
            ' SELECT * is used and each column is then read by name, so the order of columns in
            ' the table does not matter.
            dbCommand.CommandText = String.Format("SELECT * FROM {0}", "TWebsocketConnector")
            dbCommand.Parameters.Clear()
            dbCommand.Connection = Me.GetNewSqliteConnection(DBConnectionType.Config, True, "")

            dbReader = dbCommand.ExecuteReader
            ' This first instance is replaced on the first row, and each row builds a fresh
            ' object, so each entry added to the collection is a separate object.
            Dim newAdapter As New clsHostWebsocketConnector
            While dbReader.Read
                Dim NewWebsocketConnector = New clsHostWebsocketConnector
                ' ID is converted without a DBNull check, unlike the other columns, so a NULL ID
                ' throws and ends the load.
                NewWebsocketConnector.ID = Convert.ToInt32(dbReader("ID"))
                newAdapter = NewWebsocketConnector

                ' A NULL column leaves the default value of the new object in place.
                If Not PortingFromFramework.IsDBNull(dbReader("ACTIVE")) Then newAdapter.Active = dbReader("ACTIVE").ToString.FBStringToBool
                If Not PortingFromFramework.IsDBNull(dbReader("CHANNEL")) Then newAdapter.Channel = dbReader("CHANNEL").ToString
                If Not PortingFromFramework.IsDBNull(dbReader("FORCEROUTER")) Then newAdapter.ForceRouter = dbReader("FORCEROUTER").ToString.FBStringToBool
                If Not PortingFromFramework.IsDBNull(dbReader("ISREMOTECONNECTION")) Then newAdapter.IsRemoteConnection = dbReader("ISREMOTECONNECTION").ToString.FBStringToBool
                If Not PortingFromFramework.IsDBNull(dbReader("NETWORK")) Then newAdapter.Network = dbReader("NETWORK").ToString
                If Not PortingFromFramework.IsDBNull(dbReader("PORT")) Then newAdapter.Port = Convert.ToInt32(dbReader("PORT"))
                If Not PortingFromFramework.IsDBNull(dbReader("SNAME")) Then newAdapter.sName = dbReader("SNAME").ToString
                If Not PortingFromFramework.IsDBNull(dbReader("TARGET")) Then newAdapter.Target = dbReader("TARGET").ToString

                'Now Load the Reads and Writes
                newAdapter.Reads = New ObservableCollection(Of clsHostWebsocketRead)(LoadWebsocketConnectorReads(newAdapter.sName))
                newAdapter.Writes = New ObservableCollection(Of clsHostWebsocketWrite)(LoadWebsocketConnectorWrites(newAdapter.sName))
                collection.Add(newAdapter)
            End While
        Catch ex As Exception
            ' The error is logged and not rethrown; the collection is returned with the connectors
            ' read before the failure.
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            Me.ReleaseSqliteObjects(dbCommand.Connection, dbCommand, Nothing)
        End Try
        ' The result may be empty, either because the table has no rows or because the first read
        ' failed.
        Return collection
    End Function

    ''' <summary>
    ''' Loads all Reads of a Websocket Connector from a Host
    ''' </summary>
    ''' <param name="refsname">The reference host sName</param>
    ''' <returns></returns>
    Public Overrides Function LoadWebsocketConnectorReads(refsname As String) As List(Of clsHostWebsocketRead)
        Dim collection = New List(Of clsHostWebsocketRead)

        Dim dbCommand As New SqliteCommand
        Dim dbReader As SqliteDataReader = Nothing

        Try
            ' Selects only the rows whose REFHOST equals the given host name, which is the link
            ' set when the reads were saved.
            dbCommand.CommandText = String.Format("SELECT * FROM {0} WHERE REFHOST=@REFHOST", "TWebsocketConnectorRead")
            dbCommand.Parameters.Clear()
            dbCommand.Parameters.AddWithValue("@REFHOST", refsname)
            dbCommand.Connection = Me.GetNewSqliteConnection(DBConnectionType.Config, True, "")

            dbReader = dbCommand.ExecuteReader
            ' Replaced on each row with a newly built object, so no entry in the list is shared
            ' with another.
            Dim newAdapter As New clsHostWebsocketRead
            While dbReader.Read
                Dim NewWebsocketConnectorRead = New clsHostWebsocketRead
                ' ID is read without a DBNull check, so a NULL ID would throw and end the load
                ' early.
                NewWebsocketConnectorRead.ID = Convert.ToInt32(dbReader("ID"))
                newAdapter = NewWebsocketConnectorRead

                If Not PortingFromFramework.IsDBNull(dbReader("ACTIVE")) Then newAdapter.Active = dbReader("ACTIVE").ToString.FBStringToBool
                If Not PortingFromFramework.IsDBNull(dbReader("DKNEWNAME")) Then newAdapter.DKNewName = dbReader("DKNEWNAME").ToString
                If Not PortingFromFramework.IsDBNull(dbReader("REFDKSNAME")) Then newAdapter.refDKSName = dbReader("REFDKSNAME").ToString
                If Not PortingFromFramework.IsDBNull(dbReader("REFHOST")) Then newAdapter.refHost = dbReader("REFHOST").ToString
                ' Columns that are NULL keep the defaults of clsHostWebsocketRead.
                collection.Add(newAdapter)
            End While
        Catch ex As Exception
            ' Errors are logged and swallowed, so the caller receives the items loaded so far, or
            ' an empty list.
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            Me.ReleaseSqliteObjects(dbCommand.Connection, dbCommand, Nothing)
        End Try
        Return collection
    End Function

    ''' <summary>
    ''' Loads all Writes of a Websocket Connector from a Host
    ''' </summary>
    ''' <param name="refsname">The reference host sName</param>
    ''' <returns></returns>
    Public Overrides Function LoadWebsocketConnectorWrites(refsname As String) As List(Of clsHostWebsocketWrite)
        Dim collection = New List(Of clsHostWebsocketWrite)

        Dim dbCommand As New SqliteCommand
        Dim dbReader As SqliteDataReader = Nothing

        Try
            ' Loads the write rows for a host with the same pattern as the reads, filtering
            ' TWebsocketConnectorWrite on REFHOST.
            dbCommand.CommandText = String.Format("SELECT * FROM {0} WHERE REFHOST=@REFHOST", "TWebsocketConnectorWrite")
            dbCommand.Parameters.Clear()
            dbCommand.Parameters.AddWithValue("@REFHOST", refsname)

            dbCommand.Connection = Me.GetNewSqliteConnection(DBConnectionType.Config, True, "")

            dbReader = dbCommand.ExecuteReader
            Dim newAdapter As New clsHostWebsocketWrite
            While dbReader.Read
                Dim NewWebsocketConnectorWrite = New clsHostWebsocketWrite
                NewWebsocketConnectorWrite.ID = Convert.ToInt32(dbReader("ID"))
                newAdapter = NewWebsocketConnectorWrite

                If Not PortingFromFramework.IsDBNull(dbReader("ACTIVE")) Then newAdapter.Active = dbReader("ACTIVE").ToString.FBStringToBool
                If Not PortingFromFramework.IsDBNull(dbReader("DKNEWNAME")) Then newAdapter.DKNewName = dbReader("DKNEWNAME").ToString
                If Not PortingFromFramework.IsDBNull(dbReader("REFDKSNAME")) Then newAdapter.refDKSName = dbReader("REFDKSNAME").ToString
                If Not PortingFromFramework.IsDBNull(dbReader("REFHOST")) Then newAdapter.refHost = dbReader("REFHOST").ToString
                ' Each row adds a new clsHostWebsocketWrite, and NULL columns keep that object's
                ' defaults.
                collection.Add(newAdapter)
            End While
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            Me.ReleaseSqliteObjects(dbCommand.Connection, dbCommand, Nothing)
        End Try
        Return collection
    End Function

#End Region

#Region "WWWSchema"

    ''' <summary>
    ''' Deletes every TWWWSCHEMA row whose sName matches. It returns the number of rows removed, 0
    ''' when none match, or -1 after logging an error.
    ''' </summary>
    Public Overrides Function DeleteWWWSchemaBySName(sName As String) As Integer
        Dim dbCommand As New SqliteCommand
        Try
            dbCommand.Connection = Me.GetNewSqliteConnection(DBConnectionType.Config, True, "")
            dbCommand.CommandText = String.Format("DELETE FROM {0} WHERE sName=@sName", "TWWWSCHEMA")
            dbCommand.Parameters.Clear()
            dbCommand.Parameters.AddWithValue("@sName", sName)
            Return dbCommand.ExecuteNonQuery
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            Me.ReleaseSqliteObjects(dbCommand.Connection, dbCommand, Nothing)
        End Try
    End Function

#End Region

#Region "Reports"

#End Region

End Class
