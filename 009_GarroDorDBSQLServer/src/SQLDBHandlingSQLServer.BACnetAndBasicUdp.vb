' Stores and removes rows of the configuration database in SQL Server: BACnet properties,
' transports and server properties, and UDP receive entries. Each method opens its own connection
' with GetNewSqlConnection for the Config type and releases the connection and command in its
' Finally block. Each write method is an upsert on a single command: it runs an UPDATE keyed on
' the row's identifying columns, and only if that changed no row does it swap in an INSERT over
' the parameters already bound. Each delete method removes rows by the same key its matching write
' method updates on. The load method reads TUDPReceive into an ObservableCollection, and every
' method except the load returns an affected-row count, or -1 after LogError.
Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase


#Region "clsbacnet"

    ''' <summary>
    ''' Upserts one row keyed on refDK and instance. Returns the rows touched by the UPDATE, or
    ''' by the INSERT if the UPDATE matched none, or -1 after logging any error.
    ''' </summary>
    Public Overrides Function writeConfigBACnetProptoDB(BACnetProperty As SiMon_Classes.clsBACnetProperty) As Integer
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim mySQLConnectionString As String = ""
        Dim i As Integer

        Try
            command.Connection = GetNewSqlConnection(SiMon_Classes.DBConnectionType.Config, 1, mySQLConnectionString)

            'initaler Test ob objekt schon vorhanden  
            command.CommandText = "UPDATE TConfigBACnetProp SET device=@device, instance=@instance, refDK=@refDK, IP=@IP, interval=@interval, rw=@rw where refDK=@refDK AND instance=@instance"
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@device", BACnetProperty.device)
            command.Parameters.AddWithValue("@instance", BACnetProperty.instance)
            command.Parameters.AddWithValue("@refDK", BACnetProperty.refDK)
            command.Parameters.AddWithValue("@ip", BACnetProperty.ip)
            command.Parameters.AddWithValue("@interval", BACnetProperty.interval)
            command.Parameters.AddWithValue("@rw", BACnetProperty.rw)

            ' A result of 0 means no row with this refDK and instance exists yet. In that case
            ' the INSERT below runs with the parameters already bound.
            i = command.ExecuteNonQuery()

            'kein eintrag vorhanden -> insert
            If i = 0 Then
                ' insert
                command.CommandText = "INSERT INTO TConfigBACnetProp (device, instance, refDK, IP, interval, rw) VALUES (@device, @instance, @refDK, @ip, @interval, @rw)"
                i = command.ExecuteNonQuery()
            End If

            ' If several rows already share this refDK and instance, the UPDATE changes all of
            ' them and their count is returned, for example 2, and no INSERT runs.
            Return i

        Catch e As Exception
            LogError(e, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(command.Connection, command, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Upserts a TConfigBACnetTransport row keyed on sname. The UPDATE runs first with five bound
    ''' parameters, and the INSERT reuses those same parameters only when the UPDATE matched
    ''' nothing. Returns the number of affected rows, or -1 after LogError.
    ''' </summary>
    Public Overrides Function writeConfigBACnetTransporttoDB(BACnetTransport As SiMon_Classes.clsBACnetTransport) As Integer
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim mySQLConnectionString As String = ""
        Dim i As Integer

        Try
            command.Connection = GetNewSqlConnection(SiMon_Classes.DBConnectionType.Config, 1, mySQLConnectionString)

            'initaler Test ob objekt schon vorhanden  
            command.CommandText = "UPDATE TConfigBACnetTransport SET sname=@sname, port=@port, transportTyp=@transportTyp, localIP=@localIP, bbmd=@bbmd where sname=@sname"
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@sname", BACnetTransport.sname)
            command.Parameters.AddWithValue("@port", BACnetTransport.port)
            command.Parameters.AddWithValue("@transportTyp", BACnetTransport.TransportTyp)
            command.Parameters.AddWithValue("@localIP", BACnetTransport.localIP)
            command.Parameters.AddWithValue("@bbmd", BACnetTransport.BBMD)

            ' This count chooses the branch. A result of 0 means no row has this sname, so the row
            ' is inserted; 1 or more means the existing rows were overwritten and nothing is
            ' inserted.
            i = command.ExecuteNonQuery()

            'kein eintrag vorhanden -> insert
            If i = 0 Then
                ' insert
                command.CommandText = "INSERT INTO TConfigBACnetTransport (sname, port, transportTyp, localIP,bbmd) VALUES (@sname, @port, @transportTyp, @localIP,@bbmd)"
                i = command.ExecuteNonQuery()
            End If

            Return i

        Catch e As Exception
            LogError(e, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(command.Connection, command, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Upserts a TConfigBACnetServerProp row keyed on refDK alone, so at most one new row per refDK
    ''' is added here; BACnetKey, type and order are overwritten on a match. Returns the affected
    ''' rows, or -1 after LogError.
    ''' </summary>
    Public Overrides Function writeConfigBACnetServerProptoDB(BACnetServerProperty As SiMon_Classes.clsBACnetServerProperty) As Integer
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim mySQLConnectionString As String = ""
        Dim i As Integer

        Try
            command.Connection = GetNewSqlConnection(SiMon_Classes.DBConnectionType.Config, 1, mySQLConnectionString)

            'initaler Test ob objekt schon vorhanden  
            command.CommandText = "UPDATE TConfigBACnetServerProp SET refDK=@refDK, BACnetKey=@BACnetKey, BACnetType=@BACnetType, BACnetOrder=@BACNetOrder where refdk=@refdk"
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@refDK", BACnetServerProperty.refDK)
            command.Parameters.AddWithValue("@BACnetKey", BACnetServerProperty.Key)
            command.Parameters.AddWithValue("@BACnetType", BACnetServerProperty.ObjectType)
            ' The INSERT below names the same four parameters, so these bindings serve both
            ' statements without being rebound.
            command.Parameters.AddWithValue("@BACNetOrder", BACnetServerProperty.ObjectOrder)

            i = command.ExecuteNonQuery()

            'kein eintrag vorhanden -> insert
            If i = 0 Then
                ' insert
                command.CommandText = "INSERT INTO TConfigBACnetServerProp (refDK, BACnetKey, BACnetType,BACNetOrder) VALUES (@refDK, @BACnetKey, @BACnetType,@BACNetOrder)"
                ' This runs only when no row with this refDK exists. For a new refDK, the UPDATE
                ' returns 0 and this INSERT normally returns 1.
                i = command.ExecuteNonQuery()
            End If

            Return i

        Catch e As Exception
            LogError(e, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(command.Connection, command, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row whose refDK and instance match, the key writeConfigBACnetProptoDB
    ''' matches on. Returns the rows removed, 0 if none matched, or -1
    ''' on error.
    ''' </summary>
    Public Overrides Function DeleteSingleBACnetPropFromDB(prop As SiMon_Classes.clsBACnetProperty) As Integer
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            command.CommandText = "DELETE FROM TCONFIGBACNETPROP WHERE REFDK = @refdk AND INSTANCE = @instance"

            command.Connection = GetNewSqlConnection(SiMon_Classes.DBConnectionType.Config, 1)

            command.Parameters.Clear()
            command.Parameters.AddWithValue("@refdk", prop.refDK)
            command.Parameters.AddWithValue("@instance", prop.instance)
            Return command.ExecuteNonQuery()

        Catch e As Exception
            LogError(e, True, False)
            Return -1
        Finally
            ' Release happens even if the connection could not be opened or ExecuteNonQuery threw,
            ' after -1 has already been chosen as the result.
            ReleaseDBObjects(command.Connection, command, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Deletes every TConfigBACnetServerProp row with the given refDK, which is the key
    ''' writeConfigBACnetServerProptoDB updates on. Returns the number of rows removed, 0 if none
    ''' matched, or -1 after LogError.
    ''' </summary>
    Public Overrides Function DeleteSingleBACnetServerPropFromDB(serverProp As SiMon_Classes.clsBACnetServerProperty) As Integer
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            command.CommandText = "DELETE FROM TConfigBACnetServerProp WHERE refdk = @refdk"

            command.Connection = GetNewSqlConnection(SiMon_Classes.DBConnectionType.Config, 1)

            command.Parameters.Clear()
            command.Parameters.AddWithValue("@refdk", serverProp.refDK)
            Return command.ExecuteNonQuery()

        Catch e As Exception
            LogError(e, True, False)
            Return -1
        Finally
            ReleaseDBObjects(command.Connection, command, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the TConfigBACnetTransport rows whose sname matches, which is the key
    ''' writeConfigBACnetTransporttoDB updates on. Only sname is read from the transport object.
    ''' Returns the rows removed, 0 if none matched, or -1 on error.
    ''' </summary>
    Public Overrides Function DeleteSingleBACnetTransportFromDB(transport As SiMon_Classes.clsBACnetTransport) As Integer
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            command.CommandText = "DELETE FROM TCONFIGBACNETTRANSPORT WHERE SNAME = @sname"

            command.Connection = GetNewSqlConnection(SiMon_Classes.DBConnectionType.Config, 1)

            command.Parameters.Clear()
            command.Parameters.AddWithValue("@sname", transport.sname)
            Return command.ExecuteNonQuery()

        Catch e As Exception
            LogError(e, True, False)
            Return -1
        Finally
            ReleaseDBObjects(command.Connection, command, Nothing)
        End Try
    End Function

#End Region

#Region "Basic UDP"

    ''' <summary>
    ''' Removes the TUDPReceive rows with this sName, the key schreibeBasicUDP upserts on. Returns
    ''' the rows deleted, 0 for an unknown name, or -1 after LogError.
    ''' </summary>
    Public Overrides Function DeleteBasicUDPBySName(sName As String) As Integer
        Dim command = New SqlClient.SqlCommand

        Try

            command.Connection = GetNewSqlConnection(SiMon_Classes.DBConnectionType.Config, 1)
            command.CommandText = "DELETE FROM TUDPReceive WHERE sName=@sName"
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@sName", sName)
            Return command.ExecuteNonQuery()

        Catch e As Exception
            LogError(e, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(command.Connection, command, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Reads every TUDPReceive row, ordered by sName, into a new clsBasicUDP each. On an error it
    ''' logs and returns the rows read so far, so the caller always gets a collection and never
    ''' Nothing.
    ''' </summary>
    Public Overrides Function LoadBasicUDP() As ObjectModel.ObservableCollection(Of SiMon_Classes.clsBasicUDP)

        Dim DBList = New ObjectModel.ObservableCollection(Of SiMon_Classes.clsBasicUDP)
        Dim tempBasicUDP As SiMon_Classes.clsBasicUDP
        Dim command As New SqlClient.SqlCommand()
        Dim reader As SqlClient.SqlDataReader = Nothing

        Try

            command.CommandText = "Select * FROM TUDPReceive"
            ' The ordering is applied by the database, so the collection arrives sorted by sName
            ' and the caller does not need to sort it.
            command.CommandText = command.CommandText + " ORDER BY sName"
            command.Parameters.Clear()
            command.Connection = GetNewSqlConnection(SiMon_Classes.DBConnectionType.Config, 1)
            reader = command.ExecuteReader()

            tempBasicUDP = New SiMon_Classes.clsBasicUDP

            Do While reader.Read()

                ' A fresh object for each row keeps the entries in the list from sharing one
                ' instance.
                tempBasicUDP = New SiMon_Classes.clsBasicUDP

                ' ID is converted without a DBNull check, so a null ID throws. The Catch then
                ' returns only the rows read before it.
                tempBasicUDP.ID = Convert.ToInt32(reader("ID"))

                ' A NULL column leaves that property at the value a new clsBasicUDP starts with
                ' instead of failing. Port, Crypt and Aktiv are read as Int32.
                If Not SiMon_Classes.PortingFromFramework.IsDBNull(reader("sName")) Then tempBasicUDP.sName = reader("sName").ToString()
                If Not SiMon_Classes.PortingFromFramework.IsDBNull(reader("Port")) Then tempBasicUDP.Port = Convert.ToInt32(reader("Port"))
                If Not SiMon_Classes.PortingFromFramework.IsDBNull(reader("IP")) Then tempBasicUDP.IP = reader("IP").ToString()
                If Not SiMon_Classes.PortingFromFramework.IsDBNull(reader("refsName")) Then tempBasicUDP.refsName = reader("refsName").ToString()
                If Not SiMon_Classes.PortingFromFramework.IsDBNull(reader("Crypt")) Then tempBasicUDP.Crypt = Convert.ToInt32(reader("Crypt"))
                If Not SiMon_Classes.PortingFromFramework.IsDBNull(reader("Aktiv")) Then tempBasicUDP.Aktiv = Convert.ToInt32(reader("Aktiv"))

                DBList.Add(tempBasicUDP)
            Loop
        Catch e As Exception
            LogError(e, True, False)
        Finally
            ' The reader is passed here as well, so it is released together with the connection
            ' and command. On the error path it may still be Nothing.
            ReleaseSQLObjects(command.Connection, command, reader)
        End Try

        Return DBList

    End Function

    ''' <summary>
    ''' Upserts a TUDPReceive row keyed on sName. The UPDATE changes port, ip, refsname, crypt and
    ''' aktiv for the rows with that name; only when it matched none does the INSERT add a row that
    ''' also stores sname. Returns the affected rows, or -1 after LogError.
    ''' </summary>
    Public Overrides Function schreibeBasicUDP(Data As SiMon_Classes.clsBasicUDP) As Integer
        Dim command = New SqlClient.SqlCommand
        Dim mySQLConnectionString As String = ""
        Dim i As Integer

        Try

            command.Connection = GetNewSqlConnection(SiMon_Classes.DBConnectionType.Config, 1, mySQLConnectionString)

            'initaler Test ob objekt schon vorhanden  
            command.CommandText = "UPDATE TUDPReceive SET port=@port,ip=@ip,refsname=@refsname,crypt=@crypt,aktiv=@aktiv where sName=@sName"
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@port", Data.Port)
            command.Parameters.AddWithValue("@ip", Data.IP)
            command.Parameters.AddWithValue("@refsname", Data.refsName)
            command.Parameters.AddWithValue("@crypt", Data.Crypt)
            command.Parameters.AddWithValue("@aktiv", Data.Aktiv)
            ' sName is the UPDATE's WHERE key and the INSERT's sname value. It is also the key
            ' DeleteBasicUDPBySName deletes by and the column LoadBasicUDP sorts on.
            command.Parameters.AddWithValue("@sName", Data.sName)


            i = command.ExecuteNonQuery()

            'kein eintrag vorhanden -> insert
            If i = 0 Then
                ' insert
                command.CommandText = "INSERT INTO TUDPReceive (port,ip,refsname,crypt,aktiv,sname) VALUES (@port,@ip,@refsname,@crypt,@aktiv,@sname)"
                ' This is reached only when the UPDATE returned 0. The count of the INSERT,
                ' normally 1, then becomes the result.
                i = command.ExecuteNonQuery()
            End If

            Return i

        Catch e As Exception
            LogError(e, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(command.Connection, command, Nothing)
        End Try
    End Function

#End Region

End Class
