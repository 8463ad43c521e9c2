' Persists users and websocket connector settings to SQL Server tables through the config
' connection. Each method opens its own connection and releases it together with the command in a
' Finally block. Most writers follow an upsert pattern: they run an UPDATE keyed by ID, user name
' or SNAME, and if it affects zero rows they run an INSERT that reuses the parameters already
' bound. Saving a connector writes its header row and then replaces its read and write rows,
' deleting every child row whose REFHOST equals the connector name before re-adding the given
' lists. Deleting a connector removes all three kinds of rows. Errors are logged, after which
' row-count methods return -1, the connector writer returns 0 and the user loader returns whatever
' it read before the failure.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports SiMon_Classes
Imports GarroDor.DB

Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase

#Region "Functions"
#Region "User"
    ''' <summary>
    ''' Upserts a user by numeric ID and returns the affected row count, normally 1, or -1 after a
    ''' logged exception. ID 0 means a new row whose ID is left to the database. A nonzero ID
    ''' updates that row or, if it does not exist, inserts a row that supplies that ID.
    ''' </summary>
    Public Overrides Function schreibeUser(User As clsUser) As Integer
        Dim ret As Integer
        Dim cmd As New SqlCommand
        Dim ret2 As Integer = 0
        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config)
            If User.ID = 0 Then
                cmd.CommandText = "INSERT INTO TUser (benutzername,startupSchema,rightConfig,rightUser,rightRegeln,rightXAML,rightDK,rightCalc,UserXamlTag,PasswortHash,HashSalt,HashIterations) VALUES (@benutzername,@startupSchema,@rightConfig,@rightUser,@rightRegeln,@rightXAML,@rightDK,@rightCalc,@UserXamlTag,@PasswortHash,@HashSalt,@HashIterations)"
            Else
                cmd.CommandText = "UPDATE TUser SET benutzername=@benutzername, startupSchema=@startupSchema, rightConfig=@rightConfig,rightUser=@rightUser,rightRegeln=@rightRegeln,rightXAML=@rightXAML,rightDK=@rightDK,rightCalc=@rightCalc,UserXamlTag=@UserXamlTag,PasswortHash=@PasswortHash,HashSalt=@HashSalt,HashIterations=@HashIterations where ID=@ID"
            End If
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Benutzername", User.Benutzername)
            cmd.Parameters.AddWithValue("@startupSchema", User.startupSchema)
            cmd.Parameters.AddWithValue("@rightConfig", User.rightConfigView)
            cmd.Parameters.AddWithValue("@rightUser", User.rightUserView)
            cmd.Parameters.AddWithValue("@rightRegeln", User.rightRegelView)
            cmd.Parameters.AddWithValue("@rightXAML", User.rightXAMLView)
            cmd.Parameters.AddWithValue("@rightDK", User.rightDKView)
            cmd.Parameters.AddWithValue("@rightCalc", User.rightCalcView)
            cmd.Parameters.AddWithValue("@UserXamlTag", User.UserXamlTag)
            cmd.Parameters.AddWithValue("@PasswortHash", User.PasswortHash)
            cmd.Parameters.AddWithValue("@HashSalt", User.HashSalt)
            cmd.Parameters.AddWithValue("@HashIterations", User.HashIterations)
            ' @ID is bound only for the UPDATE path, because the ID-less INSERT text has no @ID
            ' placeholder.
            If User.ID <> 0 Then
                cmd.Parameters.AddWithValue("@ID", User.ID)
            End If
            ' The early Return still passes through Finally, so the command and connection are
            ' released on this path too.
            If User.ID = 0 Then
                'Beim ersten Schreiben direkt returnen, um keinen zweiten User anzulegen
                Return cmd.ExecuteNonQuery
            Else
                ret2 = cmd.ExecuteNonQuery
                ' Zero rows updated means no row has this ID. The INSERT then reuses every
                ' parameter already bound, including @ID, so it supplies the caller's ID. Example:
                ' a user with ID 7 that is absent from TUser is inserted with ID 7, and ret2
                ' becomes 1.
                If ret2 = 0 Then
                    cmd.CommandText = "INSERT INTO TUser (benutzername,startupSchema,rightConfig,rightUser,rightRegeln,rightXAML,rightDK,rightCalc,UserXamlTag,PasswortHash,HashSalt,HashIterations,ID) VALUES (@benutzername,@startupSchema,@rightConfig,@rightUser,@rightRegeln,@rightXAML,@rightDK,@rightCalc,@UserXamlTag,@PasswortHash,@HashSalt,@HashIterations,@ID)"
                    ret2 = cmd.ExecuteNonQuery
                End If
            End If
            ret = ret2
        Catch ex As Exception
            LogError(ex)
            ' -1 keeps a failure distinct from a successful statement that touched 0 rows.
            ret = -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Upserts a user keyed by user name instead of ID. The UPDATE matches on benutzername and
    ''' never touches the ID column. If no row has that name, a new row is inserted with the ID
    ''' column left to the database. Returns the row count, or -1 after a logged exception.
    ''' </summary>
    Public Overrides Function schreibeUserByUsername(User As clsUser) As Integer
        Dim ret As Integer
        Dim cmd As New SqlCommand
        Dim ret2 As Integer = 0
        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config)
            cmd.CommandText = "UPDATE TUser SET startupSchema=@startupSchema, rightConfig=@rightConfig,rightUser=@rightUser,rightRegeln=@rightRegeln,rightXAML=@rightXAML,rightDK=@rightDK,rightCalc=@rightCalc,UserXamlTag=@UserXamlTag,PasswortHash=@PasswortHash,HashSalt=@HashSalt,HashIterations=@HashIterations where benutzername=@benutzername"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@startupSchema", User.startupSchema)
            cmd.Parameters.AddWithValue("@rightConfig", User.rightConfigView)
            cmd.Parameters.AddWithValue("@rightUser", User.rightUserView)
            cmd.Parameters.AddWithValue("@rightRegeln", User.rightRegelView)
            cmd.Parameters.AddWithValue("@rightXAML", User.rightXAMLView)
            cmd.Parameters.AddWithValue("@rightDK", User.rightDKView)
            cmd.Parameters.AddWithValue("@rightCalc", User.rightCalcView)
            cmd.Parameters.AddWithValue("@UserXamlTag", User.UserXamlTag)
            cmd.Parameters.AddWithValue("@benutzername", User.Benutzername)
            cmd.Parameters.AddWithValue("@PasswortHash", User.PasswortHash)
            cmd.Parameters.AddWithValue("@HashSalt", User.HashSalt)
            cmd.Parameters.AddWithValue("@HashIterations", User.HashIterations)
            ret2 = cmd.ExecuteNonQuery
            ' No row with this name exists yet, so the row is inserted with the parameters already
            ' bound for the UPDATE.
            If ret2 = 0 Then
                cmd.CommandText = "INSERT INTO TUser (startupSchema,rightConfig,rightUser,rightRegeln,rightXAML,rightDK,rightCalc,UserXamlTag,benutzername,PasswortHash,HashSalt,HashIterations) VALUES (@startupSchema,@rightConfig,@rightUser,@rightRegeln,@rightXAML,@rightDK,@rightCalc,@UserXamlTag,@benutzername,@PasswortHash,@HashSalt,@HashIterations)"
                ret2 = cmd.ExecuteNonQuery
            End If
            ret = ret2
        Catch ex As Exception
            LogError(ex)
            ret = -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Writes a user and returns its row ID through OUTPUT INSERTED.id rather than a row count.
    ''' Only the name, startup schema, XAML tag and password hash fields are written; the right*
    ''' columns appear in neither statement.
    ''' </summary>
    Public Overrides Function schreibeUserIDRet(User As clsUser) As Long
        Dim ret As Long
        Dim cmd As New SqlCommand
        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config)
            If User.ID = 0 Then
                cmd.CommandText = "INSERT INTO TUser (benutzername,startupSchema,UserXamlTag,PasswortHash,HashSalt,HashIterations) OUTPUT INSERTED.id VALUES (@benutzername,@startupSchema,@UserXamlTag,@PasswortHash,@HashSalt,@HashIterations)"
            Else
                cmd.CommandText = "UPDATE TUser SET benutzername=@benutzername, startupSchema=@startupSchema,UserXamlTag=@UserXamlTag,PasswortHash=@PasswortHash,HashSalt=@HashSalt,HashIterations=@HashIterations OUTPUT INSERTED.id where ID=@ID"
            End If
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Benutzername", User.Benutzername)
            cmd.Parameters.AddWithValue("@startupSchema", User.startupSchema)
            cmd.Parameters.AddWithValue("@UserXamlTag", User.UserXamlTag)
            cmd.Parameters.AddWithValue("@PasswortHash", User.PasswortHash)
            cmd.Parameters.AddWithValue("@HashSalt", User.HashSalt)
            cmd.Parameters.AddWithValue("@HashIterations", User.HashIterations)
            If User.ID <> 0 Then
                cmd.Parameters.AddWithValue("@ID", User.ID)
            End If
            ' ExecuteScalar yields the first OUTPUT value. If the UPDATE matches no row, nothing
            ' is returned and Convert.ToInt64(Nothing) gives 0. So 0 means no such user, while -1
            ' means an exception was logged.
            Return Convert.ToInt64(cmd.ExecuteScalar())
        Catch ex As Exception
            LogError(ex)
            ret = -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns the number of deleted rows: 1 for an existing ID, 0 when no user has it, and -1
    ''' after a logged exception.
    ''' </summary>
    Public Overrides Function DeleteUserByID(ID As Long) As Integer
        Dim ret As Integer
        Dim cmd As New SqlCommand
        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config)
            cmd.CommandText = "DELETE FROM TUser WHERE ID=@ID"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", ID)
            ret = cmd.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex)
            ret = -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Reads every TUser row, sorted by user name, into a new collection. A DBNull column leaves
    ''' the matching clsUser property at its default, while ID is read without a null check. On an
    ''' exception the error is logged and the users read so far are still returned, so an empty
    ''' collection can mean either no users or an early failure.
    ''' </summary>
    Public Overrides Function LoadUser(Optional Upload As Boolean = False) As ObservableCollection(Of clsUser)
        Dim file As New ObservableCollection(Of clsUser)
        Dim DBcmd As New SqlClient.SqlCommand
        Dim DBReader As SqlClient.SqlDataReader = Nothing
        Dim _User As clsUser
        Try
            DBcmd.CommandText = "SELECT * FROM TUser"
            DBcmd.CommandText = DBcmd.CommandText & " ORDER BY benutzername"
            DBcmd.Parameters.Clear()
            DBcmd.Connection = GetNewSqlConnection(DBConnectionType.Config)
            DBReader = DBcmd.ExecuteReader()
            _User = New clsUser
            Do While DBReader.Read()
                _User = New clsUser
                _User.ID = Convert.ToInt32(DBReader("ID"))
                If Not IsDBNull(DBReader("Benutzername")) Then _User.Benutzername = DBReader("Benutzername").ToString
                If Not IsDBNull(DBReader("startupSchema")) Then _User.startupSchema = DBReader("startupSchema").ToString
                If Not IsDBNull(DBReader("rightCalc")) Then _User.rightCalcView = Convert.ToInt32(DBReader("rightCalc"))
                ' DirectCast only unboxes when the stored value has exactly the underlying type of
                ' clsUser.UserTyp. Any other type throws, which ends the load at this row.
                If Not IsDBNull(DBReader("rightConfig")) Then _User.rightConfigView = DirectCast(DBReader("rightConfig"), clsUser.UserTyp)
                If Not IsDBNull(DBReader("rightDK")) Then _User.rightDKView = Convert.ToInt32(DBReader("rightDK"))
                If Not IsDBNull(DBReader("rightRegeln")) Then _User.rightRegelView = Convert.ToInt32(DBReader("rightRegeln"))
                If Not IsDBNull(DBReader("rightUser")) Then _User.rightUserView = Convert.ToInt32(DBReader("rightUser"))
                If Not IsDBNull(DBReader("rightXAML")) Then _User.rightXAMLView = Convert.ToInt32(DBReader("rightXAML"))
                If Not IsDBNull(DBReader("UserXamlTag")) Then _User.UserXamlTag = DBReader("UserXamlTag").ToString
                ' Hash and salt come back as raw byte arrays, the same form that schreibeUser and
                ' its siblings bind when writing.
                If Not IsDBNull(DBReader("PasswortHash")) Then _User.PasswortHash = CType(DBReader("PasswortHash"), Byte())
                If Not IsDBNull(DBReader("HashSalt")) Then _User.HashSalt = CType(DBReader("HashSalt"), Byte())
                If Not IsDBNull(DBReader("HashIterations")) Then _User.HashIterations = Convert.ToInt32(DBReader("HashIterations"))
                file.Add(_User)
            Loop
        Catch ex As Exception
            LogError(ex)
        Finally
            ReleaseSQLObjects(DBcmd.Connection, DBcmd)
        End Try
        Return file
    End Function
#End Region

#Region "WebsocketConnector"
    ''' <summary>
    ''' Saves one connector: it upserts the TWebsocketConnector row keyed by SNAME, then replaces
    ''' the connector's read and write rows. Returns 1 only when the header wrote one row and each
    ''' child writer reported as many rows as its list has items. Otherwise, or after a logged
    ''' exception, it returns 0.
    ''' </summary>
    Public Overrides Function schreibeWebsocketConnector(WebsocketConnector As clsHostWebsocketConnector) As Integer
        Dim DBcmd As New SqlCommand
        Try
            DBcmd.Connection = GetNewSqlConnection(DBConnectionType.Config)
            DBcmd.CommandText = "UPDATE TWebsocketConnector set ACTIVE=@ACTIVE,CHANNEL=@CHANNEL,FORCEROUTER=@FORCEROUTER,ISREMOTECONNECTION=@ISREMOTECONNECTION,NETWORK=@NETWORK,PORT=@PORT,TARGET=@TARGET where SNAME=@SNAME"
            DBcmd.Parameters.Clear()
            DBcmd.Parameters.AddWithValue("@ACTIVE", WebsocketConnector.Active.BoolToDBString)
            DBcmd.Parameters.AddWithValue("@CHANNEL", WebsocketConnector.Channel)
            DBcmd.Parameters.AddWithValue("@FORCEROUTER", WebsocketConnector.ForceRouter.BoolToDBString)
            DBcmd.Parameters.AddWithValue("@ISREMOTECONNECTION", WebsocketConnector.IsRemoteConnection.BoolToDBString)
            DBcmd.Parameters.AddWithValue("@NETWORK", WebsocketConnector.Network)
            DBcmd.Parameters.AddWithValue("@PORT", WebsocketConnector.Port)
            DBcmd.Parameters.AddWithValue("@TARGET", WebsocketConnector.Target)
            DBcmd.Parameters.AddWithValue("@SNAME", WebsocketConnector.sName)
            Dim ret As Integer = DBcmd.ExecuteNonQuery

            ' No row with this SNAME exists yet, so one is inserted with the parameters already
            ' bound.
            If ret = 0 Then
                DBcmd.CommandText = "INSERT INTO TWebsocketConnector (ACTIVE,CHANNEL,FORCEROUTER,ISREMOTECONNECTION,NETWORK,PORT,TARGET,SNAME) VALUES (@ACTIVE,@CHANNEL,@FORCEROUTER,@ISREMOTECONNECTION,@NETWORK,@PORT,@TARGET,@SNAME)"
                ret = DBcmd.ExecuteNonQuery
            End If

            ' The collections are copied to lists so that their counts can be compared with the
            ' row totals the child writers return.
            Dim inputReads As List(Of clsHostWebsocketRead) = WebsocketConnector.Reads.ToList
            Dim inputWrites As List(Of clsHostWebsocketWrite) = WebsocketConnector.Writes.ToList

            ' Both child writers open their own connections and catch their own errors, returning
            ' -1. Because -1 can never equal a list count, a failure there turns into a 0 result
            ' here rather than an exception.
            Dim schreibeIOReads As Integer = schreibeWebsocketConnectorReads(inputReads, WebsocketConnector.sName)
            Dim schreibeIOWrites As Integer = schreibeWebsocketConnectorWrites(inputWrites, WebsocketConnector.sName)

            ' Example: a header that writes 1 row, 3 reads returning 3 and 2 writes returning 2
            ' give three True flags, and If yields 1 when AllTrue returns True. An empty Reads
            ' list counts as success, because 0 equals 0.
            Dim TWebsocketConnectorSuccess As Boolean = (ret = 1)
            Dim TWebsocketConnectorReadsSuccess As Boolean = (schreibeIOReads = inputReads.Count)
            Dim TWebsocketConnectorWritesSuccess As Boolean = (schreibeIOWrites = inputWrites.Count)
            Dim _allTrue = AllTrue(TWebsocketConnectorSuccess, TWebsocketConnectorReadsSuccess, TWebsocketConnectorWritesSuccess)
            Return If(_allTrue, 1, 0)

        Catch ex As Exception
            LogError(ex)
        Finally
            ReleaseSQLObjects(DBcmd.Connection, DBcmd)
        End Try
        ' Reached only after an exception was caught; the Finally block has already released the
        ' command and connection.
        Return 0
    End Function

    ''' <summary>
    ''' Replaces all read rows of a connector. It first deletes every TWebsocketConnectorRead row
    ''' whose REFHOST equals refsname, then upserts each item on the pair refDKSName and refHost.
    ''' Returns the summed row count, normally one per item, or -1 after a logged exception.
    ''' </summary>
    Public Overrides Function schreibeWebsocketConnectorReads(inputReads As List(Of clsHostWebsocketRead), refsname As String) As Integer
        Dim DBcmd As New SqlCommand
        Dim ret As Integer
        Dim ret2 As Integer = 0
        Try
            ' Deleting first means that items dropped from the list disappear from the table
            ' instead of remaining. The delete runs on its own connection before this one is
            ' opened.
            DeleteWebsocketConnectorReads(refsname)
            DBcmd.Connection = GetNewSqlConnection(DBConnectionType.Config)
            For Each _Read In inputReads
                DBcmd.CommandText = "UPDATE TWebsocketConnectorRead set ACTIVE=@ACTIVE,DKNEWNAME=@DKNEWNAME WHERE REFDKSNAME=@REFDKSNAME AND REFHOST=@REFHOST"
                DBcmd.Parameters.Clear()
                DBcmd.Parameters.AddWithValue("@ACTIVE", _Read.Active.BoolToDBString)
                DBcmd.Parameters.AddWithValue("@DKNEWNAME", _Read.DKNewName)
                DBcmd.Parameters.AddWithValue("@REFDKSNAME", _Read.refDKSName)
                DBcmd.Parameters.AddWithValue("@REFHOST", _Read.refHost)
                Dim _Ret As Integer = 0
                _Ret = DBcmd.ExecuteNonQuery
                ' After the delete, an item whose refHost equals refsname finds no row and is
                ' inserted. If the list holds the same refDKSName and refHost twice, the second
                ' pass updates the row the first pass inserted, so each item still adds 1.
                ' Example: three items give a total of 3.
                If _Ret = 0 Then
                    DBcmd.CommandText = "INSERT INTO TWebsocketConnectorRead (ACTIVE,DKNEWNAME,REFDKSNAME,REFHOST) VALUES (@ACTIVE,@DKNEWNAME,@REFDKSNAME,@REFHOST)"
                    _Ret = DBcmd.ExecuteNonQuery
                End If
                ret2 += _Ret
            Next
            ret = ret2
        Catch ex As Exception
            LogError(ex)
            ret = -1
        Finally
            ReleaseSQLObjects(DBcmd.Connection, DBcmd)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Applies the same delete-then-upsert procedure as the read writer to TWebsocketConnectorWrite
    ''' rows. Returns the summed row count, or -1 after a logged exception.
    ''' </summary>
    Public Overrides Function schreibeWebsocketConnectorWrites(inputWrites As List(Of clsHostWebsocketWrite), refsname As String) As Integer
        Dim DBcmd As New SqlCommand
        Dim ret As Integer
        Dim ret2 As Integer = 0
        Try
            DeleteWebsocketConnectorWrites(refsname)
            DBcmd.Connection = GetNewSqlConnection(DBConnectionType.Config)
            For Each _Write In inputWrites
                DBcmd.CommandText = "UPDATE TWebsocketConnectorWrite set ACTIVE=@ACTIVE,DKNEWNAME=@DKNEWNAME WHERE REFDKSNAME=@REFDKSNAME AND REFHOST=@REFHOST"
                DBcmd.Parameters.Clear()
                DBcmd.Parameters.AddWithValue("@ACTIVE", _Write.Active.BoolToDBString)
                DBcmd.Parameters.AddWithValue("@DKNEWNAME", _Write.DKNewName)
                DBcmd.Parameters.AddWithValue("@REFDKSNAME", _Write.refDKSName)
                DBcmd.Parameters.AddWithValue("@REFHOST", _Write.refHost)
                Dim _Ret As Integer = 0
                _Ret = DBcmd.ExecuteNonQuery
                If _Ret = 0 Then
                    DBcmd.CommandText = "INSERT INTO TWebsocketConnectorWrite (ACTIVE,DKNEWNAME,REFDKSNAME,REFHOST) VALUES (@ACTIVE,@DKNEWNAME,@REFDKSNAME,@REFHOST)"
                    _Ret = DBcmd.ExecuteNonQuery
                End If
                ret2 += _Ret
            Next
            ret = ret2
        Catch ex As Exception
            LogError(ex)
            ret = -1
        Finally
            ReleaseSQLObjects(DBcmd.Connection, DBcmd)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Deletes the connector row and all of its read and write rows, and returns the sum of the
    ''' three counts. Example: 1 connector row, 3 reads and 2 writes give 6. The child deletes catch
    ''' their own errors, so a -1 from either is added into the sum. An exception in the first
    ''' DELETE skips both child deletes and returns -1.
    ''' </summary>
    Public Overrides Function DeleteWebsocketConnector(WebsocketConnector As clsHostWebsocketConnector) As Integer
        Dim ret As Integer
        Dim cmd As New SqlCommand
        Dim ret2 As Integer = 0
        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config)
            cmd.CommandText = "DELETE FROM TWebsocketConnector WHERE SNAME=@SNAME"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@SNAME", WebsocketConnector.sName)
            ret2 += cmd.ExecuteNonQuery
            ret2 += DeleteWebsocketConnectorReads(WebsocketConnector.sName)
            ret2 += DeleteWebsocketConnectorWrites(WebsocketConnector.sName)
            ret = ret2
        Catch ex As Exception
            LogError(ex)
            ret = -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Removes every read row whose REFHOST equals refsname and returns how many were removed: 0 if
    ''' none, -1 after a logged exception. It is used both before reads are rewritten and when a
    ''' connector is deleted.
    ''' </summary>
    Public Overrides Function DeleteWebsocketConnectorReads(refsname As String) As Integer
        Dim ret As Integer
        Dim cmd As New SqlCommand
        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config)
            cmd.CommandText = "DELETE FROM TWebsocketConnectorRead WHERE REFHOST=@REFHOST"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@REFHOST", refsname)
            ret = cmd.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex)
            ret = -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Works like the read delete but on TWebsocketConnectorWrite, with the same return values.
    ''' </summary>
    Public Overrides Function DeleteWebsocketConnectorWrites(refsname As String) As Integer
        Dim ret As Integer
        Dim cmd As New SqlCommand
        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config)
            cmd.CommandText = "DELETE FROM TWebsocketConnectorWrite WHERE REFHOST=@REFHOST"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@REFHOST", refsname)
            ret = cmd.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex)
            ret = -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd)
        End Try
        Return ret
    End Function

#End Region

#End Region


End Class
