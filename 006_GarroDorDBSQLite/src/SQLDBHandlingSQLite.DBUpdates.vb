' Applies the SQLite-specific schema and data steps that move a database from one numbered version
' to the next, with one overridden method per version pair. Each step checks the DBConnectionType
' flags it is given, mostly acting on the Config database and once on History. Each builds its
' ByRef output by adding the return values of base-class helpers such as AddColumn, CreateTable,
' DropTable and schreibeXNSystem to a starting value. Several steps rewrite stored secrets in
' place: user passwords become salted hashes, while mail and system passwords, formulas and macro
' texts are encrypted with BasicSiMonCrypt under FullInitInfo.CryptPW. Exceptions are logged
' through modLogWrapperDB and not rethrown, and readers and commands are released in Finally
' blocks.
Imports System.Data.Common
Imports System.Text
Imports Microsoft.Data.Sqlite
Imports CryptoLib.Core
Imports CryptoLib.Schemes
Imports SiMon_Classes
Imports SIMON

Partial Public Class SQLDBHandlingSQLite
    Inherits SIMON.SQLDBHandlingBase

    ''' <summary>
    ''' Adds hash columns to TUSER and fills them from the stored plaintext passwords, then encrypts
    ''' the passwords in TMAILING and the email_pass and sms_pwd system entries. Each of the three
    ''' readers has its own variables, so the Finally block can release each one whichever stage an
    ''' exception stops at.
    ''' </summary>
    Protected Overrides Sub DBUpdate104_105(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Dim Command As SqliteCommand = Nothing
            Dim Reader As SqliteDataReader = Nothing
            Dim CommandM As SqliteCommand = Nothing
            Dim ReaderM As SqliteDataReader = Nothing

            Dim Command_SysTable As SqliteCommand = Nothing
            Dim Reader_SysTable As SqliteDataReader = Nothing

            Try
                ' The three AddColumn results are added to this start value; an exception anywhere
                ' replaces the total with 1.
                output = 3
                Dim _TableUser As String = "TUSER"
                output += AddColumn(_TableUser, "PasswortHash", TextDatatype, DBConnectionType.Config)
                output += AddColumn(_TableUser, "HashSalt", TextDatatype, DBConnectionType.Config)
                output += AddColumn(_TableUser, "HashIterations", IntegerDatatype, DBConnectionType.Config)

                Reader = DoSQLExecuteReader(String.Format("SELECT ID, PASSWORT FROM {0}", _TableUser), Command, DBConnectionType.Config)
                Dim ID As Integer
                Dim _str As String
                ' Empty arrays; both are reassigned for every row before they are used.
                Dim HashV(-1) As Byte
                Dim HashSalt(-1) As Byte
                Dim lstparams As List(Of DbParameter)
                While Reader.Read()
                    ' Rows with a null ID are skipped, and so is ID 0, so that row keeps its
                    ' plaintext password and gets no hash.
                    If Not PortingFromFramework.IsDBNull(Reader("id")) Then
                        ID = Reader("id")
                        If ID = 0 Then
                            Continue While
                        End If
                        ' A null PASSWORT reads as DBNull, whose ToString is an empty string, so
                        ' such a user still gets a hash computed over zero input bytes.
                        _str = Reader("passwort").ToString
                        ' A fresh salt per user gives two users with the same password different
                        ' hashes. The iteration count is stored beside the hash so it can be
                        ' recomputed with the same parameters.
                        HashSalt = SiMonUserCrypt.GenerateSalt(clsUser.BasicSaltLength)
                        HashV = SiMonUserCrypt.GenerateHash(Encoding.UTF8.GetBytes(_str), HashSalt, clsUser.BasicIterations, clsUser.BasicHashLength)
                        lstparams = New List(Of DbParameter)
                        lstparams.Add(New SqliteParameter("@PasswortHash", HashV))
                        lstparams.Add(New SqliteParameter("@HashSalt", HashSalt))
                        lstparams.Add(New SqliteParameter("@HashIterations", clsUser.BasicIterations))
                        lstparams.Add(New SqliteParameter("@ID", ID))
                        ' The plaintext column is blanked only when the hash update reports
                        ' exactly one changed row, so a user never loses the plaintext without
                        ' having a stored hash. The ID is an Integer read from the row, so
                        ' formatting it into the second statement yields a plain number.
                        If DoExecuteNonQuery(String.Format("UPDATE {0} SET PasswortHash=@PasswortHash, HashSalt=@HashSalt, HashIterations=@HashIterations where ID=@ID", _TableUser), DBConnectionType.Config, lstparams) = 1 Then
                            DoExecuteNonQuery(String.Format("UPDATE {0} SET Passwort='' where ID={1}", _TableUser, ID), DBConnectionType.Config, Nothing)
                        End If
                        ' The list is rebuilt for each row, so parameters from the previous user
                        ' are never carried into the next update.
                        lstparams.Clear()
                        lstparams = Nothing
                    End If
                End While

                Dim _TableMailing As String = "TMAILING"
                ' A second pass over TMAILING, with its own command and reader, replaces each
                ' password with its encrypted form; null IDs and ID 0 are skipped as above.
                ReaderM = DoSQLExecuteReader(String.Format("SELECT ID, PASSWORT FROM {0}", _TableMailing), CommandM, DBConnectionType.Config)
                While ReaderM.Read()
                    If Not PortingFromFramework.IsDBNull(ReaderM("id")) Then
                        Dim _ID As Integer = ReaderM("id")
                        If _ID = 0 Then
                            Continue While
                        End If
                        Dim _strM As String = ReaderM("passwort").ToString
                        Dim _encryptedM As String = BasicSiMonCrypt.EncryptWithParameters(_strM, FullInitInfo.CryptPW, Nothing)
                        Dim lstparamsM As List(Of DbParameter)
                        lstparamsM = New List(Of DbParameter)
                        lstparamsM.Add(New SqliteParameter("@Passwort", _encryptedM))
                        lstparamsM.Add(New SqliteParameter("@ID", _ID))
                        ' The affected-row count is captured but does not change output.
                        Dim _cmdresult As Integer = DoExecuteNonQuery(String.Format("UPDATE {0} SET Passwort=@Passwort where ID=@ID", _TableMailing), DBConnectionType.Config, lstparamsM)
                        lstparamsM.Clear()
                        lstparamsM = Nothing
                    End If
                End While

                ' The names already carry SQL quotes, so joining them gives the IN list
                ' 'email_pass', 'sms_pwd'.
                Dim SysBezTexts As New List(Of String)({"'email_pass'", "'sms_pwd'"})
                Reader_SysTable = DoSQLExecuteReader(String.Format("SELECT BEZ, WERTTEXT FROM {0} where bez in ({1})", TableNames.getXNSystemNameByConnType(DBConnectionType.Config), String.Join(", ", SysBezTexts)), Command_SysTable, DBConnectionType.Config)
                While Reader_SysTable.Read()
                    If Not PortingFromFramework.IsDBNull(Reader_SysTable("BEZ")) Then
                        Dim _sysbez As String = Reader_SysTable("BEZ").ToString
                        If Not PortingFromFramework.IsDBNull(Reader_SysTable("WERTTEXT")) Then
                            Dim _syspassvalue As String = Reader_SysTable("WERTTEXT").ToString
                            ' Null, empty or whitespace values are left as they are rather than
                            ' encrypted.
                            If Not String.IsNullOrWhiteSpace(_syspassvalue) Then
                                Dim _encryptedvalue As String = BasicSiMonCrypt.EncryptWithParameters(_syspassvalue, FullInitInfo.CryptPW, Nothing)
                                Dim lstparamsM As List(Of DbParameter)
                                lstparamsM = New List(Of DbParameter)
                                lstparamsM.Add(New SqliteParameter("@WERTTEXT", _encryptedvalue))
                                lstparamsM.Add(New SqliteParameter("@BEZ", _sysbez))
                                Dim _cmdresult As Integer = DoExecuteNonQuery(String.Format("UPDATE {0} SET WERTTEXT=@WERTTEXT where BEZ=@BEZ", TableNames.getXNSystemNameByConnType(DBConnectionType.Config)), DBConnectionType.Config, lstparamsM)
                                lstparamsM.Clear()
                                lstparamsM = Nothing
                            End If
                        End If
                    End If
                End While

            Catch ex As Exception
                modLogWrapperDB.LogError(ex, True, False)
                ' Reporting 1 on failure overrides whatever the AddColumn calls had accumulated.
                output = 1
            Finally
                ' The null-conditional access lets these calls run even when a stage was never
                ' reached and its command is still Nothing.
                ReleaseSqliteObjects(Command?.Connection, Command, Reader)
                ReleaseSqliteObjects(CommandM?.Connection, CommandM, ReaderM)
                ReleaseSqliteObjects(Command_SysTable?.Connection, Command_SysTable, Reader_SysTable)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Creates TCONFIGBACNETSERVERPROP. Output is 1 plus the CreateTable result, and an exception
    ''' is only logged, leaving output as it stood.
    ''' </summary>
    Protected Overrides Sub DBUpdate103_104(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = 1
                output += CreateTable("TCONFIGBACNETSERVERPROP", $"REFDK {TextDatatype}, BACnetKey {TextDatatype}, BACnetType {IntegerDatatype} default 0", DBConnectionType.Config)
            Catch ex As Exception
                modLogWrapperDB.LogError(ex, True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Replaces the two old Beckhoff tables with an instance table keyed by sname and with read and
    ''' write block tables keyed by (refsname, refdk). Output starts at -5 and adds the five helper
    ''' results, so five results of 1 would total 0; on an exception it becomes 1.
    ''' </summary>
    Protected Overrides Sub DBUpdate105_106(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = -5

                ' The old tables are dropped before the new ones are created, and no rows are
                ' copied from them.
                output += DropTable("TCONFIGBECKHOFFR", DBConnectionType.Config)
                output += DropTable("TCONFIGBECKHOFFW", DBConnectionType.Config)

                output += CreateTable("TConfigBeckhoffInstances", $"sname {TextDatatype} primary key, AMSID {TextDatatype},interval {IntegerDatatype} default 0,readcycle {IntegerDatatype} default 1, readgrp {TextDatatype} default '',readofs {TextDatatype} default '',readport {IntegerDatatype} default 301, writecycle {IntegerDatatype} default 1, writegrp {TextDatatype} default '', writeofs {TextDatatype} default '', writeport {IntegerDatatype} default 301", DBConnectionType.Config)

                ' The composite key lets a refdk value appear once for each refsname.
                output += CreateTable("TConfigBeckhoffRBlocks", $"refsname {TextDatatype}, offset {TextDatatype},refDK {TextDatatype} default '',BType {TextDatatype} default '',BDevice {IntegerDatatype} default 0, primary key (refsname, refdk)", DBConnectionType.Config)

                output += CreateTable("TConfigBeckhoffWBlocks", $"refsname {TextDatatype}, offset {TextDatatype},refDK {TextDatatype} default '',BType {TextDatatype} default '',BDevice {IntegerDatatype} default 0, primary key (refsname, refdk)", DBConnectionType.Config)

            Catch ex As Exception
                modLogWrapperDB.LogError(ex, True, False)
                output = 1
            End Try
        End If
    End Sub

    Protected Overrides Sub DBUpdate106_107(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                ' The start of -1 plus the single AddColumn result is the whole output. The DBType
                ' check sits inside the Try here, so a non-Config call leaves output untouched.
                output = -1
                output += AddColumn("TDATAKONFIG", "ViewerVariable", $"{IntegerDatatype}", DBConnectionType.Config)
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        End Try
    End Sub

    Protected Overrides Sub DBUpdate107_108(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                output = -1
                ' Stores the AllowedCrossNetworks system setting with the text value "*"; output
                ' is -1 plus the result of the write.
                output += schreibeXNSystem(New clsXNSystem With {.BEZ = "AllowedCrossNetworks", .WERTTEXT = "*"}, DBConnectionType.Config)
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        End Try
    End Sub

    Protected Overrides Sub DBUpdate108_109(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                output = -1
                output += AddColumn("TCONFIGNMODBUSMASTERWRITEADDR", "cyclesinterval", $"{IntegerDatatype} default 60", DBConnectionType.Config)
                ' After the column is added with default 60, every row in the table is set to 60
                ' explicitly, including rows present before this step.
                DoExecuteNonQuery(String.Format("UPDATE {0} SET cyclesinterval=60", "TCONFIGNMODBUSMASTERWRITEADDR"), DBConnectionType.Config, Nothing)
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        End Try
    End Sub

    Protected Overrides Sub DBUpdate109_1010(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                ' Two AddColumn results are added to -2. Each new column is followed by an UPDATE
                ' over all rows, which sets rw to 0 and localIP to the empty string.
                output = -2
                output += AddColumn("TCONFIGBACNETPROP", "rw", $"{IntegerDatatype} default 0", DBConnectionType.Config)
                DoExecuteNonQuery(String.Format("UPDATE {0} SET rw=0", "TCONFIGBACNETPROP"), DBConnectionType.Config, Nothing)
                output += AddColumn("TCONFIGBACNETTRANSPORT", "localIP", $"{TextDatatype} default ''", DBConnectionType.Config)
                DoExecuteNonQuery(String.Format("UPDATE {0} SET localIP=''", "TCONFIGBACNETTRANSPORT"), DBConnectionType.Config, Nothing)
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        End Try
    End Sub

    Protected Overrides Sub DBUpdate1010_1011(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                output = -1
                ' The new readonly column defaults to 0; output is -1 plus the AddColumn result.
                output += AddColumn("TDATAKONFIG", "readonly", $"{IntegerDatatype} default 0", DBConnectionType.Config)
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        End Try
    End Sub

    Protected Overrides Sub DBUpdate1011_1012(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                output = 1
                ' Output is 1 plus whatever RenameBilderBinaryColumn returns.
                output += RenameBilderBinaryColumn()
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        End Try
    End Sub

    Protected Overrides Sub DBUpdate1012_1013(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
        End If
    End Sub

    Protected Overrides Sub DBUpdate1013_1014(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                ' Three system settings are written with their WERTTEXT values stored as text.
                ' Each result is added to -3, so three results of 1 would leave output at 0.
                output = -3

                output += schreibeXNSystem(New clsXNSystem With {.BEZ = "dbstack_GroupData", .WERTTEXT = "0"}, DBConnectionType.Config)
                output += schreibeXNSystem(New clsXNSystem With {.BEZ = "dbstack_WaitingForCancelDelayMS", .WERTTEXT = "1000"}, DBConnectionType.Config)
                output += schreibeXNSystem(New clsXNSystem With {.BEZ = "dbstack_ConsumeLoopDelayMS", .WERTTEXT = "10"}, DBConnectionType.Config)
            Catch ex As Exception
                modLogWrapperDB.LogError(ex, True, False)
            End Try
        End If
    End Sub

    Protected Overrides Sub DBUpdate1014_1015(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            ' One command object is passed to all three CreateTable calls and released with its
            ' connection in Finally, whichever call fails.
            Dim _cmd As New SqliteCommand
            Try
                output = -3
                ' SNAME is unique, so there is at most one connector row per name; PORT defaults
                ' to 80 and TARGET to NULL.
                output += CreateTable(_cmd, "TWebsocketConnector", $"ID {AutoIncText}, " &
                                        $"SNAME {TextDatatype}, " &
                                        $"ACTIVE {BooleanDatatype}, " &
                                        $"CHANNEL {TextDatatype}, " &
                                        $"FORCEROUTER {BooleanDatatype}, " &
                                        $"ISREMOTECONNECTION {BooleanDatatype}, " &
                                        $"NETWORK {TextDatatype}, " &
                                        $"PORT {IntegerDatatype} default 80, " &
                                        $"TARGET {TextDatatype} default NULL," &
                                        $"UNIQUE (SNAME)",
                                       DBConnectionType.Config)

                ' The read and write tables share one layout, and the unique pair (REFDKSNAME,
                ' REFHOST) allows each REFDKSNAME once per REFHOST.
                output += CreateTable(_cmd, "TWebsocketConnectorRead", $"ID {AutoIncText}, " &
                                        $"REFHOST {TextDatatype}, " &
                                        $"ACTIVE {BooleanDatatype}, " &
                                        $"REFDKSNAME {TextDatatype}, " &
                                        $"DKNEWNAME {TextDatatype}, " &
                                        $"UNIQUE (REFDKSNAME, REFHOST)",
                                       DBConnectionType.Config)

                output += CreateTable(_cmd, "TWebsocketConnectorWrite", $"ID {AutoIncText}, " &
                                        $"REFHOST {TextDatatype}, " &
                                        $"ACTIVE {BooleanDatatype}, " &
                                        $"REFDKSNAME {TextDatatype}, " &
                                        $"DKNEWNAME {TextDatatype}, " &
                                        $"UNIQUE (REFDKSNAME, REFHOST)",
                                       DBConnectionType.Config)
            Catch ex As Exception
                modLogWrapperDB.LogError(ex, True, False)
                ' On failure, output is set to -999 and the partial sum is discarded.
                output = -999
            Finally
                ReleaseSqliteObjects(_cmd?.Connection, _cmd, Nothing)
            End Try

        End If
    End Sub

    Protected Overrides Sub DBUpdate1015_1016(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = -1
                ' dbstack_UseExecuteBlocks is stored as "0"; output is -1 plus the result of the
                ' write.
                output += schreibeXNSystem(New clsXNSystem With {.BEZ = "dbstack_UseExecuteBlocks", .WERTTEXT = "0"}, DBConnectionType.Config)
            Catch ex As Exception
                modLogWrapperDB.LogError(ex, True, False)
            End Try
        End If
    End Sub

    Protected Overrides Sub DBUpdate1016_1017(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                ' CREATE INDEX returns 0 rows and a failure -999. There is no IF NOT EXISTS, so
                ' these statements fail when the index already exists.
                output = 0
                output += DoExecuteNonQuery("CREATE INDEX ""INDEXSNAMEMACRO"" ON ""TMACROS"" (""SNAME"")", DBConnectionType.Config, Nothing)
                output += DoExecuteNonQuery("CREATE INDEX ""INDEXSNAMEMACROVORLAGEN"" ON ""TMACROVORLAGEN"" (""SNAME"")", DBConnectionType.Config, Nothing)
                output += DoExecuteNonQuery("CREATE INDEX ""INDEXSNAMESCHEMA"" ON ""TSCHEMA"" (""SNAME"")", DBConnectionType.Config, Nothing)
            Catch ex As Exception
                modLogWrapperDB.LogError(ex, True, False)
            End Try
        End If
    End Sub

    Protected Overrides Sub DBUpdate1017_1018(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            ' Each helper call encrypts one text column in place for every row with a non-empty
            ' value. Their results are not added to output, and output is not set anywhere in this
            ' method.
            DBUpdate1017_1018_EncryptionHelper("TFORMEL", "SNAME", "FORMEL")
            DBUpdate1017_1018_EncryptionHelper("TMACROS", "SNAME", "MACROTEXT")
            DBUpdate1017_1018_EncryptionHelper("TMACROVORLAGEN", "SNAME", "MACROTEXT")
            DBUpdate1017_1018_EncryptionHelper("TMACROVORLAGEN", "SNAME", "MACROXAML")

            Dim Reader As SqliteDataReader = Nothing
            Dim cmd As SqliteCommand = Nothing
            Dim cmdUpdate As SqliteCommand = Nothing
            Try
                ' Only the first returned row is read. Its value is encrypted and written back to
                ' rows with bez macrocode, through a command built without a connection and passed
                ' to DoSQLExecuteNonQuery with the Config type.
                Reader = DoSQLExecuteReader(String.Format("SELECT WERTTEXT FROM {0} where bez='macrocode'", TableNames.getXNSystemNameByConnType(DBConnectionType.Config)), cmd, DBConnectionType.Config)
                If Reader.Read() Then
                    If Not PortingFromFramework.IsDBNull(Reader("WERTTEXT")) Then
                        Dim _macrocode As String = Reader("WERTTEXT").ToString()
                        If Not String.IsNullOrWhiteSpace(_macrocode) Then
                            cmdUpdate = New SqliteCommand($"UPDATE {TableNames.getXNSystemNameByConnType(DBConnectionType.Config)} SET WERTTEXT=@VALUE WHERE bez='macrocode'")
                            cmdUpdate.Parameters.AddWithValue("@VALUE", BasicSiMonCrypt.EncryptWithParameters(_macrocode, FullInitInfo.CryptPW, Nothing))
                            DoSQLExecuteNonQuery(cmdUpdate, DBConnectionType.Config)
                        End If
                    End If
                End If
            Catch ex As Exception
                modLogWrapperDB.LogError(ex, True, False)
            Finally
                ReleaseSqliteObject(Reader)
                ReleaseSqliteObject(cmd)
            End Try

        Else
            'not required 1017->1018
        End If
    End Sub

    ''' <summary>
    ''' Encrypts every non-empty value in ValueColumnName of TableName, finding each row by
    ''' IdentifierColumnName. Returns 1 on completion, or 0 after a logged exception. No transaction
    ''' is opened here, so rows written before an exception keep their encrypted values.
    ''' </summary>
    Private Function DBUpdate1017_1018_EncryptionHelper(ByVal TableName As String, IdentifierColumnName As String, ValueColumnName As String) As Integer
        Dim Reader As SqliteDataReader = Nothing
        Dim cmd As SqliteCommand = Nothing
        Dim cmdUpdate As SqliteCommand = Nothing
        Try
            ' Parameter names mirror the column names. For TFORMEL, SNAME and FORMEL this builds
            ' UPDATE TFORMEL SET FORMEL=@FORMEL WHERE SNAME=@SNAME.
            Dim doUpdate As String = $"UPDATE {TableName} SET {ValueColumnName}=@{ValueColumnName} WHERE {IdentifierColumnName}=@{IdentifierColumnName}"
            ' The update runs on its own Config connection, separate from the one behind the
            ' reader, so rows are written while the reader is still stepping through the table.
            cmdUpdate = New SqliteCommand(doUpdate, GetNewSqliteConnection(DBConnectionType.Config, True, ""))
            Reader = DoExecuteReader($"SELECT {IdentifierColumnName}, {ValueColumnName} FROM {TableName}", cmd, DBConnectionType.Config)
            Dim Identifier As String
            Dim Value As String
            While Reader.Read()
                ' Rows with a null identifier or null value are skipped, as are values that are
                ' empty or whitespace, so none of these become ciphertext.
                If PortingFromFramework.IsDBNull(Reader(IdentifierColumnName)) Then
                    Continue While
                End If
                If PortingFromFramework.IsDBNull(Reader(ValueColumnName)) Then
                    Continue While
                End If
                Identifier = Reader(IdentifierColumnName).ToString()
                Value = Reader(ValueColumnName).ToString()
                If String.IsNullOrWhiteSpace(Value) Then
                    Continue While
                End If
                ' A single update command is reused for every row, so the previous row's
                ' parameters must be cleared first.
                cmdUpdate.Parameters.Clear()
                cmdUpdate.Parameters.AddWithValue($"@{IdentifierColumnName}", Identifier)
                cmdUpdate.Parameters.AddWithValue($"@{ValueColumnName}", BasicSiMonCrypt.EncryptWithParameters(Value, FullInitInfo.CryptPW, Nothing))
                ' Each statement updates every row whose identifier matches. When several rows
                ' share an identifier, each one read writes its encrypted value to all of them,
                ' and the last one read wins.
                cmdUpdate.ExecuteNonQuery()
            End While
            Return 1
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return 0
        Finally
            ReleaseSqliteObject(Reader)
            ReleaseSqliteObject(cmd)
            ReleaseSqliteObject(cmdUpdate)
        End Try
    End Function

    Protected Overrides Sub DBUpdate1018_1019(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            ' The Config and History branches are independent, so a DBType carrying both flags
            ' runs both; only the Config branch sets output.
            output = -1
            output += AddColumn("TDATAKONFIG", "lastvaluedatetime", $"{DateTimeDatatype}", DBConnectionType.Config)
        End If

        If DBType.HasFlag(DBConnectionType.History) Then
            ' The result of this CreateTable is not added to output. The primary key (REFID,
            ' DATUM) allows one WERT per REFID and timestamp.
            CreateTable(CType(GetDBCommand(), SqliteCommand),
                        "TDATAWERTEDATETIME",
                        $"REFID {IntegerDatatype} not null, " &
                        $"WERT {DateTimeDatatype}, " &
                        $"DATUM {DateTimeDatatype}, " &
                        $"PRIMARY KEY (REFID, DATUM)",
                        DBConnectionType.History)
        End If
    End Sub

End Class
