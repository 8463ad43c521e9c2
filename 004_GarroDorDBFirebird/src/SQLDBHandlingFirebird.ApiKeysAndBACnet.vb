' Reads, writes and deletes API key rows in TAPIKEYS and BACnet configuration rows (client
' properties, server properties, transports and BBMD entries) in the Config database. Most methods
' open their own Config connection through GetNewFBConnection, run one parameterised command and
' release connection, command and reader in Finally, so no connection is held between calls.
' Readers copy each non-NULL column onto a new object and return whatever was collected before an
' error. Writers and deleters return the affected row count, or -1 after logging. The BACnet
' property readers resolve refDK through _newDataConfigCache, so that cache must be filled first
' for myDK to be set.
Imports System.Collections.ObjectModel
Imports FirebirdSql.Data.FirebirdClient
Imports SiMon_Classes
Imports SIMON

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Runs a SELECT the caller has prepared and turns each row into a clsApiKey; a NULL column
    ''' leaves that property at the value the new object already had. Errors are logged, not thrown,
    ''' so the caller gets the keys read up to the failure, possibly none.
    ''' </summary>
    Private Function ReadKeysFromCommand(sql_command As FbCommand) As IEnumerable(Of clsApiKey)
        Dim _keyList As New ObservableCollection(Of clsApiKey)
        Dim rst As FbDataReader = Nothing
        Try
            With sql_command
                ' A caller that already set a connection keeps it; otherwise a Config connection
                ' is opened here.
                .Connection = If(.Connection, GetNewFBConnection(DBConnectionType.Config, True, ""))
                rst = sql_command.ExecuteReader()
                Do While rst.Read()
                    Dim key As New clsApiKey
                    If Not IsDBNull(rst("id")) Then key.ID = CInt(rst("id"))
                    If Not IsDBNull(rst("apikey")) Then key.Key = rst("apikey").ToString
                    If Not IsDBNull(rst("validfrom")) Then key.ValidFrom = Convert.ToDateTime(rst("validfrom"))
                    If Not IsDBNull(rst("validto")) Then key.ValidTo = Convert.ToDateTime(rst("validto"))
                    ' isactive is stored as an integer and any non-zero value counts as active,
                    ' e.g. 2 gives True and 0 gives False; the upsert writes it back as 1 or 0.
                    If Not IsDBNull(rst("isactive")) Then key.IsActive = CInt(rst("isactive")) <> 0
                    If Not IsDBNull(rst("name")) Then key.SName = rst("name").ToString
                    If Not IsDBNull(rst("description")) Then key.Description = rst("description").ToString
                    If Not IsDBNull(rst("access")) Then key.Access = CInt(rst("access"))

                    _keyList.Add(key)
                Loop
            End With
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' rst is still Nothing if ExecuteReader threw, and is passed on that way; the
            ' connection is released here whether the caller or this method created it.
            ReleaseFBObjects(sql_command.Connection, sql_command, rst)
        End Try
        Return _keyList
    End Function

    ''' <summary>
    ''' Tries an UPDATE by ID first and inserts only when no row matched. The INSERT returns the new
    ''' id, which is written back into key.ID. Example: a key whose ID matches no row updates 0
    ''' rows, the INSERT returns, say, 17, key.ID becomes 17 and 17 is returned. On any error the
    ''' key is left unchanged and -1 is returned.
    ''' </summary>
    Public Overrides Function UpsertApiKeyReturningID(key As clsApiKey) As Integer
        Dim sql_command As New FbCommand
        Try
            sql_command.CommandText = String.Format("UPDATE {0} SET name=@name, description=@description, isactive=@isactive, validfrom=@validfrom, validto=@validto, apikey=@apikey, access=@access where id=@id", "TAPIKEYS")
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@id", key.ID)
            sql_command.Parameters.AddWithValue("@name", key.SName)
            sql_command.Parameters.AddWithValue("@description", key.Description)
            sql_command.Parameters.AddWithValue("@isactive", If(key.IsActive, 1, 0))
            sql_command.Parameters.AddWithValue("@validfrom", key.ValidFrom)
            sql_command.Parameters.AddWithValue("@validto", key.ValidTo)
            sql_command.Parameters.AddWithValue("@apikey", key.Key)
            sql_command.Parameters.AddWithValue("@access", key.Access)

            sql_command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            Dim result As Integer = sql_command.ExecuteNonQuery
            If result = 0 Then
                'Eintrag existiert nicht --> INSERT
                sql_command.CommandText = String.Format("INSERT INTO {0} (name, description, isactive, validfrom, validto, apikey, access) VALUES (@name, @description, @isactive, @validfrom, @validto, @apikey, @access) returning id", "TAPIKEYS")
                Dim idLog = CInt(sql_command.ExecuteScalar)
                key.ID = idLog
                Return idLog
            Else
                ' At least one row matched, so the caller's own ID is returned unchanged.
                Return key.ID
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(sql_command.Connection, sql_command, Nothing)
        End Try
    End Function


    ''' <summary>
    ''' Deletes by ID only, so the other fields of key are ignored. Returns the number of rows
    ''' deleted (0 when no row has that ID), or -1 on error.
    ''' </summary>
    Public Overrides Function DeleteSingleApiKey(key As clsApiKey) As Integer
        Dim sql_command As New FbCommand
        Try
            sql_command.CommandText = String.Format("DELETE FROM {0} WHERE ID = @id", "TAPIKEYS")
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@id", key.ID)

            sql_command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            Return sql_command.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(sql_command.Connection, sql_command, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Loads every key, then deletes the ones whose IsExpired is true, one command and one
    ''' connection per key. Only deletes that removed exactly one row are counted, so a key that was
    ''' already gone (0) or a failed delete (-1) adds nothing. If the read fails, the list is empty
    ''' and 0 is returned.
    ''' </summary>
    Public Overrides Function DeleteExpiredKeys() As Integer
        Dim sql_command As New FbCommand
        ' No connection is set, so ReadKeysFromCommand opens the Config connection itself.
        sql_command.CommandText = String.Format("SELECT * FROM {0}", "TAPIKEYS")
        Dim keylist = ReadKeysFromCommand(sql_command)
        Dim anzDeleted As Integer = 0
        ' keylist is already a filled collection, so deleting rows in the loop does not change
        ' what is iterated.
        For Each apiKey In keylist.Where(Function(key) key.IsExpired())
            If DeleteSingleApiKey(apiKey) = 1 Then anzDeleted += 1
        Next
        Return anzDeleted
    End Function

    ''' <summary>
    ''' Reads every row of TConfigBACnetProp and attaches the cached data configuration for its
    ''' refDK. With _onlyActive False all rows are returned; with True only rows whose refDK was
    ''' found. Example: refDK "A" is cached and "B" is not; False returns both, True returns only A.
    ''' </summary>
    Public Overrides Function readConfigBACnetPropfromDB(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsBACnetProperty)
        Dim confData As New ObservableCollection(Of clsBACnetProperty)
        Dim sql_command As New FbCommand
        Dim rst As FbDataReader = Nothing
        Try
            sql_command.CommandText = $"SELECT * FROM TConfigBACnetProp"
            sql_command.Parameters.Clear()

            sql_command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            rst = sql_command.ExecuteReader

            Do While rst.Read() = True
                Dim confentry As New clsBACnetProperty
                If Not IsDBNull(rst("ip")) Then confentry.ip = rst("ip").ToString
                If Not IsDBNull(rst("refDK")) Then confentry.refDK = rst("refDK").ToString
                If Not IsDBNull(rst("device")) Then confentry.device = rst("device").ToString
                If Not IsDBNull(rst("instance")) Then confentry.instance = rst("instance").ToString
                If Not IsDBNull(rst("interval")) Then confentry.interval = CInt(rst("interval"))
                If Not IsDBNull(rst("rw")) Then confentry.rw = CInt(rst("rw"))

                Try
                    ' TryGetValue fills myDK through its ByRef argument, and a miss leaves it
                    ' Nothing. An exception from the lookup is ignored and leaves myDK as the new
                    ' object had it.
                    _newDataConfigCache.TryGetValue(confentry.refDK, confentry.myDK)
                Catch ex As Exception
                    'do nothing
                End Try

                ' OrElse skips the myDK check entirely when no filtering was asked for.
                If _onlyActive = False OrElse confentry.myDK IsNot Nothing Then confData.Add(confentry)
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(sql_command.Connection, sql_command, rst)
        End Try
        Return confData
    End Function
    ''' <summary>
    ''' Reads the server-side BACnet objects sorted by BACnetOrder, then BACnetKey, so objects with
    ''' equal order come out in key order. Unlike the client property reader, rows whose refDK is
    ''' not in _newDataConfigCache are always dropped, and each one logs its own configuration
    ''' error.
    ''' </summary>
    Public Overrides Function readConfigBACnetServerPropfromDB() As ObservableCollection(Of clsBACnetServerProperty)
        Dim confData As New ObservableCollection(Of clsBACnetServerProperty)
        Dim sql_command As New FbCommand
        Dim rst As FbDataReader = Nothing
        Try
            sql_command.CommandText = $"SELECT * FROM TConfigBACnetServerProp order by BACnetOrder,BACnetKey"
            sql_command.Parameters.Clear()

            sql_command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            rst = sql_command.ExecuteReader

            Do While rst.Read() = True
                Dim confentry As New clsBACnetServerProperty
                If Not IsDBNull(rst("refDK")) Then confentry.refDK = rst("refDK").ToString
                If Not IsDBNull(rst("BACnetKey")) Then confentry.Key = rst("BACnetKey").ToString
                If Not IsDBNull(rst("BACnetType")) Then confentry.ObjectType = CInt(rst("BACnetType"))
                If Not IsDBNull(rst("BACnetOrder")) Then confentry.ObjectOrder = CInt(rst("BACnetOrder"))

                Try
                    _newDataConfigCache.TryGetValue(confentry.refDK, confentry.myDK)
                Catch ex As Exception
                    'do nothing
                End Try
                If confentry.myDK IsNot Nothing Then
                    confData.Add(confentry)
                Else
                    ' The error is logged and not thrown, so one bad row does not stop the
                    ' remaining rows from loading.
                    LogError(New Exception($"[BACnet Server] wrong Configuration: Missing Datakonfig"), True, False)
                End If
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(sql_command.Connection, sql_command, rst)
        End Try
        Return confData
    End Function
    ''' <summary>
    ''' Returns every transport row unfiltered; NULL columns keep the values of the new object.
    ''' </summary>
    Public Overrides Function readConfigBACnetTransportfromDB() As ObservableCollection(Of clsBACnetTransport)
        Dim confData As New ObservableCollection(Of clsBACnetTransport)
        Dim sql_command As New FbCommand
        Dim rst As FbDataReader = Nothing
        Try
            sql_command.CommandText = $"SELECT * FROM TConfigBACnetTransport"
            sql_command.Parameters.Clear()

            sql_command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            rst = sql_command.ExecuteReader

            Do While rst.Read() = True
                Dim confentry As New clsBACnetTransport
                If Not IsDBNull(rst("sname")) Then confentry.sname = rst("sname").ToString
                If Not IsDBNull(rst("TransportTyp")) Then confentry.TransportTyp = CInt(rst("TransportTyp"))
                If Not IsDBNull(rst("port")) Then confentry.port = CInt(rst("port"))
                If Not IsDBNull(rst("localIP")) Then confentry.localIP = rst("localIP").ToString
                If Not IsDBNull(rst("bbmd")) Then confentry.BBMD = rst("bbmd").ToString
                confData.Add(confentry)
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(sql_command.Connection, sql_command, rst)
        End Try
        Return confData
    End Function
    ''' <summary>
    ''' Collects the werttext of every xnSystemConfig row named BACnetServerBBMD, one list entry per
    ''' non-NULL row. With no such rows, an empty list is returned.
    ''' </summary>
    Public Overrides Function readConfigBACnetServerBBMDfromDB() As List(Of String)
        Dim confData As New List(Of String)
        Dim sql_command As New FbCommand
        Dim rst As FbDataReader = Nothing
        Try
            sql_command.CommandText = $"SELECT * FROM xnSystemConfig WHERE bez='BACnetServerBBMD'"
            sql_command.Parameters.Clear()

            sql_command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            rst = sql_command.ExecuteReader

            Do While rst.Read() = True
                If Not IsDBNull(rst("werttext")) Then confData.Add(rst("werttext").ToString)
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(sql_command.Connection, sql_command, rst)
        End Try
        Return confData
    End Function

    ''' <summary>
    ''' Returns the rows affected by the UPDATE OR INSERT (normally 1), or -1 after logging.
    ''' </summary>
    Public Overrides Function writeConfigBACnetProptoDB(BACnetProperty As clsBACnetProperty) As Integer
        Dim sql_command As New FbCommand
        Try
            sql_command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            ' MATCHING (REFDK, INSTANCE) makes the property's identifier the key: a row with the
            ' same refDK and instance is overwritten, including its device, IP, interval and rw,
            ' and otherwise a new row is added, so one device can hold several properties.
            sql_command.CommandText = "UPDATE Or INSERT INTO TCONFIGBACNETPROP " _
                    & "(DEVICE, INSTANCE, REFDK, IP, INTERVAL, RW) " _
                    & "VALUES (@device, @instance, @refdk, @ip, @interval, @rw) " _
                    & "MATCHING (REFDK, INSTANCE)"
            sql_command.Parameters.Clear()
            sql_command.Parameters.Add("@device", BACnetProperty.device)
            sql_command.Parameters.Add("@instance", BACnetProperty.instance)
            sql_command.Parameters.Add("@refdk", BACnetProperty.refDK)
            sql_command.Parameters.Add("@ip", BACnetProperty.ip)
            sql_command.Parameters.Add("@interval", BACnetProperty.interval)
            sql_command.Parameters.Add("@rw", BACnetProperty.rw)
            Return sql_command.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(sql_command.Connection, sql_command, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Saves one transport keyed by SNAME. Saving the same name again overwrites its port, type,
    ''' local IP and BBMD instead of adding a row. Returns the affected row count or -1.
    ''' </summary>
    Public Overrides Function writeConfigBACnetTransporttoDB(BACnetTransport As clsBACnetTransport) As Integer
        Dim sql_command As New FbCommand
        Try
            sql_command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            sql_command.CommandText = "UPDATE Or INSERT INTO TCONFIGBACNETTRANSPORT " _
                    & "(SNAME, PORT, TRANSPORTTYP, LOCALIP,BBMD) " _
                    & "VALUES (@sname, @port, @transporttyp, @localip,@bbmd) " _
                    & "MATCHING (SNAME)"
            sql_command.Parameters.Clear()
            sql_command.Parameters.Add("@sname", BACnetTransport.sname)
            sql_command.Parameters.Add("@port", BACnetTransport.port)
            sql_command.Parameters.Add("@transporttyp", BACnetTransport.TransportTyp)
            sql_command.Parameters.Add("@localip", BACnetTransport.localIP)
            sql_command.Parameters.Add("@bbmd", BACnetTransport.BBMD)
            Return sql_command.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(sql_command.Connection, sql_command, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Matching only on REFDK gives each data configuration at most one server object. Saving the
    ''' same refDK with another key, type or order replaces the earlier values. Returns the affected
    ''' row count or -1.
    ''' </summary>
    Public Overrides Function writeConfigBACnetServerProptoDB(BACnetServerProperty As clsBACnetServerProperty) As Integer
        Dim sql_command As New FbCommand
        Try
            sql_command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            sql_command.CommandText = "UPDATE Or INSERT INTO TCONFIGBACNETSERVERPROP " _
                    & "(REFDK, BACNETKEY, BACNETTYPE,BACNETORDER) " _
                    & "VALUES (@refdk, @bacnetkey, @bacnettype,@bacnetorder) " _
                    & "MATCHING (REFDK)"
            sql_command.Parameters.Clear()
            sql_command.Parameters.Add("@refdk", BACnetServerProperty.refDK)
            sql_command.Parameters.Add("@bacnetkey", BACnetServerProperty.Key)
            sql_command.Parameters.Add("@bacnettype", BACnetServerProperty.ObjectType)
            sql_command.Parameters.Add("@bacnetorder", BACnetServerProperty.ObjectOrder)
            Return sql_command.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(sql_command.Connection, sql_command, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Deletes by refDK, the same column the server property writer matches on. Returns the number
    ''' of rows removed (0 when none existed), or -1 after logging.
    ''' </summary>
    Public Overrides Function DeleteSingleBACnetServerPropFromDB(serverProp As clsBACnetServerProperty) As Integer
        Dim sql_command As New FbCommand
        Try
            sql_command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            sql_command.CommandText = "DELETE FROM TCONFIGBACNETSERVERPROP WHERE " _
                  & "REFDK = @REFDK"
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@REFDK", serverProp.refDK)
            Return sql_command.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(sql_command.Connection, sql_command, Nothing)
        End Try
    End Function
End Class
