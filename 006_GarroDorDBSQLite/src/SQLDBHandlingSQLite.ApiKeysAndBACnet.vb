' Stores API keys and BACnet configuration in SQLite and reads them back. Readers map each row of
' TAPIKEYS, TCONFIGBACNETPROP, TCONFIGBACNETSERVERPROP, TCONFIGBACNETTRANSPORT or xnsystemconfig
' into an object, and leave a property unset when its column is NULL. Writers either update and
' then insert, or run a statement from SQLiteUpsertBuilder. Each method builds its own command,
' takes a fresh connection from GetNewSqliteConnection and releases both in Finally, so no
' connection stays open between calls. The two BACnet property readers link each row to a data
' configuration by looking up refDK in the shared _newDataConfigCache, so that cache must be
' filled before these reads if the links are to resolve.
Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports Microsoft.Data.Sqlite
Imports SiMon_Classes
Imports SiMon_Common
Imports SIMON

Partial Public Class SQLDBHandlingSQLite
    Inherits SQLDBHandlingBase


#Region "Key Functions"
    ''' <summary>
    ''' Runs the given command and turns each row into a clsApiKey. If the caller set no connection,
    ''' a new one is opened here. On an exception the error is logged and the keys read so far are
    ''' still returned, so a failure looks like a short or empty list rather than an error.
    ''' </summary>
    Private Function ReadKeysFromCommand(sql_command As Microsoft.Data.Sqlite.SqliteCommand) As IEnumerable(Of clsApiKey)

        Dim myCol As New ObservableCollection(Of clsApiKey)
        Dim dr As Microsoft.Data.Sqlite.SqliteDataReader = Nothing
        Try
            ' The If keeps a connection the caller already attached. DeleteExpiredKeys passes a
            ' command without one, which takes the GetNewSqliteConnection branch.
            With sql_command
                ' Open a new connection if none is available
                .Connection = If(.Connection, Me.GetNewSqliteConnection())
                ' Execute the command
                dr = sql_command.ExecuteReader
            End With

            While dr.Read
                Dim actKey As New clsApiKey

                If Not IsDBNull(dr.Item("id")) Then actKey.ID = dr.Item("id")
                If Not IsDBNull(dr.Item("apikey")) Then actKey.Key = dr.Item("apikey").ToString
                If Not IsDBNull(dr.Item("validfrom")) Then actKey.ValidFrom = Convert.ToDateTime(dr.Item("validfrom"))
                If Not IsDBNull(dr.Item("validto")) Then actKey.ValidTo = Convert.ToDateTime(dr.Item("validto"))
                ' Any nonzero value counts as active, so a stored 2 gives True and only 0 gives
                ' False.
                If Not IsDBNull(dr.Item("isactive")) Then actKey.IsActive = If(CInt(dr.Item("isactive")) = 0, False, True)
                If Not IsDBNull(dr.Item("name")) Then actKey.SName = dr.Item("name").ToString
                If Not IsDBNull(dr.Item("description")) Then actKey.Description = dr.Item("description").ToString
                If Not IsDBNull(dr.Item("access")) Then actKey.Access = dr.Item("access")
                myCol.Add(actKey)

            End While

        Catch ex As Exception
            LogError(ex)
        Finally
            ' The command's connection is handed to ReleaseSqliteObjects together with the reader,
            ' whether the caller supplied it or it was opened above.
            ReleaseSqliteObjects(sql_command.Connection, sql_command, dr)
        End Try


        Return myCol
    End Function

    ''' <summary>
    ''' Tries an UPDATE by ID first. If no row matches, as for a new key whose ID is not yet in the
    ''' table, it inserts instead, writes the generated ID back into key.ID and returns it. On
    ''' success it returns the key's ID; on any exception it returns -1.
    ''' </summary>
    Public Overrides Function UpsertApiKeyReturningID(key As clsApiKey) As Integer
        Dim result As Integer
        Dim sql_command As New Microsoft.Data.Sqlite.SqliteCommand

        Try
            ' build new update statement with parameters
            sql_command.CommandText = "UPDATE TAPIKEYS SET name=@name, description=@description, isactive=@isactive, validfrom=@validfrom, validto=@validto, apikey=@apikey, access=@access where id=@id"
            ' The parameters are filled once and shared by both statements. The INSERT simply
            ' ignores @id, so the database assigns the new ID.
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@id", key.ID)
            sql_command.Parameters.AddWithValue("@name", key.SName)
            sql_command.Parameters.AddWithValue("@description", key.Description)
            sql_command.Parameters.AddWithValue("@isactive", If(key.IsActive, 1, 0))
            sql_command.Parameters.AddWithValue("@validfrom", key.ValidFrom)
            sql_command.Parameters.AddWithValue("@validto", key.ValidTo)
            sql_command.Parameters.AddWithValue("@apikey", key.Key)
            sql_command.Parameters.AddWithValue("@access", key.Access)

            ' Open a new connection
            sql_command.Connection = Me.GetNewSqliteConnection()
            ' Execute the command
            result = sql_command.ExecuteNonQuery()

            ' after update: check if it failed because of a missing ID or new ID
            If result = 0 Then
                ' no update => insert and return the new ID
                sql_command.CommandText = "INSERT INTO TAPIKEYS (name, description, isactive, validfrom, validto, apikey, access) " &
                    "VALUES (@name, @description, @isactive, @validfrom, @validto, @apikey, @access) returning id"
                ' The INSERT runs on the same command and connection as the UPDATE. The "returning
                ' id" clause makes ExecuteScalar yield the new row's id, which is converted
                ' implicitly from Object to Integer.
                Dim insertedID As Integer = sql_command.ExecuteScalar()
                key.ID = insertedID
                Return insertedID
            Else
                ' A nonzero count means the row with this ID existed, so the ID the caller passed
                ' in is returned unchanged.
                Return key.ID
            End If

        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ReleaseSqliteObjects(sql_command.Connection, sql_command)
        End Try

    End Function

    ''' <summary>
    ''' Deletes the row whose ID matches key.ID and returns the number of rows affected: 1 when it
    ''' was removed, 0 when no such ID exists, and -1 when an exception was logged.
    ''' </summary>
    Public Overrides Function DeleteSingleApiKey(key As clsApiKey) As Integer
        Dim result As Integer
        Dim sql_command As New Microsoft.Data.Sqlite.SqliteCommand

        Try
            sql_command.CommandText = "DELETE FROM TAPIKEYS WHERE ID = @id"
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@id", key.ID)
            ' Open a new connection
            sql_command.Connection = Me.GetNewSqliteConnection()
            ' Execute the command
            result = sql_command.ExecuteNonQuery()
            Return result

        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ReleaseSqliteObjects(sql_command.Connection, sql_command)
        End Try
    End Function


    ''' <summary>
    ''' Loads every key, keeps those whose IsExpired is true and deletes them one at a time. Each
    ''' delete opens its own connection. The count includes only deletes that report exactly one
    ''' row, so a key already gone (0) or a failed delete (-1) is not counted.
    ''' </summary>
    Public Overrides Function DeleteExpiredKeys() As Integer
        Dim sqlcommand As Microsoft.Data.Sqlite.SqliteCommand = New SqliteCommand
        sqlcommand.CommandText = "SELECT * FROM TAPIKEYS"
        ' The command has no connection, so ReadKeysFromCommand opens one and releases it before
        ' returning. The deletes below therefore never run while the read connection is still in
        ' use.
        Dim cmd = ReadKeysFromCommand(sqlcommand)
        Dim deletcount As Integer = 0
        ' Where is evaluated lazily, but over a collection that has already been filled, so
        ' deleting rows does not disturb the iteration.
        For Each key In cmd.Where(Function(k) k.IsExpired)
            If 1 = DeleteSingleApiKey(key) Then
                deletcount += 1
            End If
        Next
        Return deletcount
    End Function

#End Region

    ''' <summary>
    ''' Reads all BACnet property rows and resolves each one's data configuration from
    ''' _newDataConfigCache via refDK. When _onlyActive is True, only rows that resolve are
    ''' returned.
    ''' </summary>
    Public Overrides Function readConfigBACnetPropfromDB(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsBACnetProperty)
        Dim myCol As New ObservableCollection(Of clsBACnetProperty)
        Dim sql_command As New Microsoft.Data.Sqlite.SqliteCommand
        Dim dr As Microsoft.Data.Sqlite.SqliteDataReader = Nothing

        Try

            sql_command.CommandText = "SELECT * FROM TCONFIGBACNETPROP"
            sql_command.Parameters.Clear()

            ' Open a new connection
            sql_command.Connection = Me.GetNewSqliteConnection()

            ' Execute the command
            dr = sql_command.ExecuteReader

            While dr.Read
                Dim actObject As New clsBACnetProperty

                If Not IsDBNull(dr.Item("ip")) Then actObject.ip = dr.Item("ip").ToString
                If Not IsDBNull(dr.Item("refDK")) Then actObject.refDK = dr.Item("refDK").ToString
                If Not IsDBNull(dr.Item("device")) Then actObject.device = dr.Item("device").ToString
                If Not IsDBNull(dr.Item("instance")) Then actObject.instance = dr.Item("instance").ToString
                If Not IsDBNull(dr.Item("interval")) Then actObject.interval = dr.Item("interval")
                If Not IsDBNull(dr.Item("rw")) Then actObject.rw = dr.Item("rw")

                Try
                    ' A failing lookup is swallowed, so the row is still handled with myDK left
                    ' unset. In that case the row is dropped only when _onlyActive is True.
                    _newDataConfigCache.TryGetValue(actObject.refDK, actObject.myDK)
                Catch ex As Exception
                    ' nothing to do
                End Try


                ' Example: of three rows where one refDK is missing from the cache, False returns
                ' all three and True returns two.
                If _onlyActive = False OrElse actObject.myDK IsNot Nothing Then
                    myCol.Add(actObject)
                End If


            End While

        Catch ex As Exception
            LogError(ex)
        Finally
            ReleaseSqliteObjects(sql_command.Connection, sql_command, dr)
        End Try

        Return myCol

    End Function

    ''' <summary>
    ''' Reads the BACnet server properties sorted by BACnetOrder, with BACnetKey breaking ties. Rows
    ''' whose refDK has no data configuration in the cache are logged and left out, so the result
    ''' can be shorter than the table.
    ''' </summary>
    Public Overrides Function readConfigBACnetServerPropfromDB() As ObservableCollection(Of clsBACnetServerProperty)
        Dim myCol As New ObservableCollection(Of clsBACnetServerProperty)
        Dim sql_command As New Microsoft.Data.Sqlite.SqliteCommand
        Dim dr As Microsoft.Data.Sqlite.SqliteDataReader = Nothing

        Try

            sql_command.CommandText = "SELECT * FROM TCONFIGBACNETSERVERPROP order by BACnetOrder,BACnetKey"
            sql_command.Parameters.Clear()

            ' Open a new connection
            sql_command.Connection = Me.GetNewSqliteConnection()

            ' Execute the command
            dr = sql_command.ExecuteReader

            While dr.Read
                Dim actObject As New clsBACnetServerProperty

                If Not IsDBNull(dr.Item("refDK")) Then actObject.refDK = dr.Item("refDK").ToString
                If Not IsDBNull(dr.Item("BACnetKey")) Then actObject.Key = dr.Item("BACnetKey").ToString
                If Not IsDBNull(dr.Item("BACnetType")) Then actObject.ObjectType = dr.Item("BACnetType")
                If Not IsDBNull(dr.Item("BACnetOrder")) Then actObject.ObjectOrder = dr.Item("BACnetOrder")
                Try
                    ' This is the same swallowed lookup as in readConfigBACnetPropfromDB. Here an
                    ' unresolved row is always rejected by the check below.
                    _newDataConfigCache.TryGetValue(actObject.refDK, actObject.myDK)
                Catch ex As Exception
                    ' nothing to do
                End Try

                If actObject.myDK IsNot Nothing Then
                    myCol.Add(actObject)
                Else
                    ' The same text goes both to LogError and to Trace, once per unresolved row.
                    Dim errtext = "[BACnet Server] wrong Configuration: Missing Datakonfig"
                    LogError(New Exception(errtext))
                    Trace.TraceError(errtext)
                End If

            End While

        Catch ex As Exception
            LogError(ex)
        Finally
            ReleaseSqliteObjects(sql_command.Connection, sql_command, dr)
        End Try

        Return myCol

    End Function

    ''' <summary>
    ''' Returns every transport row as it is stored. Unlike the property readers, it does no cache
    ''' lookup or filtering.
    ''' </summary>
    Public Overrides Function readConfigBACnetTransportfromDB() As ObservableCollection(Of clsBACnetTransport)
        Dim myCol As New ObservableCollection(Of clsBACnetTransport)
        Dim sql_command As New Microsoft.Data.Sqlite.SqliteCommand
        Dim dr As Microsoft.Data.Sqlite.SqliteDataReader = Nothing

        Try

            sql_command.CommandText = "SELECT * FROM TCONFIGBACNETTRANSPORT"
            sql_command.Parameters.Clear()

            ' Open a new connection
            sql_command.Connection = Me.GetNewSqliteConnection()

            ' Execute the command
            dr = sql_command.ExecuteReader

            While dr.Read
                Dim actObject As New clsBACnetTransport

                If Not IsDBNull(dr.Item("sname")) Then actObject.sname = dr.Item("sname").ToString
                If Not IsDBNull(dr.Item("TransportTyp")) Then actObject.TransportTyp = dr.Item("TransportTyp")
                If Not IsDBNull(dr.Item("port")) Then actObject.port = dr.Item("port")
                If Not IsDBNull(dr.Item("localIP")) Then actObject.localIP = dr.Item("localIP").ToString
                If Not IsDBNull(dr.Item("bbmd")) Then actObject.BBMD = dr.Item("bbmd").ToString

                myCol.Add(actObject)

            End While

        Catch ex As Exception
            LogError(ex)
        Finally
            ReleaseSqliteObjects(sql_command.Connection, sql_command, dr)
        End Try

        Return myCol

    End Function

    ''' <summary>
    ''' Collects the werttext value of every xnsystemconfig row whose bez is BACnetServerBBMD. Each
    ''' matching row adds one entry, rows with a NULL werttext are skipped, and no match gives an
    ''' empty list.
    ''' </summary>
    Public Overrides Function readConfigBACnetServerBBMDfromDB() As List(Of String)
        Dim myCol As New List(Of String)
        Dim sql_command As New Microsoft.Data.Sqlite.SqliteCommand
        Dim dr As Microsoft.Data.Sqlite.SqliteDataReader = Nothing

        Try

            sql_command.CommandText = "SELECT * FROM xnsystemconfig WHERE bez='BACnetServerBBMD'"
            sql_command.Parameters.Clear()

            ' Open a new connection
            sql_command.Connection = Me.GetNewSqliteConnection()

            ' Execute the command
            dr = sql_command.ExecuteReader

            While dr.Read
                If Not IsDBNull(dr.Item("werttext")) Then myCol.Add(dr.Item("werttext").ToString)
            End While

        Catch ex As Exception
            LogError(ex)
        Finally
            ReleaseSqliteObjects(sql_command.Connection, sql_command, dr)
        End Try

        Return myCol

    End Function

    ''' <summary>
    ''' Writes one BACnet property using a statement built by SQLiteUpsertBuilder. It returns the
    ''' affected row count from ExecuteNonQuery, or -1 when an exception was logged.
    ''' </summary>
    Public Overrides Function writeConfigBACnetProptoDB(BACnetProperty As clsBACnetProperty) As Integer
        Dim result As Integer
        Dim sql_command As New Microsoft.Data.Sqlite.SqliteCommand
        Try
            ' Create a new connectioni
            sql_command.Connection = Me.GetNewSqliteConnection()

            ' device is registered on its own through AddParameter with a True flag, apart from
            ' the other columns. Each column name given to the builder has a matching @-parameter
            ' below, so adding or renaming a column means changing both places.
            Dim builder = New SQLiteUpsertBuilder("TCONFIGBACNETPROP")
            builder.AddParameter("device", Nothing, True)
            builder.AddParameters({"instance", "refdk", "ip", "interval", "rw"})

            sql_command.CommandText = builder.Build()
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@device", BACnetProperty.device)
            sql_command.Parameters.AddWithValue("@instance", BACnetProperty.instance)
            sql_command.Parameters.AddWithValue("@refdk", BACnetProperty.refDK)
            sql_command.Parameters.AddWithValue("@ip", BACnetProperty.ip)
            sql_command.Parameters.AddWithValue("@interval", BACnetProperty.interval)
            sql_command.Parameters.AddWithValue("@rw", BACnetProperty.rw)
            ' The connection was attached before the statement was built, and the command runs on
            ' it here.
            result = sql_command.ExecuteNonQuery

            Return result


        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ' Release the Sqlite-Objects
            ReleaseSqliteObjects(sql_command.Connection, sql_command)
        End Try

    End Function

    ''' <summary>
    ''' Writes one transport row the same way, with sname registered through AddParameter with the
    ''' True flag. It returns the affected row count, or -1 after logging an exception.
    ''' </summary>
    Public Overrides Function writeConfigBACnetTransporttoDB(BACnetTransport As clsBACnetTransport) As Integer
        Dim result As Integer
        Dim sql_command As New Microsoft.Data.Sqlite.SqliteCommand
        Try
            ' Create a new connectioni
            sql_command.Connection = Me.GetNewSqliteConnection()

            Dim builder = New SQLiteUpsertBuilder("TCONFIGBACNETTRANSPORT")
            ' The builder's column names are lowercase, such as transporttyp and localip, while
            ' the reader uses TransportTyp and localIP. The @-parameter names below follow the
            ' builder's spelling.
            builder.AddParameter("sname", Nothing, True)
            builder.AddParameters({"port", "transporttyp", "localip", "bbmd"})

            sql_command.CommandText = builder.Build()
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@sname", BACnetTransport.sname)
            sql_command.Parameters.AddWithValue("@port", BACnetTransport.port)
            sql_command.Parameters.AddWithValue("@transporttyp", BACnetTransport.TransportTyp)
            sql_command.Parameters.AddWithValue("@localip", BACnetTransport.localIP)
            sql_command.Parameters.AddWithValue("@bbmd", BACnetTransport.BBMD)
            result = sql_command.ExecuteNonQuery

            Return result

        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ' Release the Sqlite-Objects
            ReleaseSqliteObjects(sql_command.Connection, sql_command)
        End Try

    End Function

    ''' <summary>
    ''' Writes one BACnet server property, with refdk registered through AddParameter with the True
    ''' flag. It returns the affected row count, or -1 after logging an exception.
    ''' </summary>
    Public Overrides Function writeConfigBACnetServerProptoDB(BACnetServerProperty As clsBACnetServerProperty) As Integer
        Dim result As Integer
        Dim sql_command As New Microsoft.Data.Sqlite.SqliteCommand
        Try
            ' Create a new connectioni
            sql_command.Connection = Me.GetNewSqliteConnection()

            Dim builder = New SQLiteUpsertBuilder("TCONFIGBACNETSERVERPROP")
            builder.AddParameter("refdk", Nothing, True)
            ' The BACnetKey, BACnetType and BACnetOrder columns that
            ' readConfigBACnetServerPropfromDB reads are written here under lowercase names.
            builder.AddParameters({"bacnetkey", "bacnettype", "bacnetorder"})

            sql_command.CommandText = builder.Build()
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@refdk", BACnetServerProperty.refDK)
            sql_command.Parameters.AddWithValue("@bacnetkey", BACnetServerProperty.Key)
            sql_command.Parameters.AddWithValue("@bacnettype", BACnetServerProperty.ObjectType)
            sql_command.Parameters.AddWithValue("@bacnetorder", BACnetServerProperty.ObjectOrder)
            result = sql_command.ExecuteNonQuery

            Return result


        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ' Release the Sqlite-Objects
            ReleaseSqliteObjects(sql_command.Connection, sql_command)
        End Try

    End Function

    ''' <summary>
    ''' Deletes by refdk rather than by a row ID, so every server property row sharing that refdk is
    ''' removed. It returns the number of rows deleted, or -1 after logging an exception.
    ''' </summary>
    Public Overrides Function DeleteSingleBACnetServerPropFromDB(serverProp As clsBACnetServerProperty) As Integer
        Dim result As Integer
        Dim sql_command As New Microsoft.Data.Sqlite.SqliteCommand

        Try
            ' Create a new connectioni
            sql_command.Connection = Me.GetNewSqliteConnection()

            sql_command.CommandText = "DELETE FROM TCONFIGBACNETSERVERPROP WHERE refdk = @refdk"
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@refdk", serverProp.refDK)
            result = sql_command.ExecuteNonQuery
            Return result

        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ' No reader was opened here, so Nothing is passed in the reader position.
            ReleaseDBObjects(sql_command.Connection, sql_command, Nothing)
        End Try
    End Function


#Region "Monitor"


#End Region

End Class
