' Stores and loads user accounts and websocket connector settings in a Firebird database over the
' config connection. Each method opens its own connection with GetNewFBConnection, runs
' parameterized SQL, sends any exception to LogError and frees the connection, command and reader
' in Finally through ReleaseFBObjects. Login reads the TUser row for a name and recomputes the
' password hash with the stored salt and iteration count. Most user write methods try an UPDATE
' first and INSERT when no row matched, while the websocket tables use Firebird's UPDATE OR INSERT
' ... MATCHING. Write methods return -1 on an exception, and read methods return whatever they had
' built when it occurred.
Imports System.Collections.ObjectModel
Imports SiMon_Classes
Imports GarroDor.DB
Imports FirebirdSql.Data.FirebirdClient

Partial Public Class SQLDBHandlingFirebird
    Inherits SIMON.SQLDBHandlingBase

#Region "User"

    ''' <summary>
    ''' Returns a filled clsUser only when the name exists, PasswortHash is not NULL and the
    ''' recomputed hash matches. In every other case, including an exception, it returns Nothing.
    ''' </summary>
    Public Overrides Function UserLoginWithUserReturningWithDB(ByVal Benutzername As String, ByVal Passwort As String) As clsUser
        Dim erg As clsUser = Nothing
        Dim Cmd As New FbCommand
        Dim Reader As FbDataReader = Nothing
        Try
            Cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            Cmd.CommandText = "SELECT * FROM TUser WHERE Benutzername=@Benutzername"
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("@Benutzername", Benutzername)
            Reader = Cmd.ExecuteReader

            ' Only the first row returned for the name is checked, so a second row with the same
            ' Benutzername is never tried.
            If Reader.Read() Then
                If Not IsDBNull(Reader.Item("PasswortHash")) Then
                    'Benutzer vorhanden > nun  Hash-Passwort bestimmen
                    Dim PasswortHash As Byte() = Reader.Item("PasswortHash")
                    ' Salt and iteration count are read without a DBNull check. If either is NULL,
                    ' the cast throws, the Catch logs it and erg stays Nothing.
                    Dim HashSalt As Byte() = Reader.Item("HashSalt")
                    Dim HashIterations As Integer = Convert.ToInt32(Reader.Item("HashIterations"))
                    ' The entered password is hashed as UTF-8 bytes with the stored salt,
                    ' iteration count and the stored hash's byte length. The arrays can only match
                    ' if the stored hash was produced the same way.
                    Dim PasswortEnteredEncrypted As Byte() = SiMonUserCrypt.GenerateHash(System.Text.Encoding.UTF8.GetBytes(Passwort), HashSalt, HashIterations, PasswortHash.Length)
                    ' SequenceEqual compares byte by byte and is False when the lengths differ.
                    If PasswortHash.SequenceEqual(PasswortEnteredEncrypted) Then
                        erg = New clsUser With {
                            .ID = Convert.ToInt32(Reader.Item("ID"))
                        }
                        If Not IsDBNull(Reader.Item("Benutzername")) Then erg.Benutzername = Reader.Item("Benutzername").ToString
                        If Not IsDBNull(Reader.Item("startupSchema")) Then erg.startupSchema = Reader.Item("startupSchema").ToString
                        If Not IsDBNull(Reader.Item("rightCalc")) Then erg.rightCalcView = Convert.ToInt32(Reader.Item("rightCalc"))
                        ' DirectCast to the enum succeeds only when the boxed column value has
                        ' exactly the enum's underlying type. Otherwise it throws, and the login
                        ' yields Nothing.
                        If Not IsDBNull(Reader.Item("rightConfig")) Then erg.rightConfigView = DirectCast(Reader.Item("rightConfig"), clsUser.UserTyp)
                        If Not IsDBNull(Reader.Item("rightDK")) Then erg.rightDKView = Convert.ToInt32(Reader.Item("rightDK"))
                        If Not IsDBNull(Reader.Item("rightRegeln")) Then erg.rightRegelView = Convert.ToInt32(Reader.Item("rightRegeln"))
                        If Not IsDBNull(Reader.Item("rightUser")) Then erg.rightUserView = Convert.ToInt32(Reader.Item("rightUser"))
                        If Not IsDBNull(Reader.Item("rightXAML")) Then erg.rightXAMLView = Convert.ToInt32(Reader.Item("rightXAML"))
                        If Not IsDBNull(Reader.Item("UserXamlTag")) Then erg.UserXamlTag = Reader.Item("UserXamlTag").ToString
                        ' The hash goes through SetPassword here, while LoadUser assigns
                        ' PasswortHash directly.
                        erg.SetPassword(PasswortHash)
                        erg.HashSalt = HashSalt
                        erg.HashIterations = HashIterations
                    End If
                End If
            End If
        Catch ex As Exception
            'nachricht und exit...
            LogError(ex, True, False)
        Finally
            ' The Finally block runs even after an exception, when Reader may still be Nothing.
            ReleaseFBObjects(Cmd.Connection, Cmd, Reader)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' ID 0 means a new row: it is inserted and the affected row count is returned. Any other ID is
    ''' updated, and if no row has that ID, it is inserted under that ID. An exception returns -1.
    ''' </summary>
    Public Overrides Function schreibeUser(User As clsUser) As Integer
        Dim Cmd As New FbCommand
        Dim anz = 0
        Try
            Cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            If User.ID = 0 Then
                ' No ID is supplied, so the database determines it. This method does not return
                ' the new ID; schreibeUserIDRet does.
                Cmd.CommandText = "INSERT INTO TUser " &
                    "(benutzername,startupSchema,rightConfig,rightUser,rightRegeln,rightXAML,rightDK,rightCalc,UserXamlTag,PasswortHash,HashSalt,HashIterations) " &
                    "VALUES (@benutzername,@startupSchema,@rightConfig,@rightUser,@rightRegeln,@rightXAML,@rightDK,@rightCalc,@UserXamlTag,@PasswortHash,@HashSalt,@HashIterations)"
            Else
                Cmd.CommandText = "UPDATE TUser SET " &
                    "benutzername=@benutzername, " &
                    "startupSchema=@startupSchema, " &
                    "rightConfig=@rightConfig," &
                    "rightUser=@rightUser," &
                    "rightRegeln=@rightRegeln," &
                    "rightXAML=@rightXAML," &
                    "rightDK=@rightDK," &
                    "rightCalc=@rightCalc," &
                    "UserXamlTag=@UserXamlTag," &
                    "PasswortHash=@PasswortHash," &
                    "HashSalt=@HashSalt," &
                    "HashIterations=@HashIterations " &
                    "where ID=@ID"
            End If
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("@Benutzername", User.Benutzername)
            Cmd.Parameters.AddWithValue("@startupSchema", User.startupSchema)
            Cmd.Parameters.AddWithValue("@rightConfig", User.rightConfigView)
            Cmd.Parameters.AddWithValue("@rightUser", User.rightUserView)
            Cmd.Parameters.AddWithValue("@rightRegeln", User.rightRegelView)
            Cmd.Parameters.AddWithValue("@rightXAML", User.rightXAMLView)
            Cmd.Parameters.AddWithValue("@rightDK", User.rightDKView)
            Cmd.Parameters.AddWithValue("@rightCalc", User.rightCalcView)
            Cmd.Parameters.AddWithValue("@UserXamlTag", User.UserXamlTag)
            Cmd.Parameters.AddWithValue("@PasswortHash", User.PasswortHash)
            Cmd.Parameters.AddWithValue("@HashSalt", User.HashSalt)
            Cmd.Parameters.AddWithValue("@HashIterations", User.HashIterations)
            ' @ID is added only for the UPDATE, because the plain INSERT text has no @ID
            ' placeholder.
            If User.ID <> 0 Then Cmd.Parameters.AddWithValue("@ID", User.ID)
            If User.ID = 0 Then
                'einfach zurückmelden
                Return Cmd.ExecuteNonQuery
            Else
                'Rückmeldung abwarten ob alles ok ist oder ob eingefügt werden muss
                anz = Cmd.ExecuteNonQuery()
                ' For example, a User with ID 42 that is absent from TUser makes the UPDATE affect
                ' 0 rows. The INSERT then reuses all bound parameters, including @ID=42, and anz
                ' becomes 1.
                If anz = 0 Then
                    'anscheinend noch kein Satz da ==> einfügen 
                    Cmd.CommandText = "INSERT INTO TUser " &
                        "(benutzername,startupSchema,rightConfig,rightUser,rightRegeln,rightXAML,rightDK,rightCalc,UserXamlTag,PasswortHash,HashSalt,HashIterations,ID) " &
                        "VALUES (@benutzername,@startupSchema,@rightConfig,@rightUser,@rightRegeln,@rightXAML,@rightDK,@rightCalc,@UserXamlTag,@PasswortHash,@HashSalt,@HashIterations,@ID)"
                    anz = Cmd.ExecuteNonQuery()
                End If
                Return anz
            End If
        Catch ex As Exception
            'nachricht und exit...
            LogError(ex, True, False)
            ' -1 tells callers a failure apart from 0, which means no row was written.
            Return -1
        Finally
            ReleaseFBObjects(Cmd.Connection, Cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Works like schreibeUser but keys on benutzername instead of ID. It never sets ID, so an
    ''' inserted row gets its ID from the database.
    ''' </summary>
    Public Overrides Function schreibeUserByUsername(User As clsUser) As Integer
        Dim Cmd As New FbCommand
        Dim anz = 0
        Try
            Cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            Cmd.CommandText = "UPDATE TUser SET " &
                    "startupSchema=@startupSchema, " &
                    "rightConfig=@rightConfig," &
                    "rightUser=@rightUser," &
                    "rightRegeln=@rightRegeln," &
                    "rightXAML=@rightXAML," &
                    "rightDK=@rightDK," &
                    "rightCalc=@rightCalc," &
                    "UserXamlTag=@UserXamlTag," &
                    "PasswortHash=@PasswortHash," &
                    "HashSalt=@HashSalt," &
                    "HashIterations=@HashIterations " &
                    "where benutzername=@benutzername"
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("@startupSchema", User.startupSchema)
            Cmd.Parameters.AddWithValue("@rightConfig", User.rightConfigView)
            Cmd.Parameters.AddWithValue("@rightUser", User.rightUserView)
            Cmd.Parameters.AddWithValue("@rightRegeln", User.rightRegelView)
            Cmd.Parameters.AddWithValue("@rightXAML", User.rightXAMLView)
            Cmd.Parameters.AddWithValue("@rightDK", User.rightDKView)
            Cmd.Parameters.AddWithValue("@rightCalc", User.rightCalcView)
            Cmd.Parameters.AddWithValue("@UserXamlTag", User.UserXamlTag)

            ' The name appears in the UPDATE only as the WHERE key, and in the fallback INSERT as
            ' a column value.
            Cmd.Parameters.AddWithValue("@benutzername", User.Benutzername)
            Cmd.Parameters.AddWithValue("@PasswortHash", User.PasswortHash)
            Cmd.Parameters.AddWithValue("@HashSalt", User.HashSalt)
            Cmd.Parameters.AddWithValue("@HashIterations", User.HashIterations)

            'Rückmeldung abwarten ob alles ok ist oder ob eingefügt werden muss
            anz = Cmd.ExecuteNonQuery()
            ' No row carries this name yet, so the same parameters are reused to insert it.
            If anz = 0 Then
                'anscheinend noch kein Satz da ==> einfügen 
                Cmd.CommandText = "INSERT INTO TUser " &
                        "(startupSchema,rightConfig,rightUser,rightRegeln,rightXAML,rightDK,rightCalc,UserXamlTag,benutzername,PasswortHash,HashSalt,HashIterations) " &
                        "VALUES (@startupSchema,@rightConfig,@rightUser,@rightRegeln,@rightXAML,@rightDK,@rightCalc,@UserXamlTag,@benutzername,@PasswortHash,@HashSalt,@HashIterations)"
                anz = Cmd.ExecuteNonQuery()
            End If
            Return anz
        Catch ex As Exception
            'nachricht und exit...
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(Cmd.Connection, Cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Writes only name, startupSchema, UserXamlTag and the hash fields. The right columns are
    ''' untouched on UPDATE and not supplied on INSERT. RETURNING id makes ExecuteScalar yield the
    ''' row's ID.
    ''' </summary>
    Public Overrides Function schreibeUserIDRet(User As clsUser) As Long
        Dim Cmd As New FbCommand
        Try
            Cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            ' Unlike schreibeUser, there is no INSERT fallback when the UPDATE matches no row.
            If User.ID = 0 Then
                Cmd.CommandText = "INSERT INTO TUser " &
                    "(benutzername,startupSchema,UserXamlTag,PasswortHash,HashSalt,HashIterations) " &
                    "VALUES (@benutzername,@startupSchema,@UserXamlTag,@PasswortHash,@HashSalt,@HashIterations) " &
                    "RETURNING id"
            Else
                Cmd.CommandText = "UPDATE TUser SET " &
                    "benutzername=@benutzername, " &
                    "startupSchema=@startupSchema," &
                    "UserXamlTag=@UserXamlTag," &
                    "PasswortHash=@PasswortHash," &
                    "HashSalt=@HashSalt," &
                    "HashIterations=@HashIterations " &
                    "where ID=@ID " &
                    "RETURNING id"
            End If
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("@Benutzername", User.Benutzername)
            Cmd.Parameters.AddWithValue("@startupSchema", User.startupSchema)
            Cmd.Parameters.AddWithValue("@UserXamlTag", User.UserXamlTag)
            Cmd.Parameters.AddWithValue("@PasswortHash", User.PasswortHash)
            Cmd.Parameters.AddWithValue("@HashSalt", User.HashSalt)
            Cmd.Parameters.AddWithValue("@HashIterations", User.HashIterations)
            If User.ID <> 0 Then Cmd.Parameters.AddWithValue("@ID", User.ID)
            Dim Ret = Cmd.ExecuteScalar()
            ' Convert.ToInt64 accepts whichever integer type the driver returns for the ID column.
            Return Convert.ToInt64(Ret)
        Catch ex As Exception
            'nachricht und exit...
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(Cmd.Connection, Cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Returns the number of deleted rows: 0 when no row has the ID, and -1 on an exception.
    ''' </summary>
    Public Overrides Function DeleteUserByID(ID As Long) As Integer
        Dim Cmd As New FbCommand
        Try
            Cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            Cmd.CommandText = "DELETE FROM TUser WHERE ID=@ID"
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("@ID", ID)
            Return Cmd.ExecuteNonQuery
        Catch ex As Exception
            'nachricht und exit...
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(Cmd.Connection, Cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Returns all users sorted by benutzername. An exception during reading yields the users
    ''' collected up to that point.
    ''' </summary>
    Public Overrides Function LoadUser(Optional Upload As Boolean = False) As ObservableCollection(Of clsUser)
        Dim erg As System.Collections.ObjectModel.ObservableCollection(Of clsUser) = New System.Collections.ObjectModel.ObservableCollection(Of clsUser)
        Dim Cmd As New FbCommand
        Dim Reader As FbDataReader = Nothing
        Try
            Cmd.CommandText = "SELECT * FROM TUser"
            Cmd.CommandText &= " ORDER BY benutzername"
            Cmd.Parameters.Clear()
            Cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            Reader = Cmd.ExecuteReader
            Dim akt As New clsUser
            While Reader.Read()
                ' A new clsUser is created per row, so each collection entry is a separate object
                ' rather than one instance overwritten repeatedly.
                akt = New clsUser With {
                    .ID = Convert.ToInt32(Reader.Item("ID"))
                }
                If Not IsDBNull(Reader.Item("Benutzername")) Then akt.Benutzername = Reader.Item("Benutzername").ToString
                If Not IsDBNull(Reader.Item("startupSchema")) Then akt.startupSchema = Reader.Item("startupSchema").ToString
                If Not IsDBNull(Reader.Item("rightCalc")) Then akt.rightCalcView = Convert.ToInt32(Reader.Item("rightCalc"))
                If Not IsDBNull(Reader.Item("rightConfig")) Then akt.rightConfigView = DirectCast(Reader.Item("rightConfig"), clsUser.UserTyp)
                If Not IsDBNull(Reader.Item("rightDK")) Then akt.rightDKView = Convert.ToInt32(Reader.Item("rightDK"))
                If Not IsDBNull(Reader.Item("rightRegeln")) Then akt.rightRegelView = Convert.ToInt32(Reader.Item("rightRegeln"))
                If Not IsDBNull(Reader.Item("rightUser")) Then akt.rightUserView = Convert.ToInt32(Reader.Item("rightUser"))
                If Not IsDBNull(Reader.Item("rightXAML")) Then akt.rightXAMLView = Convert.ToInt32(Reader.Item("rightXAML"))
                If Not IsDBNull(Reader.Item("UserXamlTag")) Then akt.UserXamlTag = Reader.Item("UserXamlTag").ToString
                ' The raw PasswortHash, salt and iteration count are copied into the objects so
                ' that saving them back keeps the stored credentials.
                If Not IsDBNull(Reader.Item("PasswortHash")) Then akt.PasswortHash = Reader.Item("PasswortHash")
                If Not IsDBNull(Reader.Item("HashSalt")) Then akt.HashSalt = Reader.Item("HashSalt")
                If Not IsDBNull(Reader.Item("HashIterations")) Then akt.HashIterations = Convert.ToInt32(Reader.Item("HashIterations"))
                erg.Add(akt)
            End While
        Catch ex As Exception
            'nachricht und exit...
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(Cmd.Connection, Cmd, Reader)
        End Try
        ' An empty table gives an empty collection, not Nothing.
        Return erg
    End Function

#End Region

#Region "Websocket"

    ''' <summary>
    ''' Upserts the connector row keyed on SNAME, then saves its read and write lists through
    ''' separate methods. Returns 1 only if all three steps report the expected counts, 0 if any
    ''' count differs, and -1 on an exception here.
    ''' </summary>
    Public Overrides Function schreibeWebsocketConnector(WebsocketConnector As clsHostWebsocketConnector) As Integer
        Dim Cmd As New FbCommand
        Try
            Cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            Cmd.CommandText = "UPDATE OR INSERT INTO TWebsocketConnector " &
                "(ACTIVE,CHANNEL,FORCEROUTER,ISREMOTECONNECTION,NETWORK,PORT,TARGET,SNAME) " &
                "VALUES (@ACTIVE,@CHANNEL,@FORCEROUTER,@ISREMOTECONNECTION,@NETWORK,@PORT,@TARGET,@SNAME) " &
                "MATCHING (SNAME)"
            Cmd.Parameters.Clear()
            ' Boolean flags are stored through BoolToDBString rather than as native booleans.
            Cmd.Parameters.AddWithValue("@ACTIVE", WebsocketConnector.Active.BoolToDBString)
            Cmd.Parameters.AddWithValue("@CHANNEL", WebsocketConnector.Channel)
            Cmd.Parameters.AddWithValue("@FORCEROUTER", WebsocketConnector.ForceRouter.BoolToDBString)
            Cmd.Parameters.AddWithValue("@ISREMOTECONNECTION", WebsocketConnector.IsRemoteConnection.BoolToDBString)
            Cmd.Parameters.AddWithValue("@NETWORK", WebsocketConnector.Network)
            Cmd.Parameters.AddWithValue("@PORT", WebsocketConnector.Port)
            Cmd.Parameters.AddWithValue("@TARGET", WebsocketConnector.Target)
            Cmd.Parameters.AddWithValue("@SNAME", WebsocketConnector.sName)
            Dim erg = Cmd.ExecuteNonQuery
            ' schreibeWebsocketConnectorReads opens its own connection, so the connector row and
            ' its reads are written through different connections.
            Dim clsRead = schreibeWebsocketConnectorReads(WebsocketConnector.Reads.ToList, WebsocketConnector.sName)
            Dim clsWrite = schreibeWebsocketConnectorWrites(WebsocketConnector.Writes.ToList, WebsocketConnector.sName)
            ' For example, with 3 reads and 2 writes, the result is 1 only if erg is 1, clsRead is
            ' 3 and clsWrite is 2. A -1 from a sub-method never equals a list count, so it turns
            ' into 0.
            Dim allOk = AllTrue(erg = 1, clsRead = WebsocketConnector.Reads.ToList.Count, clsWrite = WebsocketConnector.Writes.ToList.Count)
            Return If(allOk, 1, 0)
        Catch ex As Exception
            'nachricht und exit...
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(Cmd.Connection, Cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the reads for refsname by deleting them first and then upserting each item keyed on
    ''' (REFDKSNAME, REFHOST). Returns the summed affected row count, or -1 on an exception.
    ''' </summary>
    Public Overrides Function schreibeWebsocketConnectorReads(inputReads As List(Of clsHostWebsocketRead), refsname As String) As Integer
        Dim anz = 0
        Dim Cmd As New FbCommand
        Try
            'alle löschen...
            Me.DeleteWebsocketConnectorReads(refsname)
            ' Because deletion runs before this, any read missing from inputReads is no longer
            ' stored afterwards. refsname is used only for that deletion; each row's REFHOST comes
            ' from its item.
            Cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            'neu schreiben...
            Cmd.CommandText = "UPDATE OR INSERT INTO TWebsocketConnectorRead " &
                    "(ACTIVE,DKNEWNAME,REFDKSNAME,REFHOST) " &
                    "VALUES (@ACTIVE,@DKNEWNAME,@REFDKSNAME,@REFHOST) " &
                    "MATCHING (REFDKSNAME,REFHOST)"
            ' An empty list writes nothing and returns 0, which still equals a list count of 0 in
            ' schreibeWebsocketConnector.
            For Each ReadsItem In inputReads
                ' The command text is reused, so only the parameters are cleared and rebound for
                ' each item.
                Cmd.Parameters.Clear()
                Cmd.Parameters.AddWithValue("@ACTIVE", ReadsItem.Active.BoolToDBString)
                Cmd.Parameters.AddWithValue("@DKNEWNAME", ReadsItem.DKNewName)
                Cmd.Parameters.AddWithValue("@REFDKSNAME", ReadsItem.refDKSName)
                Cmd.Parameters.AddWithValue("@REFHOST", ReadsItem.refHost)
                ' Each UPDATE OR INSERT normally affects one row, so anz ends up equal to the
                ' number of items.
                anz += Cmd.ExecuteNonQuery
            Next
        Catch ex As Exception
            'nachricht und exit...
            LogError(ex, True, False)
            ' Returning from Catch still runs Finally, which releases the connection.
            Return -1
        Finally
            ReleaseFBObjects(Cmd.Connection, Cmd, Nothing)
        End Try
        Return anz
    End Function

#End Region

End Class
