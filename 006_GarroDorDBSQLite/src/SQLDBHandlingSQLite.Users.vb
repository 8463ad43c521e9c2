' Reads and writes user accounts in a SQLite configuration database, and removes an SNMP manager
' together with its read-address and write-address rows. Each method opens its own Config
' connection through GetNewSqliteConnection and runs parameterised commands, with the table name
' formatted into the SQL text. Each method releases its connection and command in its Finally
' block. Exceptions are logged through LogError and turned into a sentinel: -1 for the write and
' delete methods, 0 for UserLogin, Nothing for the password login, and whatever was read so far
' for LoadUser. The password login recomputes a hash from the stored salt and iteration count and
' compares it with the stored hash, while the write methods store the hash, salt and iterations
' exactly as they are found on the clsUser.
Imports Microsoft.Data.Sqlite
Imports System.Collections.ObjectModel
Imports SiMon_Classes
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Text

Partial Public Class SQLDBHandlingSQLite
    Inherits SIMON.SQLDBHandlingBase

    ''' <summary>
    ''' Deletes the manager row first and touches the address tables only when that removed
    ''' something. It returns the total number of rows removed across the three tables, 0 when no
    ''' manager row matched, or -1 on an exception. Example: a manager with 2 read-address rows and
    ''' 1 write-address row returns 1 + 2 + 1 = 4.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigSNMP(ByVal snmpManager As clsConfigSNMPManager) As Integer
        Dim dbCmd As New SqliteCommand
        Dim iRet As Integer
        Dim iRetVal As Integer = 0

        Try
            dbCmd.CommandText = String.Format("DELETE FROM {0} WHERE SNAME = @sname", "TCONFIGSNMP")
            dbCmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            dbCmd.Parameters.Clear()
            dbCmd.Parameters.AddWithValue("@sname", snmpManager.SName)
            iRet = dbCmd.ExecuteNonQuery
            ' This early return means a name that is not present leaves both address tables
            ' untouched, and the caller gets 0 instead of a count.
            If iRet = 0 Then Return 0

            iRetVal += iRet

            ' The address rows are always deleted by SName. When the passed object holds
            ' addresses but the table has no matching rows, a warning is logged and the
            ' manager row still counts.
            dbCmd.CommandText = String.Format("DELETE FROM {0} WHERE REFSNAME = @refsname", "TCONFIGSNMPREADADDR")
            ' The parameter collection is cleared because the name changes from @sname to
            ' @refsname; otherwise the old parameter would stay bound to the command.
            dbCmd.Parameters.Clear()
            dbCmd.Parameters.AddWithValue("@refsname", snmpManager.SName)
            iRet = dbCmd.ExecuteNonQuery
            ' The warning is only a log entry; the running total still grows and the method still
            ' returns at least the 1 from the manager row.
            If iRet = 0 AndAlso snmpManager.ReadAddrs.Count > 0 Then
                LogInfo($"WARNING: There were no read-addresses found to delete while deleting Snmp-Manager: {snmpManager.SName}.", True, False)
            End If
            iRetVal += iRet

            dbCmd.CommandText = String.Format("DELETE FROM {0} WHERE REFSNAME = @refsname", "TCONFIGSNMPWRITEADDR")
            dbCmd.Parameters.Clear()
            dbCmd.Parameters.AddWithValue("@refsname", snmpManager.SName)
            iRet = dbCmd.ExecuteNonQuery
            If iRet = 0 AndAlso snmpManager.WriteAddrs.Count > 0 Then
                LogInfo($"WARNING: There were no write-addresses found to delete while deleting Snmp-Manager: {snmpManager.SName}.", True, False)
            End If
            iRetVal += iRet

            Return iRetVal

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ' This runs on every path, including the early Return 0, so the connection opened for
            ' the first DELETE is released in all cases.
            ReleaseDBObjects(dbCmd.Connection, dbCmd, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Returns the ID of the TUSER row whose name and stored hash both equal the values on the
    ''' passed clsUser, comparing the hash bytes directly rather than recomputing them. When no row
    ''' matches, ExecuteScalar yields Nothing and Convert.ToInt64(Nothing) gives 0; a logged
    ''' exception also leaves 0.
    ''' </summary>
    Public Overrides Function UserLogin(USER As clsUser) As Long
        Dim UserID As Long = 0
        Dim sqlcmd As New SqliteCommand

        Try
            sqlcmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            sqlcmd.CommandText = String.Format("SELECT ID FROM {0} WHERE Benutzername=@Benutzername AND PasswortHash=@PasswortHash", "TUSER")
            sqlcmd.Parameters.Clear()
            sqlcmd.Parameters.AddWithValue("@Benutzername", USER.Benutzername)
            sqlcmd.Parameters.AddWithValue("@PasswortHash", USER.PasswortHash)

            ' If several rows match, ExecuteScalar takes only the first column of the first row.
            UserID = Convert.ToInt64(sqlcmd.ExecuteScalar())
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(sqlcmd.Connection, sqlcmd, Nothing)
        End Try

        Return UserID
    End Function
    ''' <summary>
    ''' Looks the user up by name and hashes the supplied plain password with the stored salt,
    ''' iteration count and hash length. It returns a filled clsUser only when the result equals the
    ''' stored hash byte for byte. It returns Nothing for an unknown name, a NULL stored hash, a
    ''' mismatch, or any exception.
    ''' </summary>
    Public Overrides Function UserLoginWithUserReturningWithDB(Benutzername As String, Passwort As String) As clsUser
        Dim sqlcmd As New SqliteCommand
        Dim sqlDataR As SqliteDataReader = Nothing
        Dim sUser As clsUser = Nothing

        Try
            sqlcmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            sqlcmd.CommandText = String.Format("SELECT * FROM {0} WHERE Benutzername=@Benutzername", "TUSER")
            sqlcmd.Parameters.Clear()
            sqlcmd.Parameters.AddWithValue("@Benutzername", Benutzername)

            sqlDataR = sqlcmd.ExecuteReader()

            ' Only the first row for the name is read; any further rows with the same name are
            ' ignored.
            If sqlDataR.Read Then
                ' Get PasswordHash and assoziated Salt and iterations
                If Not IsDBNull(sqlDataR("PasswortHash")) Then
                    ' Lets check if passwords match
                    Dim pwHash As Byte() = CType(sqlDataR("PasswortHash"), Byte())
                    ' HashSalt and HashIterations are read without DBNull checks. A NULL in either
                    ' makes the conversion throw, which lands in the Catch block and the method
                    ' returns Nothing.
                    Dim HashSalt As Byte() = CType(sqlDataR("HashSalt"), Byte())
                    Dim HashIterations As Integer = Convert.ToInt32(sqlDataR("HashIterations"))

                    ' The plain password is encoded as UTF-8 before hashing, so the same text
                    ' always produces the same input bytes for the comparison.
                    Dim newHashFromInput As Byte() = SiMonUserCrypt.GenerateHash(System.Text.Encoding.UTF8.GetBytes(Passwort), HashSalt, HashIterations, pwHash.Length)

                    ' Compare both hashes
                    If pwHash.SequenceEqual(newHashFromInput) = False Then
                        ' Password do not match
                        Return Nothing
                    End If


                    ' The user object is only created after the hash check has passed, so a wrong
                    ' password never returns partially filled data. Optional columns are copied
                    ' only when they are non-NULL and otherwise keep the clsUser defaults.
                    sUser = New clsUser With {.ID = Convert.ToInt32(sqlDataR("ID"))}

                    If Not IsDBNull(sqlDataR("Benutzername")) Then sUser.Benutzername = sqlDataR("Benutzername").ToString
                    If Not IsDBNull(sqlDataR("startupSchema")) Then sUser.startupSchema = sqlDataR("startupSchema").ToString

                    If Not IsDBNull(sqlDataR("rightCalc")) Then sUser.rightCalcView = Convert.ToInt32(sqlDataR("rightCalc"))
                    ' rightConfig is cast to the clsUser.UserTyp enum, while the other rights stay
                    ' plain integers.
                    If Not IsDBNull(sqlDataR("rightConfig")) Then sUser.rightConfigView = CType(Convert.ToInt32(sqlDataR("rightConfig")), clsUser.UserTyp)
                    If Not IsDBNull(sqlDataR("rightDK")) Then sUser.rightDKView = Convert.ToInt32(sqlDataR("rightDK"))
                    If Not IsDBNull(sqlDataR("rightRegeln")) Then sUser.rightRegelView = Convert.ToInt32(sqlDataR("rightRegeln"))
                    If Not IsDBNull(sqlDataR("rightUser")) Then sUser.rightUserView = Convert.ToInt32(sqlDataR("rightUser"))
                    If Not IsDBNull(sqlDataR("rightXAML")) Then sUser.rightXAMLView = Convert.ToInt32(sqlDataR("rightXAML"))
                    If Not IsDBNull(sqlDataR("UserXamlTag")) Then sUser.UserXamlTag = sqlDataR("UserXamlTag").ToString
                    ' The stored hash, salt and iteration count just verified are put back onto
                    ' the returned user.
                    sUser.SetPassword(pwHash)
                    sUser.HashSalt = HashSalt
                    sUser.HashIterations = HashIterations
                End If
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' The reader is released together with the command and the connection, and this also
            ' happens after the Return Nothing on a mismatch.
            ReleaseSqliteObjects(sqlcmd.Connection, sqlcmd, sqlDataR)
        End Try

        Return sUser
    End Function

    ''' <summary>
    ''' Inserts when ID is 0; otherwise it updates by ID and falls back to an insert with that ID
    ''' when the update matched no row. It returns the number of rows affected, or -1 on an
    ''' exception.
    ''' </summary>
    Public Overrides Function schreibeUser(User As clsUser) As Integer
        Dim sQLcmd As New SqliteCommand
        Dim iRetVal As Integer = 0

        Try
            sQLcmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            ' Fall 1: User neu anlegen
            If User.ID = 0 Then
                sQLcmd.CommandText = String.Format("INSERT INTO {0} (benutzername,startupSchema,rightConfig,rightUser,rightRegeln,rightXAML,rightDK,rightCalc,UserXamlTag,PasswortHash,HashSalt,HashIterations) VALUES (@benutzername,@startupSchema,@rightConfig,@rightUser,@rightRegeln,@rightXAML,@rightDK,@rightCalc,@UserXamlTag,@PasswortHash,@HashSalt,@HashIterations)", "TUSER")
            Else
                ' Fall 2: User mit vorhandener ID updaten
                sQLcmd.CommandText = String.Format("UPDATE {0} SET benutzername=@benutzername, startupSchema=@startupSchema, rightConfig=@rightConfig,rightUser=@rightUser,rightRegeln=@rightRegeln,rightXAML=@rightXAML,rightDK=@rightDK,rightCalc=@rightCalc,UserXamlTag=@UserXamlTag,PasswortHash=@PasswortHash,HashSalt=@HashSalt,HashIterations=@HashIterations where ID=@ID", "TUSER")
            End If

            ' All parameters are bound once and shared by whichever statement runs, including the
            ' fallback insert. That is why @ID is added whenever ID is non-zero.
            sQLcmd.Parameters.Clear()
            sQLcmd.Parameters.AddWithValue("@benutzername", User.Benutzername)
            sQLcmd.Parameters.AddWithValue("@startupSchema", User.startupSchema)
            sQLcmd.Parameters.AddWithValue("@rightConfig", User.rightConfigView)
            sQLcmd.Parameters.AddWithValue("@rightUser", User.rightUserView)
            sQLcmd.Parameters.AddWithValue("@rightRegeln", User.rightRegelView)
            sQLcmd.Parameters.AddWithValue("@rightXAML", User.rightXAMLView)
            sQLcmd.Parameters.AddWithValue("@rightDK", User.rightDKView)
            sQLcmd.Parameters.AddWithValue("@rightCalc", User.rightCalcView)
            sQLcmd.Parameters.AddWithValue("@UserXamlTag", User.UserXamlTag)

            sQLcmd.Parameters.AddWithValue("@PasswortHash", User.PasswortHash)
            sQLcmd.Parameters.AddWithValue("@HashSalt", User.HashSalt)
            sQLcmd.Parameters.AddWithValue("@HashIterations", User.HashIterations)

            If User.ID <> 0 Then
                sQLcmd.Parameters.AddWithValue("@ID", User.ID)
            End If

            ' Fall 1 => Insert
            If User.ID = 0 Then
                ' For a new user the generated ID is not read back; schreibeUserIDRet is the
                ' variant that returns it.
                Return sQLcmd.ExecuteNonQuery()
            End If

            ' Fall 2 => Update
            iRetVal = sQLcmd.ExecuteNonQuery()
            ' Example: saving a user with ID 7 into a table with no row 7 gives 0 from the UPDATE.
            ' The row is then created with ID 7 and the method returns 1.
            If iRetVal = 0 Then
                ' Insert with ID
                sQLcmd.CommandText = String.Format("INSERT INTO {0} (benutzername,startupSchema,rightConfig,rightUser,rightRegeln,rightXAML,rightDK,rightCalc,UserXamlTag,PasswortHash,HashSalt,HashIterations,ID) VALUES (@benutzername,@startupSchema,@rightConfig,@rightUser,@rightRegeln,@rightXAML,@rightDK,@rightCalc,@UserXamlTag,@PasswortHash,@HashSalt,@HashIterations,@ID)", "TUSER")
                iRetVal = sQLcmd.ExecuteNonQuery()
            End If

            Return iRetVal


        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(sQLcmd.Connection, sQLcmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Upserts keyed on benutzername instead of ID: it updates every other column for rows with
    ''' that name, then inserts when none matched. The ID is never written, so an inserted row gets
    ''' whatever ID the table assigns. It returns rows affected, or -1 on an exception.
    ''' </summary>
    Public Overrides Function schreibeUserByUsername(User As clsUser) As Integer
        Dim sQLcmd As New SqliteCommand
        Dim iRetVal As Integer = 0

        Try
            sQLcmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            ' first try update by username
            sQLcmd.CommandText = String.Format("UPDATE {0} SET startupSchema=@startupSchema, rightConfig=@rightConfig,rightUser=@rightUser,rightRegeln=@rightRegeln,rightXAML=@rightXAML,rightDK=@rightDK,rightCalc=@rightCalc,UserXamlTag=@UserXamlTag,PasswortHash=@PasswortHash,HashSalt=@HashSalt,HashIterations=@HashIterations where benutzername=@benutzername", "TUSER")

            sQLcmd.Parameters.Clear()
            sQLcmd.Parameters.AddWithValue("@startupSchema", User.startupSchema)
            sQLcmd.Parameters.AddWithValue("@rightConfig", User.rightConfigView)
            sQLcmd.Parameters.AddWithValue("@rightUser", User.rightUserView)
            sQLcmd.Parameters.AddWithValue("@rightRegeln", User.rightRegelView)
            sQLcmd.Parameters.AddWithValue("@rightXAML", User.rightXAMLView)
            sQLcmd.Parameters.AddWithValue("@rightDK", User.rightDKView)
            sQLcmd.Parameters.AddWithValue("@rightCalc", User.rightCalcView)
            sQLcmd.Parameters.AddWithValue("@UserXamlTag", User.UserXamlTag)
            sQLcmd.Parameters.AddWithValue("@benutzername", User.Benutzername)
            sQLcmd.Parameters.AddWithValue("@PasswortHash", User.PasswortHash)
            sQLcmd.Parameters.AddWithValue("@HashSalt", User.HashSalt)
            sQLcmd.Parameters.AddWithValue("@HashIterations", User.HashIterations)

            ' If several rows share the name, all of them receive the same values and the returned
            ' count is greater than 1.
            iRetVal = sQLcmd.ExecuteNonQuery()

            If iRetVal = 0 Then
                sQLcmd.CommandText = String.Format("INSERT INTO {0} (startupSchema,rightConfig,rightUser,rightRegeln,rightXAML,rightDK,rightCalc,UserXamlTag,benutzername,PasswortHash,HashSalt,HashIterations) VALUES (@startupSchema,@rightConfig,@rightUser,@rightRegeln,@rightXAML,@rightDK,@rightCalc,@UserXamlTag,@benutzername,@PasswortHash,@HashSalt,@HashIterations)", "TUSER")
                ' The twelve parameters bound for the UPDATE already cover every column of this
                ' INSERT, so they are reused without being cleared or rebound.
                iRetVal = sQLcmd.ExecuteNonQuery()
            End If

            Return iRetVal

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(sQLcmd.Connection, sQLcmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Like schreibeUser, but it writes only the name, start schema, XAML tag and password fields,
    ''' and uses RETURNING id so a single ExecuteScalar both writes and yields the row ID. For an
    ''' insert this is the new ID, for an update the same ID, and 0 when no row has that ID, because
    ''' ExecuteScalar then returns Nothing. It returns -1 on an exception.
    ''' </summary>
    Public Overrides Function schreibeUserIDRet(User As clsUser) As Long
        Dim sQLcmd As New SqliteCommand

        Try
            sQLcmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            ' Fall 1: User neu anlegen
            If User.ID = 0 Then
                ' The rights columns are left out of this INSERT, so a user created here gets no
                ' rights values from the clsUser.
                sQLcmd.CommandText = String.Format("INSERT INTO {0} (benutzername,startupSchema,UserXamlTag,PasswortHash,HashSalt,HashIterations) VALUES (@benutzername,@startupSchema,@UserXamlTag,@PasswortHash,@HashSalt,@HashIterations) RETURNING id", "TUSER")
            Else
                ' Fall 2: User mit vorhandener ID updaten
                sQLcmd.CommandText = String.Format("UPDATE {0} SET benutzername=@benutzername, startupSchema=@startupSchema,UserXamlTag=@UserXamlTag,PasswortHash=@PasswortHash,HashSalt=@HashSalt,HashIterations=@HashIterations where ID=@ID RETURNING id", "TUSER")
            End If

            sQLcmd.Parameters.Clear()
            sQLcmd.Parameters.AddWithValue("@benutzername", User.Benutzername)
            sQLcmd.Parameters.AddWithValue("@startupSchema", User.startupSchema)
            sQLcmd.Parameters.AddWithValue("@UserXamlTag", User.UserXamlTag)

            sQLcmd.Parameters.AddWithValue("@PasswortHash", User.PasswortHash)
            sQLcmd.Parameters.AddWithValue("@HashSalt", User.HashSalt)
            sQLcmd.Parameters.AddWithValue("@HashIterations", User.HashIterations)

            If User.ID <> 0 Then
                sQLcmd.Parameters.AddWithValue("@ID", User.ID)
            End If
            Return Convert.ToInt64(sQLcmd.ExecuteScalar())

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(sQLcmd.Connection, sQLcmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Deletes by ID and returns the number of rows removed: 0 when no user has that ID, -1 on an
    ''' exception.
    ''' </summary>
    Public Overrides Function DeleteUserByID(ID As Long) As Integer
        Dim sqlComm As New SqliteCommand

        Try
            sqlComm.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            sqlComm.CommandText = String.Format("DELETE FROM {0} WHERE ID=@ID", "TUSER")
            sqlComm.Parameters.Clear()
            sqlComm.Parameters.AddWithValue("@ID", ID)

            Return sqlComm.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(sqlComm.Connection, sqlComm, Nothing)
        End Try
    End Function
    ' Wird zum Laden der Tabelle TUSER aus der Datenbank verwendet
    Public Overrides Function LoadUser(Optional ByVal Upload As Boolean = False) As ObservableCollection(Of clsUser)
        ' Builds one clsUser per TUSER row, sorted by name, including the hash, salt and
        ' iterations. The collection is returned after the Try block, so an exception gives a
        ' partial or empty collection rather than Nothing.
        Dim aNewUserColl As ObservableCollection(Of clsUser) = New ObservableCollection(Of clsUser)
        Dim sqlCommand As New SqliteCommand
        Dim sqlDataR As SqliteDataReader = Nothing ' Datareader

        Try
            sqlCommand.CommandText = String.Format("SELECT * FROM {0} ORDER BY benutzername", "TUSER")
            sqlCommand.Parameters.Clear()
            sqlCommand.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            ' DB-Datareader öffnen
            sqlDataR = sqlCommand.ExecuteReader()

            ' neue User-Klasse instanzieren
            Dim NewUser As New clsUser

            ' Datenfelder der aktuellen Zeile einlesen
            While sqlDataR.Read
                ' A new clsUser is created for each row; reusing one object would make every entry
                ' in the collection refer to the same user. NewUser is only another name for tUser
                ' here.
                Dim tUser As New clsUser
                tUser.ID = Convert.ToInt32(sqlDataR("ID"))
                NewUser = tUser
                If Not IsDBNull(sqlDataR("Benutzername")) Then NewUser.Benutzername = sqlDataR("Benutzername").ToString

                If Not IsDBNull(sqlDataR("startupSchema")) Then NewUser.startupSchema = sqlDataR("startupSchema").ToString

                If Not IsDBNull(sqlDataR("rightCalc")) Then NewUser.rightCalcView = Convert.ToInt32(sqlDataR("rightCalc"))
                If Not IsDBNull(sqlDataR("rightConfig")) Then NewUser.rightConfigView = CType(Convert.ToInt32(sqlDataR("rightConfig")), clsUser.UserTyp)
                If Not IsDBNull(sqlDataR("rightDK")) Then NewUser.rightDKView = Convert.ToInt32(sqlDataR("rightDK"))
                If Not IsDBNull(sqlDataR("rightRegeln")) Then NewUser.rightRegelView = Convert.ToInt32(sqlDataR("rightRegeln"))
                If Not IsDBNull(sqlDataR("rightUser")) Then NewUser.rightUserView = Convert.ToInt32(sqlDataR("rightUser"))
                If Not IsDBNull(sqlDataR("rightXAML")) Then NewUser.rightXAMLView = Convert.ToInt32(sqlDataR("rightXAML"))
                If Not IsDBNull(sqlDataR("UserXamlTag")) Then NewUser.UserXamlTag = sqlDataR("UserXamlTag").ToString

                ' Unlike the password login, a NULL hash, salt or iteration count here is simply
                ' skipped and leaves the clsUser default, rather than throwing.
                If Not IsDBNull(sqlDataR("PasswortHash")) Then NewUser.PasswortHash = CType(sqlDataR("PasswortHash"), Byte())
                If Not IsDBNull(sqlDataR("HashSalt")) Then NewUser.HashSalt = CType(sqlDataR("HashSalt"), Byte())
                If Not IsDBNull(sqlDataR("HashIterations")) Then NewUser.HashIterations = Convert.ToInt32(sqlDataR("HashIterations"))

                ' Rows are added in the order the reader returns them, which is the benutzername
                ' order set by the query.
                aNewUserColl.Add(NewUser)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(sqlCommand.Connection, sqlCommand, Nothing)
        End Try

        Return aNewUserColl
    End Function

End Class
