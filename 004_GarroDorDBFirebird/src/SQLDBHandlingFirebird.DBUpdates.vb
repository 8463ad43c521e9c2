' Schema and data migration steps for a Firebird-backed configuration database, each moving the
' schema up by one version number. Each override checks the connection-type flag, runs DDL or data
' statements through the shared base helpers, and reports through the ByRef output argument. Most
' steps seed output with an offset and add each statement's result, so the final value depends on
' what those helpers return. Several steps read rows with a reader, transform passwords, formulas
' or macros through the crypt helpers, and write them back row by row.
Option Explicit On
Imports System.Data.Common
Imports SIMON
Imports SiMon_Classes
Imports FirebirdSql.Data.FirebirdClient

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Moves user passwords to salted hashes and re-encrypts mailing, mail and SMS passwords with
    ''' FullInitInfo.CryptPW. Nothing runs unless DBType includes Config.
    ''' </summary>
    Protected Overrides Sub DBUpdate104_105(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            ' Each of the three read loops gets its own command and reader so that all of them can
            ' be released in Finally, even when a later query is never reached.
            Dim myCMD As FbCommand = Nothing, myReader As FbDataReader = Nothing
            Dim myCMD2 As FbCommand = Nothing, myReader2 As FbDataReader = Nothing
            Dim myCMD3 As FbCommand = Nothing, myReader3 As FbDataReader = Nothing

            Try
                ' The offset of 3 matches the three ALTER statements. If each returned -1, as
                ' ADO.NET ExecuteNonQuery does for DDL, output would end at 0.
                output = 3
                'Spalten für TUser anlegen...
                output += Me.DoExecuteNonQuery("ALTER TABLE TUser ADD PasswortHash BLOB", DBConnectionType.Config, Nothing)
                output += Me.DoExecuteNonQuery("ALTER TABLE TUser ADD HashSalt BLOB", DBConnectionType.Config, Nothing)
                output += Me.DoExecuteNonQuery("ALTER TABLE TUser ADD HashIterations int", DBConnectionType.Config, Nothing)

                'Users...
                myReader = Me.DoFBExecuteReader("SELECT ID, PASSWORT FROM TUser", myCMD, DBConnectionType.Config)
                ' The columns are read as "id" and "passwort" although the query selects ID and
                ' PASSWORT. This relies on the reader's name lookup ignoring case.
                Do While myReader.Read
                    If Not IsDBNull(myReader("id")) Then
                        ' DirectCast requires the ID value to be boxed as Integer. Any other type
                        ' throws, which skips the remaining migration and sets output to 1.
                        Dim myID As Integer = DirectCast(myReader("id"), Integer)
                        If myID <> 0 Then
                            ' A NULL password becomes an empty string through DBNull.ToString, so
                            ' such users still get a hash of zero bytes.
                            Dim myOldPasswortBasicEncryption As String = myReader("passwort").ToString
                            ' A fresh salt is generated for every user. Two users with the same
                            ' stored password therefore end up with different hashes.
                            Dim mySaltBytes() As Byte = SiMonUserCrypt.GenerateSalt(clsUser.BasicSaltLength)
                            ' The stored password text is hashed exactly as it sits in the column,
                            ' as UTF-8 bytes, without decrypting it first.
                            Dim myPasswortHashBytes() As Byte = SiMonUserCrypt.GenerateHash(System.Text.Encoding.UTF8.GetBytes(myOldPasswortBasicEncryption),
                                                      mySaltBytes, clsUser.BasicIterations, clsUser.BasicHashLength)

                            Dim myParams As New List(Of DbParameter)
                            myParams.Add(New FbParameter("@PasswortHash", myPasswortHashBytes))
                            myParams.Add(New FbParameter("@HashSalt", mySaltBytes))
                            myParams.Add(New FbParameter("@HashIterations", clsUser.BasicIterations))
                            myParams.Add(New FbParameter("@ID", myID))
                            ' The iteration count is stored per row next to the hash and salt, so
                            ' a later check can rehash with the same parameters.
                            Dim mycount As Integer = Me.DoExecuteNonQuery("UPDATE TUser SET PasswortHash=@PasswortHash, HashSalt=@HashSalt, HashIterations=@HashIterations where ID=@ID", DBConnectionType.Config, myParams)
                            ' The old Passwort column is blanked only when exactly one row took
                            ' the hash. If the update hit zero rows or several, the original value
                            ' is kept.
                            If mycount = 1 Then
                                'Alles ok, Passwort nullen
                                Me.DoExecuteNonQuery($"UPDATE TUser SET Passwort='' where ID={myID}", DBConnectionType.Config, Nothing)
                            End If
                            myParams.Clear()
                            myParams = Nothing
                        End If
                    End If
                Loop

                'Mailings...
                myReader2 = Me.DoFBExecuteReader("SELECT ID, PASSWORT FROM TMailing", myCMD2, DBConnectionType.Config)
                ' Mailing rows are treated like users for ID and NULL handling, but their password
                ' stays reversible. It is re-encrypted rather than hashed.
                Do While myReader2.Read
                    If Not IsDBNull(myReader2("id")) Then
                        Dim myID As Integer = DirectCast(myReader2("id"), Integer)
                        If myID <> 0 Then
                            Dim myOldPasswortBasicEncryption As String = myReader2("passwort").ToString
                            ' A NULL mailing password has already become an empty string here, and
                            ' that empty string is encrypted too.
                            Dim myPasswortBasicFullEncryption As String = BasicSiMonCrypt.EncryptWithParameters(myOldPasswortBasicEncryption, FullInitInfo.CryptPW, Nothing)
                            Dim myParams As New List(Of DbParameter)
                            myParams.Add(New FbParameter("@Passwort", myPasswortBasicFullEncryption))
                            myParams.Add(New FbParameter("@ID", myID))
                            Me.DoExecuteNonQuery("UPDATE TMailing SET Passwort=@Passwort where ID=@ID", DBConnectionType.Config, myParams)
                            myParams.Clear()
                            myParams = Nothing
                        End If
                    End If
                Loop

                'Mail- und SMS-Passwort...
                Dim myListOfBez As New List(Of String) From {"'email_pass'", "'sms_pwd'"}
                ' The quoted names are joined into the IN list. The two entries give "bez in
                ' ('email_pass', 'sms_pwd')", and the table name comes from TableNames for the
                ' Config connection.
                myReader3 = Me.DoFBExecuteReader($"SELECT BEZ, WERTTEXT FROM {TableNames.getXNSystemNameByConnType(DBConnectionType.Config)} where bez in ({String.Join(", ", myListOfBez)})", myCMD3, DBConnectionType.Config)
                Do While myReader3.Read
                    If Not IsDBNull(myReader3("BEZ")) Then
                        Dim myBez As String = myReader3("BEZ").ToString
                        If Not IsDBNull(myReader3("WERTTEXT")) Then
                            Dim myPasswortBasicEncryption As String = myReader3("WERTTEXT").ToString
                            ' Blank or whitespace values are left untouched, so an unset mail or
                            ' SMS password stays empty instead of becoming ciphertext.
                            If Not String.IsNullOrWhiteSpace(myPasswortBasicEncryption) Then
                                Dim myPasswortBasicFullEncryption As String = BasicSiMonCrypt.EncryptWithParameters(myPasswortBasicEncryption, FullInitInfo.CryptPW, Nothing)
                                Dim myParams As New List(Of DbParameter)
                                myParams.Add(New FbParameter("@WERTTEXT", myPasswortBasicFullEncryption))
                                myParams.Add(New FbParameter("@BEZ", myBez))
                                Me.DoExecuteNonQuery($"UPDATE {TableNames.getXNSystemNameByConnType(DBConnectionType.Config)} SET WERTTEXT=@WERTTEXT where BEZ=@BEZ", DBConnectionType.Config, myParams)
                                myParams.Clear()
                                myParams = Nothing
                            End If
                        End If
                    End If
                Loop

            Catch ep As Exception
                ' Any exception aborts the rest of the step. Rows already changed stay changed,
                ' and output is forced to 1.
                LogError(ep, True, False)
                output = 1
            Finally
                ' The null-conditional operator passes Nothing as the connection when a reader
                ' query was never reached and its command is still Nothing.
                ReleaseFBObjects(myCMD?.Connection, myCMD, myReader)
                ReleaseFBObjects(myCMD2?.Connection, myCMD2, myReader2)
                ReleaseFBObjects(myCMD3?.Connection, myCMD3, myReader3)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Replaces the two old Beckhoff read/write tables with an instance table and two block tables.
    ''' Column types come from the interpolated _Varchar255Function and _Varchar10Function texts.
    ''' </summary>
    Protected Overrides Sub DBUpdate105_106(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                ' The offset of 5 matches the five statements below. Output ends at 0 only if each
                ' of them returns -1.
                output = 5
                'Tabellen anlegen...
                output += Me.DoExecuteNonQuery("DROP TABLE TConfigBeckhoffR", DBConnectionType.Config, Nothing)
                output += Me.DoExecuteNonQuery("DROP TABLE TConfigBeckhoffW", DBConnectionType.Config, Nothing)
                ' Defaults are put on every instance column except sname and AMSID. The read and
                ' write ports both default to 301 and the cycles default to 1.
                output += Me.DoExecuteNonQuery($"CREATE TABLE TConfigBeckhoffInstances (sname {_Varchar255Function}, AMSID {_Varchar255Function},interval integer default 0,readcycle integer default 1, readgrp {_Varchar255Function} default '',readofs {_Varchar255Function} default '',readport integer default 301, writecycle integer default 1, writegrp {_Varchar255Function} default '', writeofs {_Varchar255Function} default '', writeport integer default 301)", DBConnectionType.Config, Nothing)
                output += Me.DoExecuteNonQuery($"CREATE TABLE TConfigBeckhoffRBlocks (refsname {_Varchar255Function}, ofs {_Varchar10Function} default '',refDK {_Varchar255Function} default '',BType {_Varchar255Function} default '',BDevice integer default 0)", DBConnectionType.Config, Nothing)
                output += Me.DoExecuteNonQuery($"CREATE TABLE TConfigBeckhoffWBlocks (refsname {_Varchar255Function}, ofs {_Varchar10Function} default '',refDK {_Varchar255Function} default '',BType {_Varchar255Function} default '',BDevice integer default 0)", DBConnectionType.Config, Nothing)

            Catch ep As Exception
                LogError(ep, True, False)
                output = 1
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds the ViewerVariable column to TDataKonfig. The catch only logs, so after a failure
    ''' output keeps the value of 1 set before the statement.
    ''' </summary>
    Protected Overrides Sub DBUpdate106_107(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = 1
                output += Me.DoExecuteNonQuery("ALTER TABLE TDataKonfig ADD ViewerVariable int", DBConnectionType.Config, Nothing)
            Catch ep As Exception
                LogError(ep, True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Registers the AllowedCrossNetworks setting with the value "*" through schreibeXNSystem.
    ''' Output starts at -1, so a return of 1 from that call yields 0.
    ''' </summary>
    Protected Overrides Sub DBUpdate107_108(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = -1
                output += Me.schreibeXNSystem(New clsXNSystem With {.BEZ = "AllowedCrossNetworks", .WERTTEXT = "*"}, DBConnectionType.Config)
            Catch ep As Exception
                LogError(ep, True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds cyclesinterval to the Modbus master write addresses.
    ''' </summary>
    Protected Overrides Sub DBUpdate108_109(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = 1
                output += Me.DoExecuteNonQuery("ALTER TABLE TCONFIGNMODBUSMASTERWRITEADDR ADD cyclesinterval integer default 60", DBConnectionType.Config, Nothing)
                ' Every existing row is explicitly set to 60. The result of this UPDATE is not
                ' added to output, so the row count does not affect the reported value.
                DoExecuteNonQuery("UPDATE TCONFIGNMODBUSMASTERWRITEADDR SET cyclesinterval=60", DBConnectionType.Config, Nothing)
            Catch ep As Exception
                LogError(ep, True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds the BACnet property rw flag and the transport localIP column, each followed by an
    ''' UPDATE that fills existing rows.
    ''' </summary>
    Protected Overrides Sub DBUpdate109_1010(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                ' Only the two ALTER results are counted against the offset of 2. The UPDATE row
                ' counts are ignored.
                output = 2
                output += Me.DoExecuteNonQuery("ALTER TABLE TCONFIGBACNETPROP ADD rw integer default 0", DBConnectionType.Config, Nothing)
                DoExecuteNonQuery("UPDATE TCONFIGBACNETPROP SET rw=0", DBConnectionType.Config, Nothing)
                output += Me.DoExecuteNonQuery($"ALTER TABLE TConfigBACnetTransport ADD localIP {_Varchar255Function} default ''", DBConnectionType.Config, Nothing)
                DoExecuteNonQuery("UPDATE TConfigBACnetTransport SET localIP=''", DBConnectionType.Config, Nothing)
            Catch ep As Exception
                LogError(ep, True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds the readonly integer column, default 0, to TDATAKONFIG.
    ''' </summary>
    Protected Overrides Sub DBUpdate1010_1011(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = 1
                output += Me.DoExecuteNonQuery("ALTER TABLE TDATAKONFIG ADD readonly integer default 0", DBConnectionType.Config, Nothing)
            Catch ep As Exception
                LogError(ep, True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Delegates to RenameBilderBinaryColumn and adds its integer result to the starting value of
    ''' 1.
    ''' </summary>
    Protected Overrides Sub DBUpdate1011_1012(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = 1
                output += RenameBilderBinaryColumn()
            Catch ep As Exception
                LogError(ep, True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Creates the websocket connector table and its read and write mapping tables through
    ''' CreateTable, each keyed by an integer ID column that may not be null.
    ''' </summary>
    Protected Overrides Sub DBUpdate1012_1013(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            ' A single command object is shared by all three CreateTable calls and released once
            ' in Finally.
            Dim ReturnValuesCount As New FbCommand
            Try
                ' Output stays 0 on success because the CreateTable results are not added. Only an
                ' exception changes it, to -999.
                output = 0
                CreateTable(ReturnValuesCount, "TWebsocketConnector",
                            $"ID int not null, " &
                            $"SNAME {_Varchar255Function}, " &
                            $"ACTIVE CHAR(1), " &
                            $"CHANNEL {_Varchar255Function}, " &
                            $"FORCEROUTER CHAR(1), ISREMOTECONNECTION CHAR(1), " &
                            $"NETWORK {_Varchar255Function}, " &
                            $"PORT int default 80, " &
                            $"TARGET {_Varchar255Function} default NULL", "ID", DBConnectionType.Config)

                ' The read and write tables have identical columns. They are separate only in
                ' which direction of the connector they describe.
                CreateTable(ReturnValuesCount, "TWebsocketConnectorRead",
                            $"ID int not null, " &
                            $"REFHOST {_Varchar255Function}, " &
                            $"ACTIVE CHAR(1), " &
                            $"REFDKSNAME {_Varchar255Function}, " &
                            $"DKNEWNAME {_Varchar255Function}", "ID", DBConnectionType.Config)

                CreateTable(ReturnValuesCount, "TWebsocketConnectorWrite",
                            $"ID int not null, " &
                            $"REFHOST {_Varchar255Function}, " &
                            $"ACTIVE CHAR(1), " &
                            $"REFDKSNAME {_Varchar255Function}, " &
                            $"DKNEWNAME {_Varchar255Function}", "ID", DBConnectionType.Config)

            Catch ex As Exception
                LogError(ex, True, False)
                output = -999
            Finally
                ' The connection is taken from the shared command, if any, so whatever CreateTable
                ' attached to it is released together with it.
                ReleaseFBObjects(ReturnValuesCount?.Connection, ReturnValuesCount, Nothing)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Seeds three dbstack settings as text values. Output starts at -3, so it reaches 0 only when
    ''' each schreibeXNSystem call returns 1.
    ''' </summary>
    Protected Overrides Sub DBUpdate1013_1014(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = -3
                output += Me.schreibeXNSystem(New clsXNSystem With {.BEZ = "dbstack_GroupData", .WERTTEXT = "0"}, DBConnectionType.Config)
                output += Me.schreibeXNSystem(New clsXNSystem With {.BEZ = "dbstack_WaitingForCancelDelayMS", .WERTTEXT = "1000"}, DBConnectionType.Config)
                output += Me.schreibeXNSystem(New clsXNSystem With {.BEZ = "dbstack_ConsumeLoopDelayMS", .WERTTEXT = "10"}, DBConnectionType.Config)
            Catch ep As Exception
                LogError(ep, True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs no statements and skips the DBType check. Output is set to 0 for every connection type.
    ''' </summary>
    Protected Overrides Sub DBUpdate1014_1015(ByRef output As Integer, DBType As DBConnectionType)
        ' Don't do anything here,  just update the DB version to 1015
        output = 0
    End Sub

    ''' <summary>
    ''' Seeds dbstack_UseExecuteBlocks with "0". The offset of -1 cancels a return of 1 from
    ''' schreibeXNSystem.
    ''' </summary>
    Protected Overrides Sub DBUpdate1015_1016(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = -1
                output += Me.schreibeXNSystem(New clsXNSystem With {.BEZ = "dbstack_UseExecuteBlocks", .WERTTEXT = "0"}, DBConnectionType.Config)
            Catch ep As Exception
                LogError(ep, True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Creates three indexes on SNAME. The offset of 3 matches the three statements.
    ''' </summary>
    Protected Overrides Sub DBUpdate1016_1017(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = 3
                ' Add the necessary indexes for speeding up Formelanalyse
                output += DoExecuteNonQuery("CREATE INDEX ""INDEXSNAMEMACRO"" ON ""TMACROS"" (""SNAME"")", DBConnectionType.Config, Nothing)
                output += DoExecuteNonQuery("CREATE INDEX ""INDEXSNAMEMACROVORLAGEN"" ON ""TMACROVORLAGEN"" (""SNAME"")", DBConnectionType.Config, Nothing)
                output += DoExecuteNonQuery("CREATE INDEX ""INDEXSNAMESCHEMA"" ON ""TSCHEMA"" (""SNAME"")", DBConnectionType.Config, Nothing)
            Catch ep As Exception
                LogError(ep, True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Encrypts formulas and macros in place, then the macrocode setting. Output is never assigned
    ''' in this step, and the helper's return values are ignored.
    ''' </summary>
    Protected Overrides Sub DBUpdate1017_1018(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            ' Encrypt-on-the-fly for all Formulas, Macros etc...
            DBUpdate1017_1018_EncryptionHelper("TFORMEL", "SNAME", "FORMEL")
            DBUpdate1017_1018_EncryptionHelper("TMACROS", "SNAME", "MACROTEXT")
            DBUpdate1017_1018_EncryptionHelper("TMACROVORLAGEN", "SNAME", "MACROTEXT")
            DBUpdate1017_1018_EncryptionHelper("TMACROVORLAGEN", "SNAME", "MACROXAML")

            ' Prior code did not properly handle the "macrocode" entry. 
            ' Therefore, we encrypt the macro which was stored plain-text into XNSystem.
            ' We need to take care here that in case we read people's system configuration from
            ' this table, we need to decrypt.
            Dim myReader As FbDataReader = Nothing
            ' ReturnValueCMD receives the command that DoFBExecuteReader creates, so it can be
            ' released in Finally.
            Dim ReturnValueCMD As FbCommand = Nothing
            Dim UpdateCMD As FbCommand = Nothing

            Try
                myReader = Me.DoFBExecuteReader($"SELECT WERTTEXT FROM {TableNames.getXNSystemNameByConnType(DBConnectionType.Config)} where bez='macrocode'", ReturnValueCMD, DBConnectionType.Config)
                ' Only the first matching row is used. If several rows share bez='macrocode', the
                ' UPDATE below still rewrites all of them with this one encrypted value.
                If Not myReader.Read Then
                    ' No macro code available (very unlikely, as all DBs we encounter will have a macro. Anyway)
                    Exit Sub
                End If
                If Not IsDBNull(myReader("WERTTEXT")) Then
                    Dim myMacroCode As String = myReader("WERTTEXT").ToString
                    If Not String.IsNullOrWhiteSpace(myMacroCode) Then
                        ' Set the macro code e2 encrypted.
                        UpdateCMD = New FbCommand($"UPDATE {TableNames.getXNSystemNameByConnType(DBConnectionType.Config)} SET WERTTEXT=@VALUE WHERE bez='macrocode'")
                        ' The macro code is encrypted with FullInitInfo.CryptPW. Code that reads
                        ' this setting afterwards has to decrypt it.
                        UpdateCMD.Parameters.AddWithValue("@VALUE", BasicSiMonCrypt.EncryptWithParameters(myMacroCode, FullInitInfo.CryptPW, Nothing))
                        DoFBExecuteNonQuery(UpdateCMD, DBConnectionType.Config)
                    End If
                End If
            Catch ep As Exception
                LogError(ep, True, False)
            Finally
                ' Finally runs even after the Exit Sub above, so the reader and its command are
                ' released when no macrocode row exists.
                ReleaseFBObject(myReader)
                ReleaseFBObject(ReturnValueCMD)
            End Try
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Re-encrypts every non-blank value of one column, keyed by another column, and returns 1 on
    ''' success or 0 after logging a failure. The table and column names are inserted into the SQL
    ''' text directly, and each parameter name is the column name prefixed with @.
    ''' </summary>
    Private Function DBUpdate1017_1018_EncryptionHelper(TableName As String, IdentifierColumnName As String, ValueColumnName As String) As Integer
        Dim myCMD As FbCommand = Nothing
        ' The update command opens its own new Config connection through GetNewFBConnection,
        ' separate from the connection the reader uses.
        Dim UpdateCMD As New FbCommand($"UPDATE {TableName} SET {ValueColumnName}=@{ValueColumnName} WHERE {IdentifierColumnName}=@{IdentifierColumnName}", GetNewFBConnection(DBConnectionType.Config, True, ""))
        Dim myReader As FbDataReader = Nothing
        Try
            ' Every row of the table is read. Rows whose key or value is NULL are skipped.
            myReader = Me.DoExecuteReader($"SELECT {IdentifierColumnName}, {ValueColumnName} FROM {TableName}", myCMD, DBConnectionType.Config)
            Do While myReader.Read
                If Not IsDBNull(myReader(IdentifierColumnName)) Then
                    If Not IsDBNull(myReader(ValueColumnName)) Then
                        Dim myIdentifier As String = myReader(IdentifierColumnName).ToString
                        Dim myValue As String = myReader(ValueColumnName).ToString
                        ' Values that are empty or whitespace stay as they are, so blank formulas
                        ' or macros remain blank.
                        If Not String.IsNullOrWhiteSpace(myValue) Then
                            ' Parameters are cleared before each row because the same command
                            ' object is reused for every update.
                            UpdateCMD.Parameters.Clear()
                            UpdateCMD.Parameters.AddWithValue($"@{IdentifierColumnName}", myIdentifier)
                            UpdateCMD.Parameters.AddWithValue($"@{ValueColumnName}", BasicSiMonCrypt.EncryptWithParameters(myValue, FullInitInfo.CryptPW, Nothing))
                            ' The update matches on the key column. If several rows share one
                            ' SNAME, each of them is rewritten in turn and the last one read
                            ' decides the stored value.
                            UpdateCMD.ExecuteNonQuery()
                        End If
                    End If
                End If
            Loop
            ' Returning from inside Try still runs Finally, so the reader and commands are
            ' released on both the success and the failure path.
            Return 1 ' everything went well
        Catch exep As Exception
            LogError(exep, True, False)
            Return 0  ' failed
        Finally
            ReleaseFBObject(myReader)
            ReleaseFBObject(myCMD)
            ReleaseFBObject(UpdateCMD)
        End Try
    End Function

    ''' <summary>
    ''' Adds a timestamp column on the Config side and a date-time value table on the History side.
    ''' Either or both run, depending on the flags in DBType.
    ''' </summary>
    Protected Overrides Sub DBUpdate1018_1019(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            output = 1
            ' This branch has no Try. An exception from the ALTER propagates to the caller instead
            ' of being logged here.
            output += DoExecuteNonQuery("ALTER TABLE TDATAKONFIG ADD lastvaluedatetime timestamp", DBConnectionType.Config, Nothing)
        End If

        If DBType.HasFlag(DBConnectionType.History) Then
            ' DirectCast requires GetDBCommand to return an FbCommand. Any other type throws
            ' InvalidCastException, which is not caught here.
            Dim cmd = GetDBCommand()
            Dim myCMD = DirectCast(cmd, FbCommand)
            ' The empty fourth argument differs from the "ID" passed in the websocket step. This
            ' table's REFID column is not passed there.
            CreateTable(myCMD, "TDataWerteDateTime", "REFID int not null, WERT timestamp, DATUM timestamp", "", DBConnectionType.History)
        End If

    End Sub

End Class
