' Applies the SQL Server side of the stepwise database upgrades, each override moving the schema
' or stored data from one version number to the next. Every step first tests the DBConnectionType
' flags and does nothing for flags it does not handle; only 1018_1019 also acts on the History
' flag. Most steps seed the ByRef output with an offset and then add the results of
' DoExecuteNonQuery or schreibeXNSystem, so the final sum shows how each counted statement
' returned. Several steps replace stored plaintext secrets with salted hashes or with values
' encrypted under FullInitInfo.CryptPW. They read rows through one command while updating them
' through another, and release readers and commands in Finally blocks.
Imports SIMON
Imports SiMon_Classes

Partial Public Class SQLDBHandlingSQLServer

    Inherits SIMON.SQLDBHandlingBase


    ''' <summary>
    ''' Adds hash columns to TUser and replaces each user's plaintext password with a salted hash.
    ''' It then encrypts the TMailing passwords and two password entries of the XNSystem table. The
    ''' three passes run in order inside one Try, so a failure in an earlier pass skips the later
    ''' ones.
    ''' </summary>
    Protected Overrides Sub DBUpdate104_105(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Dim selcomm As SqlClient.SqlCommand = Nothing
            Dim selrea As SqlClient.SqlDataReader = Nothing
            Dim updcomm As SqlClient.SqlCommand = Nothing
            Dim updrea As SqlClient.SqlDataReader = Nothing
            Dim selcomm2 As SqlClient.SqlCommand = Nothing
            Dim selrea2 As SqlClient.SqlDataReader = Nothing

            Try
                'change the table structures
                output = 3
                ' Output starts at 3, one per counted ALTER. If each call returns -1, as
                ' SqlCommand.ExecuteNonQuery does for DDL on SQL Server, the sum ends at 0.
                output += DoExecuteNonQuery("ALTER TABLE TUser ADD PasswortHash varbinary(256)", DBConnectionType.Config)
                output += DoExecuteNonQuery("ALTER TABLE TUser ADD HashSalt varbinary(256)", DBConnectionType.Config)
                output += DoExecuteNonQuery("ALTER TABLE TUser ADD HashIterations int", DBConnectionType.Config)

                'encrypt the data
                'And loop over all entries
                selrea = DoSQLExecuteReader("SELECT ID, PASSWORT FROM TUser", selcomm, DBConnectionType.Config)
                While selrea.Read()
                    If Not IsDBNull(selrea("id")) Then
                        Dim userId As Integer = DirectCast(selrea("id"), Integer)
                        ' Rows whose ID is 0 are left untouched, so they keep their plaintext and
                        ' get no hash columns filled.
                        If userId <> 0 Then
                            Dim userPW As String = selrea("passwort").ToString
                            ' A fresh salt is generated for every user, so two users with the same
                            ' password still get different hashes.
                            Dim newhashsalt As Byte() = SiMonUserCrypt.GenerateSalt(clsUser.BasicSaltLength)
                            ' The hash is taken over the UTF-8 bytes of the stored plaintext. The
                            ' iteration count is written next to it, so each row carries the
                            ' parameters needed to recompute its hash.
                            Dim newhash As Byte() = SiMonUserCrypt.GenerateHash(Text.Encoding.UTF8.GetBytes(userPW),
                                                                    newhashsalt,
                                                                    clsUser.BasicIterations,
                                                                    clsUser.BasicHashLength)
                            Dim params As New List(Of Common.DbParameter)
                            params.Add(New SqlClient.SqlParameter("@PasswortHash", newhash))
                            params.Add(New SqlClient.SqlParameter("@HashSalt", newhashsalt))
                            params.Add(New SqlClient.SqlParameter("@HashIterations", clsUser.BasicIterations))
                            params.Add(New SqlClient.SqlParameter("@ID", userId))
                            ' The plaintext is blanked only when the hash update reports exactly
                            ' one affected row. With zero or several rows affected, the Passwort
                            ' column keeps its old value.
                            If DoExecuteNonQuery("UPDATE TUser SET PasswortHash=@PasswortHash, HashSalt=@HashSalt, HashIterations=@HashIterations where ID=@ID", DBConnectionType.Config, params) = 1 Then
                                'only if the update command worked as expected: Delete the password
                                DoExecuteNonQuery($"UPDATE TUser SET Passwort='' where ID={userId}", DBConnectionType.Config, Nothing)
                            End If
                            params.Clear()
                            params = Nothing
                        End If
                    End If
                End While
                selrea2 = DoSQLExecuteReader("SELECT ID, PASSWORT FROM TMailing", selcomm2, DBConnectionType.Config)
                While selrea2.Read()
                    If Not IsDBNull(selrea2("id")) Then
                        Dim mailKonfID As Integer = DirectCast(selrea2("id"), Integer)
                        If mailKonfID <> 0 Then
                            ' A NULL password becomes an empty string through ToString and is
                            ' still encrypted and written back.
                            Dim mailPW As String = selrea2("passwort").ToString
                            Dim newmw = BasicSiMonCrypt.EncryptWithParameters(mailPW, FullInitInfo.CryptPW)
                            Dim params As New List(Of Common.DbParameter)
                            params.Add(New SqlClient.SqlParameter("@Passwort", newmw))
                            params.Add(New SqlClient.SqlParameter("@ID", mailKonfID))
                            DoExecuteNonQuery("UPDATE TMailing SET Passwort=@Passwort where ID=@ID", DBConnectionType.Config, params)
                            params.Clear()
                            params = Nothing
                        End If
                    End If
                End While
                ' The list items carry their own single quotes, so String.Join builds the literal
                ' IN list: 'email_pass', 'sms_pwd'.
                Dim XNSystemPWList As New List(Of String) From {"'email_pass'", "'sms_pwd'"}
                updrea = DoSQLExecuteReader($"SELECT BEZ, WERTTEXT FROM {TableNames.getXNSystemNameByConnType(DBConnectionType.Config)} where bez in ({String.Join(", ", XNSystemPWList)})", updcomm, DBConnectionType.Config)
                While updrea.Read()
                    If Not IsDBNull(updrea("BEZ")) Then
                        Dim bez As String = updrea("BEZ").ToString
                        If Not IsDBNull(updrea("WERTTEXT")) Then
                            Dim pw As String = updrea("WERTTEXT").ToString
                            ' Missing or blank values are skipped, so only non-empty passwords are
                            ' replaced by their encrypted form.
                            If String.IsNullOrWhiteSpace(pw) = False Then
                                Dim newpw = BasicSiMonCrypt.EncryptWithParameters(pw, FullInitInfo.CryptPW)
                                Dim params As New List(Of Common.DbParameter)
                                params.Add(New SqlClient.SqlParameter("@WERTTEXT", newpw))
                                params.Add(New SqlClient.SqlParameter("@BEZ", bez))
                                DoExecuteNonQuery($"UPDATE {TableNames.getXNSystemNameByConnType(DBConnectionType.Config)} SET WERTTEXT=@WERTTEXT where BEZ=@BEZ", DBConnectionType.Config, params)
                                params.Clear()
                                params = Nothing
                            End If
                        End If
                    End If
                End While

            Catch ex As Exception
                modLogWrapperDB.LogError(ex, True)
                ' Any exception sets output to 1. Rows already updated before the failure keep
                ' their new values.
                output = 1
            Finally
                ' The null-conditional access covers readers that were never opened because an
                ' earlier statement threw.
                ReleaseSQLObjects(selcomm?.Connection, selcomm, selrea)
                ReleaseSQLObjects(selcomm2?.Connection, selcomm2, selrea2)
                ReleaseSQLObjects(updcomm?.Connection, updcomm, updrea)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Creates the table TConfigBACnetServerProp, using varchar255Function for its two text
    ''' columns.
    ''' </summary>
    Protected Overrides Sub DBUpdate103_104(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                ' On an exception output keeps whatever sum it had reached, because the Catch does
                ' not reset it.
                output = 1
                output += DoExecuteNonQuery($"CREATE TABLE TConfigBACnetServerProp (REFDK {varchar255Function}, BACnetKey {varchar255Function}, BACnetType integer default 0)", DBConnectionType.Config)
            Catch ex As Exception
                modLogWrapperDB.LogError(ex, True)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Replaces the two Beckhoff tables with three new ones, one for instances and two for read and
    ''' write blocks.
    ''' </summary>
    Protected Overrides Sub DBUpdate105_106(ByRef output As Integer, DBType As DBConnectionType)
        If (DBType.HasFlag(DBConnectionType.Config)) Then
            Try
                output = 5
                ' The drops run before the creates. If a drop throws, none of the new tables are
                ' created and output becomes 1.
                output += DoExecuteNonQuery("DROP TABLE TConfigBeckhoffR", DBConnectionType.Config)
                output += DoExecuteNonQuery("DROP TABLE TConfigBeckhoffW", DBConnectionType.Config)
                output += DoExecuteNonQuery($"CREATE TABLE TConfigBeckhoffInstances (sname {varchar255Function}, AMSID {varchar255Function},interval integer default 0,readcycle integer default 1, readgrp {varchar255Function} default '',readofs {varchar255Function} default '',readport integer default 301, writecycle integer default 1, writegrp {varchar255Function} default '', writeofs {varchar255Function} default '', writeport integer default 301)", DBConnectionType.Config)
                output += DoExecuteNonQuery($"CREATE TABLE TConfigBeckhoffRBlocks (refsname {varchar255Function}, offset {varchar10Function},refDK {varchar255Function} default '',BType {varchar255Function} default '',BDevice integer default 0)", DBConnectionType.Config)
                output += DoExecuteNonQuery($"CREATE TABLE TConfigBeckhoffWBlocks (refsname {varchar255Function}, offset {varchar10Function},refDK {varchar255Function} default '',BType {varchar255Function} default '',BDevice integer default 0)", DBConnectionType.Config)
            Catch ex As Exception
                modLogWrapperDB.LogError(ex, True)
                output = 1
            End Try
        End If
    End Sub


    Protected Overrides Sub DBUpdate106_107(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                output = 1
                ' Output starts at 1 for the single counted ALTER, following the same offset
                ' scheme as the other steps.
                output += DoExecuteNonQuery("ALTER TABLE TDataKonfig ADD ViewerVariable int", DBConnectionType.Config)
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True)
        End Try
    End Sub


    Protected Overrides Sub DBUpdate107_108(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                'update from 107 to 108: Write default value for the parameter "AllowedCrossNetworks" to accept orders and data between networks or not (DK in folder "Molkerei" may just change the value of a switch in folder "Zukerei" and the consumer in "Zukerei" gets a suprise...), initial setting is to allow all crossnetwork activities.
                output = -1
                ' Output starts at -1, so a schreibeXNSystem result of 1 brings the sum to 0.
                output += schreibeXNSystem(New clsXNSystem With {.BEZ = "AllowedCrossNetworks", .WERTTEXT = "*"}, DBConnectionType.Config)
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True)
        End Try
    End Sub


    Protected Overrides Sub DBUpdate108_109(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                'Update from 108 to 109: Write cycles interval
                output = 1
                ' On SQL Server, adding a nullable column with a default leaves existing rows
                ' NULL. The following UPDATE therefore writes 60 into rows that already existed.
                ' Its result is not added to output.
                output += DoExecuteNonQuery("ALTER TABLE TCONFIGNMODBUSMASTERWRITEADDR ADD cyclesinterval integer default 60", DBConnectionType.Config)
                DoExecuteNonQuery("UPDATE TCONFIGNMODBUSMASTERWRITEADDR SET cyclesinterval=60", DBConnectionType.Config)
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True)
        End Try
    End Sub


    Protected Overrides Sub DBUpdate109_1010(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                'change the table structures
                'Update from 109 to 1010: set default "write allowed" to 0 for all datakeypoints
                output = 2
                ' Only the two ALTERs count toward output, which starts at 2. Each is followed by
                ' an UPDATE that fills rows existing before the ALTER with the default value.
                output += DoExecuteNonQuery("ALTER TABLE TCONFIGBACNETPROP ADD rw integer default 0", DBConnectionType.Config)
                DoExecuteNonQuery("UPDATE TCONFIGBACNETPROP SET rw=0", DBConnectionType.Config)
                output += DoExecuteNonQuery($"ALTER TABLE TConfigBACnetTransport ADD localIP {varchar255Function} default ''", DBConnectionType.Config)
                DoExecuteNonQuery("UPDATE TConfigBACnetTransport SET localIP=''", DBConnectionType.Config)
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True)
        End Try
    End Sub

    Protected Overrides Sub DBUpdate1010_1011(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                'Update from 1010 to 1011: changes in modbus master address configuration are not allowed 
                output = 1
                ' No UPDATE follows this ALTER, so rows existing before it hold NULL in readonly
                ' rather than 0.
                output += DoExecuteNonQuery("ALTER TABLE TDATAKONFIG ADD readonly integer default 0", DBConnectionType.Config)
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True)
        End Try
    End Sub


    Protected Overrides Sub DBUpdate1011_1012(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                output = 1
                ' RenameBilderBinaryColumn does the column change. Its return value is added to
                ' the offset of 1.
                output += RenameBilderBinaryColumn()
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True)
        End Try
    End Sub


    ''' <summary>
    ''' No schema or data change for this version. Output is not touched.
    ''' </summary>
    Protected Overrides Sub DBUpdate1012_1013(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            'nothing to do here
        End If

    End Sub
    Protected Overrides Sub DBUpdate1013_1014(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                ' Three XNSystem entries are written. With -3 as the start, three results of 1
                ' give a sum of 0.
                output = -3
                output += schreibeXNSystem(New clsXNSystem With {.BEZ = "dbstack_GroupData", .WERTTEXT = "0"}, DBConnectionType.Config)
                output += schreibeXNSystem(New clsXNSystem With {.BEZ = "dbstack_WaitingForCancelDelayMS", .WERTTEXT = "1000"}, DBConnectionType.Config)
                output += schreibeXNSystem(New clsXNSystem With {.BEZ = "dbstack_ConsumeLoopDelayMS", .WERTTEXT = "10"}, DBConnectionType.Config)
            Catch ex As Exception
                modLogWrapperDB.LogError(ex, True)
            End Try
        End If
    End Sub


    Protected Overrides Sub DBUpdate1014_1015(ByRef output As Integer, DBType As DBConnectionType)
        If (DBType.HasFlag(DBConnectionType.Config)) Then
            ' One command object is handed to all three CreateTable calls and released once in
            ' Finally.
            Dim oRETcommand As New SqlClient.SqlCommand
            Try
                ' Output stays 0 on success because the CreateTable results are not added. An
                ' exception sets it to -999.
                output = 0
                'Update from 1014 to 1015: Adding websocket configuration tables
                Dim SQL As String
                SQL = $"ID {autoincText}, " &
                $"SNAME {varchar255Function}, " &
                "ACTIVE BIT, " &
                $"CHANNEL {varchar255Function}, " &
                "FORCEROUTER BIT, " &
                "ISREMOTECONNECTION BIT, " &
                $"NETWORK {varchar255Function}, " &
                "PORT int default 80, " &
                $"TARGET {varchar255Function} default NULL"
                CreateTable(oRETcommand, "TWebsocketConnector", SQL, DBConnectionType.Config)

                SQL = $"ID {autoincText}, " &
                $"REFHOST {varchar255Function}, " &
                "ACTIVE BIT, " &
                $"REFDKSNAME {varchar255Function}, " &
                $"DKNEWNAME {varchar255Function}"
                CreateTable(oRETcommand, "TWebsocketConnectorRead", SQL, DBConnectionType.Config)

                ' The column list from the previous table is reused, so the Read and Write tables
                ' have identical columns.
                CreateTable(oRETcommand, "TWebsocketConnectorWrite", SQL, DBConnectionType.Config)
            Catch ex As Exception
                modLogWrapperDB.LogError(ex, True)
                output = -999
            Finally
                'and clean up the rests
                ReleaseSQLObjects(oRETcommand?.Connection, oRETcommand, Nothing)
            End Try
        End If
    End Sub


    Protected Overrides Sub DBUpdate1015_1016(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                'Update from 1015 to 1016: Addition of XNSystem parameter
                output = -1
                output += schreibeXNSystem(New clsXNSystem With {.BEZ = "dbstack_UseExecuteBlocks", .WERTTEXT = "0"}, DBConnectionType.Config)
            Catch ex As Exception
                modLogWrapperDB.LogError(ex, True)
            End Try
        End If
    End Sub


    Protected Overrides Sub DBUpdate1016_1017(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                'Update from 1016 to 1017: Addition of several indizes
                output = 3
                ' The index, table and column names are double-quoted identifiers.
                output += DoExecuteNonQuery("CREATE INDEX ""INDEXSNAMEMACRO"" ON ""TMACROS"" (""SNAME"")", DBConnectionType.Config)
                output += DoExecuteNonQuery("CREATE INDEX ""INDEXSNAMEMACROVORLAGEN"" ON ""TMACROVORLAGEN"" (""SNAME"")", DBConnectionType.Config)
                output += DoExecuteNonQuery("CREATE INDEX ""INDEXSNAMESCHEMA"" ON ""TSCHEMA"" (""SNAME"")", DBConnectionType.Config)
            Catch ex As Exception
                modLogWrapperDB.LogError(ex, True)
            End Try
        End If
    End Sub


    Protected Overrides Sub DBUpdate1017_1018(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            ' Encrypts the formula and macro text columns row by row. The helper results are
            ' discarded and output is never set in this step.
            DBUpdate1017_1018_EncryptionHelper("TFORMEL", "SNAME", "FORMEL")
            DBUpdate1017_1018_EncryptionHelper("TMACROS", "SNAME", "MACROTEXT")
            DBUpdate1017_1018_EncryptionHelper("TMACROVORLAGEN", "SNAME", "MACROTEXT")
            DBUpdate1017_1018_EncryptionHelper("TMACROVORLAGEN", "SNAME", "MACROXAML")

            Dim selrea As SqlClient.SqlDataReader = Nothing
            Dim selcmd As SqlClient.SqlCommand = Nothing
            Dim updcmd As SqlClient.SqlCommand = Nothing
            Try
                'State that the macrocode is now encrypted
                selrea = DoSQLExecuteReader($"SELECT WERTTEXT FROM {TableNames.getXNSystemNameByConnType(DBConnectionType.Config)} where bez='macrocode'", selcmd, DBConnectionType.Config)
                ' Exit Sub leaves early when the macrocode row is missing, NULL or blank. The
                ' Finally block still releases the reader and its command.
                If selrea.Read() = False Then
                    Exit Sub
                End If
                If IsDBNull(selrea.Item("WERTTEXT")) Then
                    Exit Sub
                End If
                ' Only the first matching row is read. The UPDATE then changes every row whose bez
                ' is macrocode.
                Dim macrocodeflag = selrea.Item("WERTTEXT").ToString()
                If String.IsNullOrWhiteSpace(macrocodeflag) Then
                    Exit Sub
                End If
                updcmd = New SqlClient.SqlCommand($"UPDATE {TableNames.getXNSystemNameByConnType(DBConnectionType.Config)} SET WERTTEXT=@VALUE WHERE bez='macrocode'")
                ' The stored flag text is replaced by its encrypted form, using the same key as
                ' the table values above.
                updcmd.Parameters.AddWithValue("@VALUE", BasicSiMonCrypt.EncryptWithParameters(macrocodeflag, FullInitInfo.CryptPW))
                DoSQLExecuteNonQuery(updcmd, DBConnectionType.Config)
            Catch ex As Exception
                modLogWrapperDB.LogError(ex, True)
            Finally
                ReleaseSQLObject(selrea)
                ReleaseSQLObject(selcmd)
            End Try

            'not needed: explicitly mark not encrypted values
        End If
    End Sub


    ''' <summary>
    ''' Encrypts every non-empty value of one column in place, matching rows by an identifier
    ''' column. It returns 1 after a full pass and 0 after a logged exception.
    ''' </summary>
    Private Function DBUpdate1017_1018_EncryptionHelper(TableName As String, IdentifierColumnName As String, ValueColumnName As String) As Integer
        Dim dbc As SqlClient.SqlCommand = Nothing
        ' Parameter names equal the column names. For example, "TFORMEL", "SNAME", "FORMEL" gives:
        ' UPDATE TFORMEL SET FORMEL=@FORMEL WHERE SNAME=@SNAME.
        Dim updateSql = $"UPDATE {TableName} SET {ValueColumnName}=@{ValueColumnName} WHERE {IdentifierColumnName}=@{IdentifierColumnName}"
        ' The update command gets its connection from GetNewSqlConnection, not from the reader's
        ' command.
        Dim updateCmd As New SqlClient.SqlCommand(updateSql, GetNewSqlConnection(DBConnectionType.Config, True, ""))
        Dim readr As SqlClient.SqlDataReader = Nothing

        Try
            Dim SQL As String
            SQL = $"SELECT {IdentifierColumnName}, {ValueColumnName} FROM {TableName}"
            readr = DoExecuteReader(SQL, dbc, DBConnectionType.Config)
            While readr.Read()
                ' Rows with a NULL identifier or a NULL value are skipped and left unchanged.
                If IsDBNull(readr.Item(IdentifierColumnName)) Then
                    Continue While
                End If
                If IsDBNull(readr.Item(ValueColumnName)) Then
                    Continue While
                End If

                Dim readIdentifier = readr.Item(IdentifierColumnName).ToString()
                Dim readValue = readr.Item(ValueColumnName).ToString()
                If String.IsNullOrWhiteSpace(readValue) Then
                    'An empty string will not be encrypted...
                    Continue While
                End If

                ' The single update command is reused for every row, so its parameters are cleared
                ' before the next row's values are added.
                updateCmd.Parameters.Clear()
                updateCmd.Parameters.AddWithValue($"@{IdentifierColumnName}", readIdentifier)
                updateCmd.Parameters.AddWithValue($"@{ValueColumnName}", BasicSiMonCrypt.EncryptWithParameters(readValue, FullInitInfo.CryptPW))
                ' Each row is written as soon as it is read. After an exception, rows already
                ' written stay encrypted and the function returns 0.
                updateCmd.ExecuteNonQuery()
            End While

            Return 1
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True)
            Return 0
        Finally
            ReleaseSQLObject(readr)
            ReleaseSQLObject(dbc)
            ReleaseSQLObject(updateCmd)
        End Try
    End Function


    ''' <summary>
    ''' For the Config flag this adds a timestamp column to TDATAKONFIG. For the History flag it
    ''' creates TDataWerteDateTime. There is no Try here, so exceptions reach the caller.
    ''' </summary>
    Protected Overrides Sub DBUpdate1018_1019(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            'Update from 1018 to 1019: Add data value log.
            output = 1
            output += DoExecuteNonQuery("ALTER TABLE TDATAKONFIG ADD lastvaluedatetime datetime", DBConnectionType.Config)
        End If
        If DBType.HasFlag(DBConnectionType.History) Then
            Dim cmd = GetDBCommand()
            Dim sqlCmd = CType(cmd, SqlClient.SqlCommand)
            ' The History branch does not change output, so output only reflects the Config ALTER.
            CreateTable(sqlCmd, "TDataWerteDateTime", "REFID int not null, WERT datetime, DATUM datetime", DBConnectionType.History)
            cmd = sqlCmd
        End If
    End Sub


End Class
