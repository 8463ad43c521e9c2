' Carries the Firebird databases through the schema steps DBUpdate100_101 to DBUpdate1025_1026,
' each an override of the base DBUpdateService. Each step tests the DBConnectionType flags it is
' given. It then adds or drops columns and creates tables through the table service, runs raw SQL
' through the query service, or writes system entries through the XNSystem service. Steps 104_105
' and 1017_1018 also rewrite stored secrets: they hash user passwords and encrypt mail, system,
' formula and macro texts with CryptPW from the settings. Most steps seed the ByRef output with a
' number and add the integer each service call returns. On an error they log it and rethrow only
' in DEBUG builds, so in release builds a failed step returns normally.
Imports System.Data.Common
Imports FirebirdSql.Data.FirebirdClient
Imports SiMon_Classes
Imports SIMON

''' <summary>
''' Firebird version of the update steps. The base class also receives the table service, the
''' XNSystem service and the settings; the connection and query services are kept only here.
''' </summary>
Public Class FirebirdUpdateService
    Inherits SIMON.DBUpdateService
    ''' <summary>
    ''' Used only to release commands, readers and their connections in Finally blocks.
    ''' </summary>
    Private ReadOnly _ConnectionService As IFirebirdConnectionService
    ''' <summary>
    ''' Runs raw SQL, readers and parameter creation for work the table service does not do, such as
    ''' backfill UPDATEs, data rewrites and CREATE INDEX.
    ''' </summary>
    Private ReadOnly _QueryService As IFirebirdQueryService
    ''' <summary>
    ''' Performs the schema changes (add, drop, create, rename, list columns); the integers it
    ''' returns are what most steps add to output.
    ''' </summary>
    Private ReadOnly _TableService As IFirebirdTableService
    ''' <summary>
    ''' Writes named entries, a BEZ with its WERTTEXT, into the system table in steps 107_108,
    ''' 1013_1014, 1015_1016 and 1025_1026.
    ''' </summary>
    Private ReadOnly _XnsystemService As SIMON.IDBHandlerXNSystem
    ''' <summary>
    ''' Supplies CryptPW, the password passed to every EncryptWithParameters call in this class.
    ''' </summary>
    Private ReadOnly _DbSettings As clsIniOutput

    Public Sub New(connectionService As IFirebirdConnectionService, queryService As IFirebirdQueryService, tableService As IFirebirdTableService, xnsystemService As SIMON.IDBHandlerXNSystem, dbSettings As clsIniOutput)
        ' The same table service, XNSystem service and settings go to the base as well, so base
        ' members and these fields work on the same instances.
        MyBase.New(tableService, xnsystemService, dbSettings)
        _ConnectionService = connectionService
        _QueryService = queryService
        _TableService = tableService
        _XnsystemService = xnsystemService
        _DbSettings = dbSettings
    End Sub
    ''' <summary>
    ''' Removes the hoehe and breite columns from TBILDER. output starts at 2 and adds each
    ''' DropColumn result, so two results of -1 would leave it at 0.
    ''' </summary>
    Protected Overrides Sub DBUpdate100_101(ByRef output As Integer, DBType As DBConnectionType)
        Try
            ' HasFlag tests a single bit, so a call that combines Config with other flags still
            ' runs the step; without Config, output stays as the caller passed it.
            If DBType.HasFlag(DBConnectionType.Config) Then
                output = 2
                output = output + _TableService.DropColumn("TBILDER", "hoehe", DBConnectionType.Config)
                output = output + _TableService.DropColumn("TBILDER", "breite", DBConnectionType.Config)
            End If
        Catch ex As Exception
            ' In release builds the exception ends here and the sub returns normally, with output
            ' holding the sum reached before the failing call; only DEBUG builds pass the
            ' exception to the caller.
            LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
            'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
            Throw
#End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds integer minversion and maxversion columns to both TCONFIGAPICLASS and TCONFIGAPIMETHOD;
    ''' output starts at 4, one per AddColumn call, and collects their results.
    ''' </summary>
    Protected Overrides Sub DBUpdate101_102(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                output = 4
                output = output + _TableService.AddColumn("TCONFIGAPICLASS", "minversion", DBSymbols.IntegerDatatype, DBConnectionType.Config)
                output = output + _TableService.AddColumn("TCONFIGAPICLASS", "maxversion", DBSymbols.IntegerDatatype, DBConnectionType.Config)
                output = output + _TableService.AddColumn("TCONFIGAPIMETHOD", "minversion", DBSymbols.IntegerDatatype, DBConnectionType.Config)
                output = output + _TableService.AddColumn("TCONFIGAPIMETHOD", "maxversion", DBSymbols.IntegerDatatype, DBConnectionType.Config)
            End If
        Catch ex As Exception
            LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
            'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
            Throw
#End If
        End Try
    End Sub

    ''' <summary>
    ''' Drops minversion and maxversion from TCONFIGAPICLASS again; the same two columns added to
    ''' TCONFIGAPIMETHOD in the previous step are kept.
    ''' </summary>
    Protected Overrides Sub DBUpdate102_103(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                output = 2
                output = output + _TableService.DropColumn("TCONFIGAPICLASS", "minversion", DBConnectionType.Config)
                output = output + _TableService.DropColumn("TCONFIGAPICLASS", "maxversion", DBConnectionType.Config)
            End If
        Catch ex As Exception
            LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
            'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
            Throw
#End If
        End Try
    End Sub

    ''' <summary>
    ''' Creates TCONFIGBACNETSERVERPROP with REFDK, BACnetKey and a BACnetType that defaults to 0;
    ''' output starts at 1 and adds the CreateTable result.
    ''' </summary>
    Protected Overrides Sub DBUpdate103_104(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = 1
                output = output + _TableService.CreateTable("TCONFIGBACNETSERVERPROP", $"REFDK {DBSymbols.Varchar255}, BACnetKey {DBSymbols.Varchar255}, BACnetType {DBSymbols.IntegerDatatype} default 0", DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
                'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
                Throw
#End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Replaces stored plaintext secrets in three passes over the Config database. TUSER passwords
    ''' become salted hashes. TMAILING passwords and two system entries are encrypted with CryptPW.
    ''' Each pass reads rows with a reader and writes each row back with its own parameterized
    ''' UPDATE.
    ''' </summary>
    Protected Overrides Sub DBUpdate104_105(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            ' Each pass has its own command and reader variables, so the Finally block can release
            ' all three whichever pass failed.
            Dim dbCmdTUSER As IDbCommand = Nothing
            Dim dbReaderTUSER As IDataReader = Nothing

            Dim dbCmdTMAILING As IDbCommand = Nothing
            Dim dbReaderTMAILING As IDataReader = Nothing

            Dim dbCmdDBSymbolicLinks As IDbCommand = Nothing
            Dim dbReaderDBSymbolicLinks As IDataReader = Nothing

            ' A fresh list is built for each row's UPDATE and cleared afterwards, so no parameter
            ' carries over from one row to the next.
            Dim sqlParams As List(Of DbParameter) = Nothing
            Try
                ' output starts at 3 for the three AddColumn calls. The data passes do not add to
                ' it, and the Catch sets it to 1.
                output = 3
                'TUSER
                Dim tblName As String = "TUSER"
                ' The hash, salt and iteration columns must exist before the UPDATE in the loop
                ' writes to them, so they are added before any row is read.
                output = output + _TableService.AddColumn(tblName, "PasswortHash", DBSymbols.BlobDatatype, DBConnectionType.Config)
                output = output + _TableService.AddColumn(tblName, "HashSalt", DBSymbols.BlobDatatype, DBConnectionType.Config)
                output = output + _TableService.AddColumn(tblName, "HashIterations", DBSymbols.IntegerDatatype, DBConnectionType.Config)

                ' Reads every user; the loop hashes each password and writes the result while this
                ' reader is still open.
                dbReaderTUSER = _QueryService.DoExecuteReader($"SELECT ID, PASSWORT FROM {tblName}", dbCmdTUSER, DBConnectionType.Config)
                While dbReaderTUSER.Read
                    ' Rows with a NULL ID are skipped, because the UPDATE needs the ID to find its
                    ' row.
                    If PortingFromFramework.IsDBNull(dbReaderTUSER("id")) = False Then
                        ' DirectCast requires the boxed value to be exactly an Integer; any other
                        ' numeric type throws and ends the whole step in the Catch.
                        Dim id As Integer = DirectCast(dbReaderTUSER("id"), Integer)
                        ' This parses as (id = Nothing) = False, and Nothing for an Integer is 0,
                        ' so rows with ID 0 are skipped. For id 5 it reads False = False, which is
                        ' True, so the row is processed.
                        If id = Nothing = False Then
                            ' ToString turns a NULL password into an empty string, so such users
                            ' still get a hash, computed from the empty text.
                            Dim passwort As String = dbReaderTUSER("passwort").ToString

                            ' A new salt of clsUser.BasicSaltLength bytes is drawn for every user,
                            ' so equal passwords end up with different hashes.
                            Dim slt() As Byte = SiMonUserCrypt.GenerateSalt(clsUser.BasicSaltLength)
                            ' Hashes the UTF-8 bytes of the password with the new salt, passing
                            ' clsUser.BasicIterations and clsUser.BasicHashLength. The same
                            ' iteration value is stored in HashIterations below.
                            Dim pwHash As Byte() = SiMonUserCrypt.GenerateHash(System.Text.Encoding.UTF8.GetBytes(passwort), slt, clsUser.BasicIterations, clsUser.BasicHashLength)

                            sqlParams = New List(Of DbParameter)
                            ' The hash and salt byte arrays are passed as FbParameter values for
                            ' the blob columns added above.
                            sqlParams.Add(New FbParameter("@PasswortHash", pwHash))
                            sqlParams.Add(New FbParameter("@HashSalt", slt))
                            sqlParams.Add(New FbParameter("@HashIterations", clsUser.BasicIterations))
                            sqlParams.Add(New FbParameter("@ID", id))
                            ' The plaintext is cleared only when the hash UPDATE reports exactly
                            ' one row. Any other count leaves PASSWORT as it was.
                            If _QueryService.DoExecuteNonQuery($"UPDATE {tblName} SET PasswortHash=@PasswortHash, HashSalt=@HashSalt, HashIterations=@HashIterations where ID=@ID", DBConnectionType.Config, sqlParams) = 1 Then
                                ' The ID is written into the SQL text rather than passed as a
                                ' parameter; it is an Integer read from the row, so the text holds
                                ' only a number.
                                _QueryService.DoExecuteNonQuery($"UPDATE {tblName} SET Passwort='' where ID={id}", DBConnectionType.Config, Nothing)
                            End If
                            sqlParams.Clear()
                            sqlParams = Nothing
                        End If
                    End If
                End While

                'TMAILING
                tblName = "TMAILING"

                ' Second pass: each mailing password is replaced in place by its CryptPW
                ' encryption. No new columns are needed, unlike TUSER.
                dbReaderTMAILING = _QueryService.DoExecuteReader($"SELECT ID, PASSWORT FROM {tblName}", dbCmdTMAILING, DBConnectionType.Config)
                While dbReaderTMAILING.Read
                    If PortingFromFramework.IsDBNull(dbReaderTMAILING("id")) = False Then
                        Dim id As Integer = DirectCast(dbReaderTMAILING("id"), Integer)
                        If id = Nothing = False Then
                            'verschlüsseln...
                            Dim passwort As String = dbReaderTMAILING("passwort").ToString
                            ' A NULL password arrives here as an empty string and is still
                            ' encrypted and written back.
                            Dim enc As String = BasicSiMonCrypt.EncryptWithParameters(passwort, _DbSettings.CryptPW, Nothing)

                            sqlParams = New List(Of DbParameter)
                            sqlParams.Add(New FbParameter("@Passwort", enc))
                            sqlParams.Add(New FbParameter("@ID", id))
                            _QueryService.DoExecuteNonQuery($"UPDATE {tblName} SET Passwort=@Passwort where ID=@ID", DBConnectionType.Config, sqlParams)
                            sqlParams.Clear()
                            sqlParams = Nothing
                        End If
                    End If
                End While

                'TDBSYMBOLICLINKS

                Dim sysDBSnames As New List(Of String) From {"'email_pass'", "'sms_pwd'"}
                'In TDBSymbolicLinks gibt es keinen Parameter

                dbReaderDBSymbolicLinks = _QueryService.DoExecuteReader($"SELECT BEZ, WERTTEXT FROM {TableNames.getXNSystemNameByConnType(DBConnectionType.Config)} where bez in ({String.Join(", ", sysDBSnames)})", dbCmdDBSymbolicLinks, DBConnectionType.Config)
                ' The quoted names join to 'email_pass', 'sms_pwd' in the IN list of the query
                ' above. So only those two entries are read, from the table TableNames returns for
                ' Config.
                While dbReaderDBSymbolicLinks.Read
                    ' Entries with a NULL BEZ, or with a NULL, empty or whitespace WERTTEXT, are
                    ' skipped, so unset passwords stay empty instead of being encrypted.
                    If PortingFromFramework.IsDBNull(dbReaderDBSymbolicLinks("BEZ")) = False Then
                        Dim BEZ As String = dbReaderDBSymbolicLinks("BEZ").ToString
                        If PortingFromFramework.IsDBNull(dbReaderDBSymbolicLinks("WERTTEXT")) = False Then
                            Dim oldPW As String = dbReaderDBSymbolicLinks("WERTTEXT").ToString
                            If String.IsNullOrWhiteSpace(oldPW) = False Then
                                'neu verschlüsseln
                                Dim newPW As String = BasicSiMonCrypt.EncryptWithParameters(oldPW, _DbSettings.CryptPW, Nothing)

                                sqlParams = New List(Of DbParameter)
                                sqlParams.Add(New FbParameter("@WERTTEXT", newPW))
                                sqlParams.Add(New FbParameter("@BEZ", BEZ))
                                ' BEZ selects the row, in the same table the reader was opened on.
                                _QueryService.DoExecuteNonQuery($"UPDATE {TableNames.getXNSystemNameByConnType(DBConnectionType.Config)} SET WERTTEXT=@WERTTEXT where BEZ=@BEZ", DBConnectionType.Config, sqlParams)
                                sqlParams.Clear()
                                sqlParams = Nothing
                            End If
                        End If
                    End If
                End While


            Catch ex As Exception
                ' Unlike in earlier steps, output is reset to 1 after a failure, which discards
                ' the partial sum of the AddColumn results.
                LogError(ex, True, False) 'Fehler loggen
                output = 1
#If DEBUG Then
                'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
                Throw
#End If
            Finally
                ' The ?. operator yields Nothing for the connection when a pass never got its
                ' command. A failure in an early pass therefore does not make this block throw for
                ' the later ones.
                _ConnectionService.ReleaseDbObjects(dbCmdTUSER?.Connection, dbCmdTUSER, dbReaderTUSER)
                _ConnectionService.ReleaseDbObjects(dbCmdTMAILING?.Connection, dbCmdTMAILING, dbReaderTMAILING)
                _ConnectionService.ReleaseDbObjects(dbCmdDBSymbolicLinks?.Connection, dbCmdDBSymbolicLinks, dbReaderDBSymbolicLinks)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Replaces the TCONFIGBECKHOFFR and TCONFIGBECKHOFFW tables with one instance table and
    ''' separate read and write block tables.
    ''' </summary>
    Protected Overrides Sub DBUpdate105_106(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                ' -5 matches the five calls below, two drops and three creates; the Catch sets
                ' output to 1.
                output = -5

                ' The old tables are dropped without their rows being copied into the new ones, so
                ' their contents are not carried over.
                output = output + _TableService.DropTable("TCONFIGBECKHOFFR", DBConnectionType.Config)
                output = output + _TableService.DropTable("TCONFIGBECKHOFFW", DBConnectionType.Config)

                ' New instance rows default to interval 0, read and write cycle 1, port 301 in
                ' both directions and empty group and offset strings.
                output = output + _TableService.CreateTable("TConfigBeckhoffInstances", $"sname {DBSymbols.Varchar255}, AMSID {DBSymbols.Varchar255},interval {DBSymbols.IntegerDatatype} default 0,readcycle {DBSymbols.IntegerDatatype} default 1, readgrp {DBSymbols.Varchar255} default '',readofs {DBSymbols.Varchar255} default '',readport {DBSymbols.IntegerDatatype} default 301, writecycle {DBSymbols.IntegerDatatype} default 1, writegrp {DBSymbols.Varchar255} default '', writeofs {DBSymbols.Varchar255} default '', writeport {DBSymbols.IntegerDatatype} default 301", DBConnectionType.Config)
                ' The read and write block tables share one layout: refsname, a short ofs, refDK,
                ' BType and a BDevice that defaults to 0.
                output = output + _TableService.CreateTable("TConfigBeckhoffRBlocks", $"refsname {DBSymbols.Varchar255}, ofs {DBSymbols.Varchar10},refDK {DBSymbols.Varchar255} default '',BType {DBSymbols.Varchar255} default '',BDevice {DBSymbols.IntegerDatatype} default 0", DBConnectionType.Config)
                output = output + _TableService.CreateTable("TConfigBeckhoffWBlocks", $"refsname {DBSymbols.Varchar255}, ofs {DBSymbols.Varchar10},refDK {DBSymbols.Varchar255} default '',BType {DBSymbols.Varchar255} default '',BDevice {DBSymbols.IntegerDatatype} default 0", DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False) 'Fehler loggen
                output = 1
#If DEBUG Then
                'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
                Throw
#End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds an integer ViewerVariable column to TDATAKONFIG with no default; output starts at -1
    ''' for the one call.
    ''' </summary>
    Protected Overrides Sub DBUpdate106_107(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                output = -1
                output = output + _TableService.AddColumn("TDATAKONFIG", "ViewerVariable", $"{DBSymbols.IntegerDatatype}", DBConnectionType.Config)
            End If
        Catch ex As Exception
            LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
            'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
            Throw
#End If
        End Try
    End Sub

    ''' <summary>
    ''' Stores AllowedCrossNetworks with the value * as a system entry; output starts at -1 and adds
    ''' what schreibeXNSystem returns.
    ''' </summary>
    Protected Overrides Sub DBUpdate107_108(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                output = -1
                output += _XnsystemService.schreibeXNSystem(New clsXNSystem With {
                    .BEZ = "AllowedCrossNetworks",
                    .WERTTEXT = "*"
                }, DBConnectionType.Config)
            End If
        Catch ex As Exception
            LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
            'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
            Throw
#End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds cyclesinterval, with default 60, to TCONFIGNMODBUSMASTERWRITEADDR.
    ''' </summary>
    Protected Overrides Sub DBUpdate108_109(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                output = -1
                output = output + _TableService.AddColumn("TCONFIGNMODBUSMASTERWRITEADDR", "cyclesinterval", $"{DBSymbols.IntegerDatatype} default 60", DBConnectionType.Config)
                ' Writes 60 to every existing row explicitly rather than relying on the column
                ' default; the row count of this UPDATE is not added to output.
                _QueryService.DoExecuteNonQuery($"UPDATE {"TCONFIGNMODBUSMASTERWRITEADDR"} SET cyclesinterval=60", DBConnectionType.Config, Nothing)
            End If
        Catch ex As Exception
            LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
            'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
            Throw
#End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds rw (default 0) to TCONFIGBACNETPROP and localIP (default empty) to
    ''' TCONFIGBACNETTRANSPORT. Each is followed by an UPDATE that writes the value into all
    ''' existing rows. output starts at -2 for the two AddColumn calls.
    ''' </summary>
    Protected Overrides Sub DBUpdate109_1010(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                output = -2
                output = output + _TableService.AddColumn("TCONFIGBACNETPROP", "rw", $"{DBSymbols.IntegerDatatype} default 0", DBConnectionType.Config)
                _QueryService.DoExecuteNonQuery($"UPDATE {"TCONFIGBACNETPROP"} SET rw=0", DBConnectionType.Config, Nothing)
                output = output + _TableService.AddColumn("TCONFIGBACNETTRANSPORT", "localIP", $"{DBSymbols.Varchar255} default ''", DBConnectionType.Config)
                _QueryService.DoExecuteNonQuery($"UPDATE {"TCONFIGBACNETTRANSPORT"} SET localIP=''", DBConnectionType.Config, Nothing)
            End If
        Catch ex As Exception
            LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
            'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
            Throw
#End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds an integer readonly column to TDATAKONFIG with default 0. No backfill UPDATE follows,
    ''' unlike in 108_109 and 109_1010.
    ''' </summary>
    Protected Overrides Sub DBUpdate1010_1011(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                output = -1
                output = output + _TableService.AddColumn("TDATAKONFIG", "readonly", $"{DBSymbols.IntegerDatatype} default 0", DBConnectionType.Config)
            End If
        Catch ex As Exception
            LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
            'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
            Throw
#End If
        End Try
    End Sub

    ''' <summary>
    ''' Gives the binary column of TBILDER the fixed name binarydata. output is 1 plus the helper
    ''' result: 0 if the column already has that name, -98 if no column was found or the rename
    ''' failed.
    ''' </summary>
    Protected Overrides Sub DBUpdate1011_1012(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If DBType.HasFlag(DBConnectionType.Config) Then
                output = 1
                output = output + RenameBilderBinaryColumn()
            End If
        Catch ex As Exception
            LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
            'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
            Throw
#End If
        End Try
    End Sub
    ''' <summary>
    ''' Returns -99 when no column can be chosen or the rename throws, -1 when nothing needs
    ''' renaming, and otherwise the RenameColumn result. The rename also restates the column type as
    ''' a blob with default NULL.
    ''' </summary>
    Private Function RenameBilderBinaryColumn() As Integer
        Dim columnName As String = GetBinaryColumnForBilderTable()
        If String.IsNullOrWhiteSpace(columnName) Then
            Return -99
        ElseIf String.Equals(columnName, "binarydata", StringComparison.CurrentCultureIgnoreCase) Then
            Return -1
        Else
            Try
                'Firebird Btyes als Binär Daten übergeben
                Return _TableService.RenameColumn("TBILDER", columnName, "binarydata", $"{DBSymbols.BlobDatatype} default NULL", DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False) 'Fehler loggen
                ' The exception is logged but not passed on, even in DEBUG builds, so the caller
                ' sees only the -99.
                Return -99
            End Try
        End If
    End Function
    ''' <summary>
    ''' Picks the first TBILDER column whose name contains binary, in the order
    ''' GetColumnNamesForTable lists them. After the rename, binarydata itself matches, which is how
    ''' RenameBilderBinaryColumn recognizes a finished rename. Both failure paths log and return
    ''' Nothing instead of throwing.
    ''' </summary>
    Friend Function GetBinaryColumnForBilderTable() As String
        Dim columns As List(Of String) = _TableService.GetColumnNamesForTable("TBILDER", DBConnectionType.Config)
        If columns Is Nothing OrElse columns.Count = 0 Then
            LogError(New Exception($"Table '{"TBILDER"}' has no columns?"), True, False)
            Return Nothing
        Else
            Dim binaryColumn As String = columns.FirstOrDefault(Function(columnName) columnName.ContainsInvariant("binary"))
            If String.IsNullOrWhiteSpace(binaryColumn) = False Then
                Return binaryColumn
            Else
                LogError(New Exception("No column containing 'binary'"), True, False)
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' This step makes no change and leaves output untouched.
    ''' </summary>
    Protected Overrides Sub DBUpdate1012_1013(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
        End If
    End Sub

    ''' <summary>
    ''' Writes three dbstack_ entries: GroupData 0, WaitingForCancelDelayMS 1000 and
    ''' ConsumeLoopDelayMS 10. output starts at -3 for the three writes.
    ''' </summary>
    Protected Overrides Sub DBUpdate1013_1014(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = -3
                output += _XnsystemService.schreibeXNSystem(New clsXNSystem With {
                    .BEZ = "dbstack_GroupData",
                    .WERTTEXT = "0"
                }, DBConnectionType.Config)
                output += _XnsystemService.schreibeXNSystem(New clsXNSystem With {
                    .BEZ = "dbstack_WaitingForCancelDelayMS",
                    .WERTTEXT = "1000"
                }, DBConnectionType.Config)
                output += _XnsystemService.schreibeXNSystem(New clsXNSystem With {
                    .BEZ = "dbstack_ConsumeLoopDelayMS",
                    .WERTTEXT = "10"
                }, DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
                'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
                Throw
#End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Creates three auto-increment tables for websocket connectors, with ID as the key column. The
    ''' guard returns before GetDBCommand, so no command is created, or left to release, when Config
    ''' is not requested.
    ''' </summary>
    Protected Overrides Sub DBUpdate1014_1015(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) = False Then Exit Sub

        ' One command is created here and passed to all three CreateTableWithAutoIncrement calls.
        ' The Finally block releases it and its connection once, after all of them.
        Dim dbCmd As IDbCommand = _QueryService.GetDBCommand()

        Try
            output = -3
            output = output + _TableService.CreateTableWithAutoIncrement(dbCmd, "TWebsocketConnector",
                                          $"ID {DBSymbols.IDColumn}, " &
                                          $"SNAME {DBSymbols.Varchar255}, " &
                                          $"ACTIVE {DBSymbols.Char1}, " &
                                          $"CHANNEL {DBSymbols.Varchar255}, " &
                                          $"FORCEROUTER {DBSymbols.Char1}, " &
                                          $"ISREMOTECONNECTION {DBSymbols.Char1}, " &
                                          $"NETWORK {DBSymbols.Varchar255}, " &
                                          $"PORT {DBSymbols.IntegerDatatype} default 80, " &
                                          $"TARGET {DBSymbols.Varchar255} default NULL", "ID",
                                          DBConnectionType.Config)
            ' The Read and Write tables share one layout: REFHOST, ACTIVE, REFDKSNAME and
            ' DKNEWNAME, besides ID.
            output = output + _TableService.CreateTableWithAutoIncrement(dbCmd, "TWebsocketConnectorRead",
                                          $"ID {DBSymbols.IDColumn}, " &
                                          $"REFHOST {DBSymbols.Varchar255}, " &
                                          $"ACTIVE {DBSymbols.Char1}, " &
                                          $"REFDKSNAME {DBSymbols.Varchar255}, " &
                                          $"DKNEWNAME {DBSymbols.Varchar255}", "ID",
                                          DBConnectionType.Config)
            output = output + _TableService.CreateTableWithAutoIncrement(dbCmd, "TWebsocketConnectorWrite",
                                          $"ID {DBSymbols.IDColumn}, " &
                                          $"REFHOST {DBSymbols.Varchar255}, " &
                                          $"ACTIVE {DBSymbols.Char1}, " &
                                          $"REFDKSNAME {DBSymbols.Varchar255}, " &
                                          $"DKNEWNAME {DBSymbols.Varchar255}", "ID",
                                          DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False) 'Fehler loggen
            ' After a failure, -999 replaces the partial sum; this differs from the 1 used in
            ' 104_105 and 105_106.
            output = -999
#If DEBUG Then
            'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
            Throw
#End If
        Finally
            _ConnectionService.ReleaseDbObjects(dbCmd?.Connection, dbCmd, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Stores dbstack_UseExecuteBlocks as 0; output starts at -1 for the single write.
    ''' </summary>
    Protected Overrides Sub DBUpdate1015_1016(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = -1
                output += _XnsystemService.schreibeXNSystem(New clsXNSystem With {
                    .BEZ = "dbstack_UseExecuteBlocks",
                    .WERTTEXT = "0"
                }, DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
                'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
                Throw
#End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds SNAME indexes to TMACROS, TMACROVORLAGEN and TSCHEMA with raw DDL. The quoted names are
    ''' uppercase, which is how Firebird stores unquoted identifiers. A failing CREATE INDEX, for
    ''' example when the index name already exists, skips the ones after it.
    ''' </summary>
    Protected Overrides Sub DBUpdate1016_1017(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                ' output starts at 3 and adds the value DoExecuteNonQuery returns for each DDL
                ' statement.
                output = 3
                output += _QueryService.DoExecuteNonQuery($"CREATE INDEX ""INDEXSNAMEMACRO"" ON ""{"TMACROS"}"" (""SNAME"")", DBConnectionType.Config, Nothing)
                output += _QueryService.DoExecuteNonQuery($"CREATE INDEX ""INDEXSNAMEMACROVORLAGEN"" ON ""{"TMACROVORLAGEN"}"" (""SNAME"")", DBConnectionType.Config, Nothing)
                output += _QueryService.DoExecuteNonQuery($"CREATE INDEX ""INDEXSNAMESCHEMA"" ON ""{"TSCHEMA"}"" (""SNAME"")", DBConnectionType.Config, Nothing)
            Catch ex As Exception
                LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
                'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
                Throw
#End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Encrypts stored formula and macro texts with CryptPW: three tables through the helper, then
    ''' the macrocode system entry inline.
    ''' </summary>
    Protected Overrides Sub DBUpdate1017_1018(ByRef output As Integer, DBType As DBConnectionType)
        Dim relevantDBTypes As DBConnectionType = DBConnectionType.Config
        Dim sysNameTable As String = TableNames.getXNSystemNameByConnType(relevantDBTypes)
        ' The helper logs its errors and passes them on, so a failing table ends the step. Its
        ' result is not used, and output is never set in this step.
        If DBType.HasFlag(relevantDBTypes) Then
            'TFORMEL
            DBUpdate1017_1018_EncryptionHelper("TFORMEL", "SNAME", "FORMEL")
            'TMACROS
            DBUpdate1017_1018_EncryptionHelper("TMACROS", "SNAME", "MACROTEXT")
            'TMACROVORLAGEN
            DBUpdate1017_1018_EncryptionHelper("TMACROVORLAGEN", "SNAME", "MACROTEXT")
            ' TMACROVORLAGEN is processed twice, once for each text column, because the helper
            ' reads and updates only one value column per call.
            DBUpdate1017_1018_EncryptionHelper("TMACROVORLAGEN", "SNAME", "MACROXAML")
            'TDBSYMBOLICLINKS:macrocode
            Dim readCommand As IDbCommand = Nothing, updateCommand As IDbCommand = Nothing
            Dim reader As IDataReader = Nothing
            Try

                ' Only the macrocode entry is read, and only its first row is looked at below.
                readCommand = _QueryService.GetDBCommand($"SELECT WERTTEXT FROM {sysNameTable} where bez='macrocode'", relevantDBTypes, Nothing)
                reader = _QueryService.DoExecuteReader(readCommand)
                ' Each Exit Sub below still runs the Finally block, so the reader and command are
                ' released when the entry is missing, NULL or blank.
                If reader.Read = False Then
                    Exit Sub
                ElseIf PortingFromFramework.IsDBNull(reader("WERTTEXT")) Then
                    Exit Sub
                Else
                    Dim macroText As String = reader("WERTTEXT").ToString
                    If String.IsNullOrWhiteSpace(macroText) Then
                        Exit Sub
                    Else
                        Dim updateParams As New List(Of DbParameter) From {
                            _QueryService.GetDBParameter("@VALUE", BasicSiMonCrypt.EncryptWithParameters(macroText, _DbSettings.CryptPW, Nothing))
                        }
                        ' The encrypted text is computed first and passed as the parameter @VALUE,
                        ' so it never appears in the SQL text.
                        updateCommand = _QueryService.GetDBCommand($"UPDATE {sysNameTable} SET WERTTEXT=@VALUE WHERE bez='macrocode'", DBType, updateParams)


                        _QueryService.DoExecuteNonQuery(updateCommand, DBConnectionType.Config)
                    End If
                End If

            Catch ex As Exception
                LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
                'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
                Throw
#End If
            Finally
                ' Runs after each Exit Sub as well as after the update or a logged failure;
                ' updateCommand is still Nothing when no update was built.
                _ConnectionService.ReleaseDbObject(reader)
                _ConnectionService.ReleaseDbObject(readCommand)
                _ConnectionService.ReleaseDbObject(updateCommand)
            End Try
        End If
    End Sub
    Private Function DBUpdate1017_1018_EncryptionHelper(TableName As String, IdentifierColumnName As String, ValueColumnName As String) As Integer
        Dim readCommand As IDbCommand = _QueryService.GetDBCommand($"SELECT {IdentifierColumnName}, {ValueColumnName} FROM {TableName}", DBConnectionType.Config, Nothing)
        ' The update command is built once and reused for every row; only its parameters change.
        Dim updateCommand As IDbCommand = _QueryService.GetDBCommand($"UPDATE {TableName} SET {ValueColumnName}=@{ValueColumnName} WHERE {IdentifierColumnName}=@{IdentifierColumnName}", DBConnectionType.Config, Nothing)

        Dim reader As IDataReader = Nothing
        Try
            ' Every non-blank value is encrypted without any check on its current form, so each
            ' table and column should pass through this helper only once.
            reader = _QueryService.DoExecuteReader(readCommand)
            While reader.Read
                ' Rows with a NULL key or a NULL value are skipped, and blank values are skipped
                ' below, so all of them stay as they are.
                If PortingFromFramework.IsDBNull(reader(IdentifierColumnName)) Then
                    Continue While
                ElseIf PortingFromFramework.IsDBNull(reader(ValueColumnName)) Then
                    Continue While
                Else
                    Dim idValue As String = reader(IdentifierColumnName).ToString
                    Dim plainValue As String = reader(ValueColumnName).ToString
                    If String.IsNullOrWhiteSpace(plainValue) Then
                        Continue While
                    Else
                        ' Clearing first keeps the previous row's parameters off the reused
                        ' command.
                        updateCommand.Parameters.Clear()
                        _QueryService.AddCommandParameter(updateCommand, $"@{IdentifierColumnName}", idValue)
                        _QueryService.AddCommandParameter(updateCommand, $"@{ValueColumnName}", BasicSiMonCrypt.EncryptWithParameters(plainValue, _DbSettings.CryptPW, Nothing))
                        ' The update runs directly on the command, while the reader over the same
                        ' table is still open.
                        updateCommand.ExecuteNonQuery()
                    End If
                End If
            End While
            Return 1 'success
        Catch ex As Exception
            LogError(ex, True, False) 'Fehler loggen
            ' Rethrown in every build, unlike in the steps' own handlers, which rethrow only in
            ' DEBUG builds.
            Throw
        Finally
            _ConnectionService.ReleaseDbObject(reader)
            _ConnectionService.ReleaseDbObject(readCommand)
            _ConnectionService.ReleaseDbObject(updateCommand)
        End Try
    End Function

    ''' <summary>
    ''' Adds lastvaluedatetime to TDATAKONFIG in the Config database and, independently, creates
    ''' TDATAWERTEDATETIME in the History database; one call may carry both flags. No Try surrounds
    ''' either part, so any exception reaches the caller in every build.
    ''' </summary>
    Protected Overrides Sub DBUpdate1018_1019(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            output = -1
            output += _TableService.AddColumn("TDATAKONFIG", "lastvaluedatetime", DBSymbols.DateTimeDatatype, DBConnectionType.Config)
        End If
        If DBType.HasFlag(DBConnectionType.History) Then
            ' This CreateTable result is not added, so output reflects only the Config part.
            _TableService.CreateTable("TDATAWERTEDATETIME", $"REFID {DBSymbols.IDColumn}, WERT {DBSymbols.DateTimeDatatype}, DATUM {DBSymbols.DateTimeDatatype}", DBConnectionType.History)
        End If
    End Sub

    ''' <summary>
    ''' Adds a numeric FAKTOR column to nine address tables and sets it to 1 on existing rows. It
    ''' then recomputes FAKTOR from the decimal count of each row's linked TDATAKONFIG entry.
    ''' </summary>
    Protected Overrides Sub DBUpdate1019_1020(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                Dim faktorDatatype As String = $"{DBSymbols.Numeric18_6} default 1"
                output = -9 '9 Befehle Spalte hinzufügen -2 updates
                ' Each AddColumn is followed by an UPDATE to 1, so existing rows hold a value
                ' before the formula pass; the UPDATE results are not counted.
                output = output + _TableService.AddColumn("TCONFIGNMODBUSMASTERREADADDR", "FAKTOR", faktorDatatype, DBConnectionType.Config)
                _QueryService.DoExecuteNonQuery($"UPDATE {"TCONFIGNMODBUSMASTERREADADDR"} SET FAKTOR=1", DBConnectionType.Config, Nothing)
                output = output + _TableService.AddColumn("TCONFIGNMODBUSMASTERWRITEADDR", "FAKTOR", faktorDatatype, DBConnectionType.Config)
                _QueryService.DoExecuteNonQuery($"UPDATE {"TCONFIGNMODBUSMASTERWRITEADDR"} SET FAKTOR=1", DBConnectionType.Config, Nothing)
                output = output + _TableService.AddColumn("TCONFIGNMODBUSSLAVEDKADDR", "FAKTOR", faktorDatatype, DBConnectionType.Config)
                _QueryService.DoExecuteNonQuery($"UPDATE {"TCONFIGNMODBUSSLAVEDKADDR"} SET FAKTOR=1", DBConnectionType.Config, Nothing)
                output = output + _TableService.AddColumn("TCONFIGUDPCMIREAD", "FAKTOR", faktorDatatype, DBConnectionType.Config)
                _QueryService.DoExecuteNonQuery($"UPDATE {"TCONFIGUDPCMIREAD"} SET FAKTOR=1", DBConnectionType.Config, Nothing)
                output = output + _TableService.AddColumn("TCONFIGUDPCMIWRITE", "FAKTOR", faktorDatatype, DBConnectionType.Config)
                _QueryService.DoExecuteNonQuery($"UPDATE {"TCONFIGUDPCMIWRITE"} SET FAKTOR=1", DBConnectionType.Config, Nothing)
                output = output + _TableService.AddColumn("TCONFIGOPCCLIENTREADADD", "FAKTOR", faktorDatatype, DBConnectionType.Config)
                _QueryService.DoExecuteNonQuery($"UPDATE {"TCONFIGOPCCLIENTREADADD"} SET FAKTOR=1", DBConnectionType.Config, Nothing)
                output = output + _TableService.AddColumn("TCONFIGOPCCLIENTWRITEADD", "FAKTOR", faktorDatatype, DBConnectionType.Config)
                _QueryService.DoExecuteNonQuery($"UPDATE {"TCONFIGOPCCLIENTWRITEADD"} SET FAKTOR=1", DBConnectionType.Config, Nothing)
                output = output + _TableService.AddColumn("TCONFIGSNMPREADADDR", "FAKTOR", faktorDatatype, DBConnectionType.Config)
                _QueryService.DoExecuteNonQuery($"UPDATE {"TCONFIGSNMPREADADDR"} SET FAKTOR=1", DBConnectionType.Config, Nothing)
                output = output + _TableService.AddColumn("TCONFIGSNMPWRITEADDR", "FAKTOR", faktorDatatype, DBConnectionType.Config)
                _QueryService.DoExecuteNonQuery($"UPDATE {"TCONFIGSNMPWRITEADDR"} SET FAKTOR=1", DBConnectionType.Config, Nothing)

                ' {0} is replaced by the decimals subquery. With DEZIMALEN 2, the read formula
                ' gives POWER(10, -2) = 0.01 and the write formula POWER(10, 2) = 100; DEZIMALEN 0
                ' gives 1 for both.
                Dim readFaktorFormula As String = "POWER(CAST(10 as " & DBSymbols.NumericDatatype & "), ({0}*-1))"
                Dim writeFaktorFormula As String = "POWER(CAST(10 as " & DBSymbols.NumericDatatype & "), ({0}*1))"
                ' Read-side tables, including TCONFIGNMODBUSSLAVEDKADDR, get the negative
                ' exponent, and write-side tables the positive one. The Modbus tables link to
                ' TDATAKONFIG.SNAME through DK, the others through REFSNAME.
                Dim faktorUpdates As New List(Of (TableName As String, ColumnName As String, Formula As String)) From {
                    ("TCONFIGNMODBUSMASTERREADADDR", "DK", readFaktorFormula),
                    ("TCONFIGNMODBUSMASTERWRITEADDR", "DK", writeFaktorFormula),
                    ("TCONFIGNMODBUSSLAVEDKADDR", "DK", readFaktorFormula),
                    ("TCONFIGUDPCMIREAD", "REFSNAME", readFaktorFormula),
                    ("TCONFIGUDPCMIWRITE", "REFSNAME", writeFaktorFormula),
                    ("TCONFIGOPCCLIENTREADADD", "REFSNAME", readFaktorFormula),
                    ("TCONFIGOPCCLIENTWRITEADD", "REFSNAME", writeFaktorFormula),
                    ("TCONFIGSNMPREADADDR", "REFSNAME", readFaktorFormula),
                    ("TCONFIGSNMPWRITEADDR", "REFSNAME", writeFaktorFormula)
                }
                For Each faktorUpdate In faktorUpdates
                    ' The unquoted column name makes this a correlated subquery on the row being
                    ' updated: DK='T1' looks up TDATAKONFIG where SNAME='T1'. No match yields NULL,
                    ' which COALESCE turns back into 1. Two TDATAKONFIG rows with the same SNAME make Firebird
                    ' reject the singleton subquery, which ends the whole step.
                    Dim decimalsSelect As String = $"(SELECT DEZIMALEN FROM {"TDATAKONFIG"} WHERE SNAME={faktorUpdate.ColumnName})"
                    ' String.Format puts the subquery into the formula text, giving POWER(CAST(10
                    ' as ...), ((SELECT DEZIMALEN FROM TDATAKONFIG WHERE SNAME=DK)*-1)) for the
                    ' Modbus read table.
                    Dim faktorValue As String = String.Format(faktorUpdate.Formula, decimalsSelect)
                    ' There is no WHERE clause, so every row's FAKTOR=1 written above is replaced
                    ' by the formula result where it has one.
                    Dim updateSql As String = $"UPDATE {faktorUpdate.TableName} SET FAKTOR=COALESCE(({faktorValue}),1)"
                    ' A matched row whose DEZIMALEN is NULL also makes the formula NULL, so that
                    ' row gets 1 as well.
                    _QueryService.DoExecuteNonQuery(updateSql, DBConnectionType.Config, Nothing)
                Next
            Catch ex As Exception
                LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
                'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
                Throw
#End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds an integer isconfig column to TDATAKONFIG with no default; output starts at -1 for the
    ''' one call.
    ''' </summary>
    Protected Overrides Sub DBUpdate1020_1021(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = -1
                output = output + _TableService.AddColumn("TDATAKONFIG", "isconfig", DBSymbols.IntegerDatatype, DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
                'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
                Throw
#End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The Try block is empty, so this step changes nothing and leaves output as the caller passed
    ''' it.
    ''' </summary>
    Protected Overrides Sub DBUpdate1021_1022(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
            Catch ex As Exception
                LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
                'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
                Throw
#End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds a BBMD column of type DBSymbols.Varchar50 to TCONFIGBACNETTRANSPORT; output starts at
    ''' -1 for the one call.
    ''' </summary>
    Protected Overrides Sub DBUpdate1022_1023(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = -1
                output = output + _TableService.AddColumn("TCONFIGBACNETTRANSPORT", "BBMD", DBSymbols.Varchar50, DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
                'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
                Throw
#End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Creates the MQTT broker table, with port default 1883 and tls default 0, and read and write
    ''' tables that share refsname, dk and Topic. output starts at -3 for the three CreateTable
    ''' calls.
    ''' </summary>
    Protected Overrides Sub DBUpdate1023_1024(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = -3
                output = output + _TableService.CreateTable("TConfigMQTTBroker", $"sname {DBSymbols.Varchar255},bez {DBSymbols.Varchar255},ip {DBSymbols.Varchar255},port {DBSymbols.IntegerDatatype} default 1883,username {DBSymbols.Varchar255},pass {DBSymbols.Varchar255},tls {DBSymbols.IntegerDatatype} default 0", DBConnectionType.Config)
                output = output + _TableService.CreateTable("TConfigMQTTRead", $"refsname {DBSymbols.Varchar255}, dk {DBSymbols.Varchar255}, Topic {DBSymbols.Varchar255}", DBConnectionType.Config)
                output = output + _TableService.CreateTable("TConfigMQTTWrite", $"refsname {DBSymbols.Varchar255}, dk {DBSymbols.Varchar255}, Topic {DBSymbols.Varchar255}", DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
                'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
                Throw
#End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Creates TAPIKEYS with an auto-incrementing id and a required, unique name. Unlike in
    ''' 1014_1015, this overload is called without a command of its own.
    ''' </summary>
    Protected Overrides Sub DBUpdate1024_1025(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = -1
                output = output + _TableService.CreateTableWithAutoIncrement("TAPIKEYS", $"id {DBSymbols.IDColumn}, name {DBSymbols.Varchar255} not null unique,description {DBSymbols.Varchar255}, validfrom {DBSymbols.DateTimeDatatype}, validto {DBSymbols.DateTimeDatatype}, isactive {DBSymbols.IntegerDatatype} default 0, apikey {DBSymbols.Varchar255}, access {DBSymbols.IntegerDatatype}", "id", DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
                'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
                Throw
#End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores router_connection_is_secure as 1; output starts at -1 for the single write.
    ''' </summary>
    Protected Overrides Sub DBUpdate1025_1026(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = -1
                output += _XnsystemService.schreibeXNSystem(New clsXNSystem With {
                    .BEZ = "router_connection_is_secure",
                    .WERTTEXT = "1"
                }, DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False) 'Fehler loggen
#If DEBUG Then
                'Wir wollen das Update abbrechen, damit wir den Fehler entdecken
                Throw
#End If
            End Try
        End If
    End Sub

End Class
