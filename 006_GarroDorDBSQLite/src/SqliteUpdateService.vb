' Applies the SQLite-specific schema upgrade steps. Each override, named for a pair of version
' numbers, changes the database in one of these ways: it adds, drops, renames or creates tables
' and columns; it writes settings rows; or it converts stored secrets into hashed or encrypted
' form. Every step first checks the DBConnectionType flags and returns without touching output
' when the flag it needs is absent. Apart from one step that also builds a table in the History
' database, the work targets the Config database. Schema changes go through the table service, raw
' SQL through the query service and settings rows through the XNSystem handler. Each step seeds
' the ByRef output counter and adds the integer each service call returns; most steps catch and
' log exceptions, and a few then overwrite the counter with a fixed value.
#Region "Imports"

Imports System.Data.Common
Imports Microsoft.Data.Sqlite
Imports SIMON
Imports SiMon_Classes

#End Region

''' <summary>
''' Overrides the per-version update steps of DBUpdateService with SQLite statements. Column types
''' come from unqualified datatype members such as TextDatatype, IntegerDatatype and BlobDatatype
''' rather than literal type names.
''' </summary>
Public Class SqliteUpdateService
    Inherits DBUpdateService

    ''' <summary>
    ''' Used only to release commands, readers and their connections after the steps that open them.
    ''' </summary>
    Private ReadOnly _ConnectionService As ISqliteConnectionService
    ''' <summary>
    ''' Builds commands and parameters and runs the raw SQL the table service does not cover: data
    ''' migrations, backfills and index creation.
    ''' </summary>
    Private ReadOnly _QueryService As ISqliteQueryService
    ''' <summary>
    ''' Also handed to the base constructor; here each schema change made through it returns an
    ''' integer that is added to output.
    ''' </summary>
    Private ReadOnly _TableService As ISqliteTableService
    ''' <summary>
    ''' Writes rows of the XNSystem settings table; also passed to the base constructor.
    ''' </summary>
    Private ReadOnly _XnsystemService As IDBHandlerXNSystem
    ''' <summary>
    ''' Its CryptPW is the key passed to BasicSiMonCrypt.EncryptWithParameters whenever a step
    ''' encrypts stored values.
    ''' </summary>
    Private ReadOnly _DbSettings As clsIniOutput

    Public Sub New(connectionService As ISqliteConnectionService, queryService As ISqliteQueryService, tableService As ISqliteTableService, xnsystemService As IDBHandlerXNSystem, dbSettings As clsIniOutput)
        ' The base class receives the table, XNSystem and settings objects, while the connection
        ' and query services are kept only in this class.
        MyBase.New(tableService, xnsystemService, dbSettings)
        _ConnectionService = connectionService
        _QueryService = queryService
        _TableService = tableService
        _XnsystemService = xnsystemService
        _DbSettings = dbSettings
    End Sub

#Region "DbUpdates"

    ''' <summary>
    ''' Removes the hoehe and breite columns from TBILDER. Output starts at 2 and gains each
    ''' DropColumn result, so two results of 1 would give 4; an exception leaves whatever sum had
    ''' been reached.
    ''' </summary>
    Protected Overrides Sub DBUpdate100_101(ByRef output As Integer, DBType As DBConnectionType)
        Try
            ' The flag check sits inside the Try here and before it in other steps; either way, a
            ' missing Config flag returns with output unchanged.
            If Not DBType.HasFlag(DBConnectionType.Config) Then Exit Sub

            output = 2 'Anzahl Statements
            output += _TableService.DropColumn("TBILDER", "hoehe", DBConnectionType.Config)
            output += _TableService.DropColumn("TBILDER", "breite", DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds integer minversion and maxversion columns to both the API class table and the API
    ''' method table, four AddColumn calls added onto a starting value of 4.
    ''' </summary>
    Protected Overrides Sub DBUpdate101_102(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If Not DBType.HasFlag(DBConnectionType.Config) Then Exit Sub

            output = 4 'Anzahl Statements
            output += _TableService.AddColumn("TCONFIGAPICLASS", "minversion", IntegerDatatype, DBConnectionType.Config)
            output += _TableService.AddColumn("TCONFIGAPICLASS", "maxversion", IntegerDatatype, DBConnectionType.Config)
            output += _TableService.AddColumn("TCONFIGAPIMETHOD", "minversion", IntegerDatatype, DBConnectionType.Config)
            output += _TableService.AddColumn("TCONFIGAPIMETHOD", "maxversion", IntegerDatatype, DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Drops again the two TCONFIGAPICLASS columns that the previous step added, while
    ''' TCONFIGAPIMETHOD keeps its pair.
    ''' </summary>
    Protected Overrides Sub DBUpdate102_103(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If Not DBType.HasFlag(DBConnectionType.Config) Then Exit Sub

            output = 2 'Anzahl Statements
            output += _TableService.DropColumn("TCONFIGAPICLASS", "minversion", DBConnectionType.Config)
            output += _TableService.DropColumn("TCONFIGAPICLASS", "maxversion", DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Creates TCONFIGBACNETSERVERPROP with three columns and no primary key; BACnetType is 0 for
    ''' rows inserted without it.
    ''' </summary>
    Protected Overrides Sub DBUpdate103_104(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) = False Then Exit Sub

        Const TableName = "TCONFIGBACNETSERVERPROP"
        Try
            output = 1 'Anzahl Statements
            output += _TableService.CreateTable(TableName, $"REFDK {TextDatatype}, BACnetKey {TextDatatype}, BACnetType {IntegerDatatype} default 0", DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds hash columns to TUSER and replaces its plaintext passwords with salted hashes, then
    ''' encrypts the passwords in TMAILING and the email_pass and sms_pwd settings. Every value read
    ''' is treated as plaintext, so running this step on data it already converted would hash or
    ''' encrypt those values again. The three command/reader pairs are declared before the Try so
    ''' Finally can release whichever were opened.
    ''' </summary>
    Protected Overrides Sub DBUpdate104_105(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) = False Then Exit Sub

        'Anzahl Updates = 3

        Dim command As IDbCommand = Nothing
        Dim reader As IDataReader = Nothing
        Dim commandMailing As IDbCommand = Nothing
        Dim readerMailing As IDataReader = Nothing
        Dim commandXNSystem As IDbCommand = Nothing
        Dim readerXNSystem As IDataReader = Nothing
        Try
            'User
            output = 3
            Const TableName = "TUSER"
            output += _TableService.AddColumn(TableName, "PasswortHash", TextDatatype, DBConnectionType.Config)
            output += _TableService.AddColumn(TableName, "HashSalt", TextDatatype, DBConnectionType.Config)
            output += _TableService.AddColumn(TableName, "HashIterations", IntegerDatatype, DBConnectionType.Config)
            ' The SELECT is built with the caller's DBType flags, while the updates below name
            ' Config explicitly.
            command = _QueryService.GetDBCommand($"SELECT ID, PASSWORT FROM {TableName}", DBType, Nothing)
            reader = _QueryService.DoExecuteReader(command)
            While reader.Read
                ' Rows with a NULL or zero ID are skipped, so they keep their plaintext password
                ' and get no hash.
                If IsDBNull(reader("id")) Then Continue While
                Dim ID As Integer = CInt(reader("id"))
                If ID = 0 Then Continue While
                Dim Pass = reader("passwort").ToString
                ' A new salt is generated for each row, and the salt, the iteration count and the
                ' hash are all stored, so the same hash can be recomputed from those inputs.
                Dim salt = SiMonUserCrypt.GenerateSalt(clsUser.BasicSaltLength)
                ' The password is turned into UTF-8 bytes before hashing; a NULL password becomes
                ' an empty string through ToString and is hashed like any other value.
                Dim hash = SiMonUserCrypt.GenerateHash(System.Text.Encoding.UTF8.GetBytes(Pass), salt, clsUser.BasicIterations, clsUser.BasicHashLength)
                Dim para = New List(Of DbParameter) From {
                    _QueryService.GetDBParameter("@PasswortHash", hash),
                    _QueryService.GetDBParameter("@HashSalt", salt),
                    _QueryService.GetDBParameter("@HashIterations", clsUser.BasicIterations),
                    _QueryService.GetDBParameter("@ID", ID)
                }
                Dim result = _QueryService.DoExecuteNonQuery($"UPDATE {TableName} SET PasswortHash=@PasswortHash, HashSalt=@HashSalt, HashIterations=@HashIterations where ID=@ID", DBConnectionType.Config, para)
                ' The plaintext column is cleared only when the hash update reports exactly one
                ' affected row, so a write that changed no row leaves the old password in place.
                If result = 1 Then
                    ' ID is an Integer, so it is placed into the SQL text directly instead of as a
                    ' parameter.
                    _QueryService.DoExecuteNonQuery($"UPDATE {TableName} SET Passwort='' where ID={ID}", DBConnectionType.Config, Nothing)
                End If
                ' A new parameter list is built for every row; this just drops the old one.
                para.Clear() : para = Nothing
            End While

            'Mailingservice
            Const TableNameMailing = "TMAILING"
            ' Same row filter as for TUSER, but the password is encrypted with CryptPW instead of
            ' hashed, and the column keeps the ciphertext.
            commandMailing = _QueryService.GetDBCommand($"SELECT ID, PASSWORT FROM {TableNameMailing}", DBType, Nothing)
            readerMailing = _QueryService.DoExecuteReader(commandMailing)
            While readerMailing.Read
                If IsDBNull(readerMailing("id")) Then Continue While
                Dim ID As Integer = CInt(readerMailing("id"))
                If ID = 0 Then Continue While
                Dim Pass = readerMailing("passwort").ToString
                ' Unlike the XNSystem loop below, no blank check is made here, so an empty or NULL
                ' password is encrypted as an empty string.
                Dim EncryptedPass = BasicSiMonCrypt.EncryptWithParameters(Pass, _DbSettings.CryptPW, Nothing)
                Dim para = New List(Of DbParameter) From {
                    _QueryService.GetDBParameter("@Passwort", EncryptedPass),
                    _QueryService.GetDBParameter("@ID", ID)
                }
                _QueryService.DoExecuteNonQuery($"UPDATE {TableNameMailing} SET Passwort=@Passwort where ID=@ID", DBConnectionType.Config, para)
                para.Clear() : para = Nothing
            End While

            'Verschlüsselung von Passwörtern in tXNSystem
            'Request encypted Passwords from XNSystem Table
            'encypted Passwords: 'email_pass','sms_pwd'
            Dim lstPASSBez As New List(Of String) From {"'email_pass'", "'sms_pwd'"}
            ' The setting names keep their single quotes, so String.Join yields 'email_pass',
            ' 'sms_pwd' as the literal list of the IN clause.
            commandXNSystem = _QueryService.GetDBCommand($"SELECT BEZ, WERTTEXT FROM {TableNames.getXNSystemNameByConnType(DBConnectionType.Config)} where bez in ({String.Join(", ", lstPASSBez)})", DBType, Nothing)
            readerXNSystem = _QueryService.DoExecuteReader(commandXNSystem)
            While readerXNSystem.Read
                If IsDBNull(readerXNSystem("BEZ")) Then Continue While
                Dim bez = readerXNSystem("BEZ").ToString

                If IsDBNull(readerXNSystem("WERTTEXT")) Then Continue While
                Dim Pass = readerXNSystem("WERTTEXT").ToString
                ' Rows with a NULL name, a NULL value or a blank value are left alone, so unset
                ' passwords stay empty instead of becoming ciphertext.
                If String.IsNullOrWhiteSpace(Pass) Then Continue While

                Dim EncryptedPass = BasicSiMonCrypt.EncryptWithParameters(Pass, _DbSettings.CryptPW, Nothing)
                Dim para = New List(Of DbParameter) From {
                    _QueryService.GetDBParameter("@WERTTEXT", EncryptedPass),
                    _QueryService.GetDBParameter("@BEZ", bez)
                }
                ' The update is keyed by BEZ, so every row carrying that name receives this
                ' ciphertext.
                _QueryService.DoExecuteNonQuery($"UPDATE {TableNames.getXNSystemNameByConnType(DBConnectionType.Config)} SET WERTTEXT=@WERTTEXT where BEZ=@BEZ", DBConnectionType.Config, para)
                para.Clear() : para = Nothing
            End While
        Catch ex As Exception
            LogError(ex, True, False)
            ' Any failure replaces the running count with 1, discarding the partial sum; updates
            ' executed before the exception are not undone here.
            output = 1
        Finally
            ' The null-conditional access keeps Finally working when an exception left later
            ' commands unset; each connection is released together with its command and reader.
            _ConnectionService.ReleaseDbObjects(command?.Connection, command, reader)
            _ConnectionService.ReleaseDbObjects(commandMailing?.Connection, commandMailing, readerMailing)
            _ConnectionService.ReleaseDbObjects(commandXNSystem?.Connection, commandXNSystem, readerXNSystem)
        End Try
    End Sub

    ''' <summary>
    ''' Drops TCONFIGBECKHOFFR and TCONFIGBECKHOFFW and creates three tables in their place:
    ''' instances keyed by sname, and read and write block tables keyed by (refsname, refdk). Rows
    ''' of the dropped tables are not copied into the new ones. Output starts at -5 for five calls,
    ''' so results of 1 each sum to 0, and a failure sets it to 1.
    ''' </summary>
    Protected Overrides Sub DBUpdate105_106(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) = False Then Exit Sub
        Try
            output = -5
            output += _TableService.DropTable("TCONFIGBECKHOFFR", DBConnectionType.Config)
            output += _TableService.DropTable("TCONFIGBECKHOFFW", DBConnectionType.Config)
            'New Tables
            output += _TableService.CreateTable("TConfigBeckhoffInstances", $"sname {TextDatatype} primary key, AMSID {TextDatatype},interval {IntegerDatatype} default 0,readcycle {IntegerDatatype} default 1, readgrp {TextDatatype} default '',readofs {TextDatatype} default '',readport {IntegerDatatype} default 301, writecycle {IntegerDatatype} default 1, writegrp {TextDatatype} default '', writeofs {TextDatatype} default '', writeport {IntegerDatatype} default 301", DBConnectionType.Config)
            ' The read and write block tables share one column layout and differ only in name.
            output += _TableService.CreateTable("TConfigBeckhoffRBlocks", $"refsname {TextDatatype}, offset {TextDatatype},refDK {TextDatatype} default '',BType {TextDatatype} default '',BDevice {IntegerDatatype} default 0, primary key (refsname, refdk)", DBConnectionType.Config)
            output += _TableService.CreateTable("TConfigBeckhoffWBlocks", $"refsname {TextDatatype}, offset {TextDatatype},refDK {TextDatatype} default '',BType {TextDatatype} default '',BDevice {IntegerDatatype} default 0, primary key (refsname, refdk)", DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
            output = 1
        End Try
    End Sub

    ''' <summary>
    ''' Adds ViewerVariable to TDATAKONFIG. With output seeded at -1, an AddColumn result of 1
    ''' brings it to 0.
    ''' </summary>
    Protected Overrides Sub DBUpdate106_107(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If Not DBType.HasFlag(DBConnectionType.Config) Then Exit Sub

            output = -1 'Anzahl Statements
            output += _TableService.AddColumn("TDATAKONFIG", "ViewerVariable", $"{IntegerDatatype}", DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the AllowedCrossNetworks setting with the value "*" and adds the handler's return
    ''' value to output.
    ''' </summary>
    Protected Overrides Sub DBUpdate107_108(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If Not DBType.HasFlag(DBConnectionType.Config) Then Exit Sub

            output = -1 'Anzahl Statements
            output += _XnsystemService.schreibeXNSystem(New clsXNSystem With {.BEZ = "AllowedCrossNetworks", .WERTTEXT = "*"}, DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds cyclesinterval with default 60 to the Modbus master write table, then sets it to 60 on
    ''' every row. Only the AddColumn result counts toward output.
    ''' </summary>
    Protected Overrides Sub DBUpdate108_109(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If Not DBType.HasFlag(DBConnectionType.Config) Then Exit Sub

            output = -1 'Anzahl Statements
            ' The table name comes from ModbusTables.MasterWriteAddress.ToString, so the enum
            ' member's name must equal the table name.
            output += _TableService.AddColumn(ModbusTables.MasterWriteAddress.ToString, "cyclesinterval", $"{IntegerDatatype} default 60", DBConnectionType.Config)
            _QueryService.DoExecuteNonQuery($"UPDATE {ModbusTables.MasterWriteAddress.ToString} SET cyclesinterval=60", DBConnectionType.Config, Nothing)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds rw (default 0) to the BACnet properties table and localIP (default empty) to the
    ''' transport table, each followed by an UPDATE that sets the value on all rows. Only the two
    ''' AddColumn results are counted against the -2 start.
    ''' </summary>
    Protected Overrides Sub DBUpdate109_1010(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If Not DBType.HasFlag(DBConnectionType.Config) Then Exit Sub

            output = -2 'Anzahl Statements
            output += _TableService.AddColumn(BACNetTables.Properties.ToString, "rw", $"{IntegerDatatype} default 0", DBConnectionType.Config)
            _QueryService.DoExecuteNonQuery($"UPDATE {BACNetTables.Properties.ToString} SET rw=0", DBConnectionType.Config, Nothing)
            output += _TableService.AddColumn(BACNetTables.Transport.ToString, "localIP", $"{TextDatatype} default ''", DBConnectionType.Config)
            _QueryService.DoExecuteNonQuery($"UPDATE {BACNetTables.Transport.ToString} SET localIP=''", DBConnectionType.Config, Nothing)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    Protected Overrides Sub DBUpdate1010_1011(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If Not DBType.HasFlag(DBConnectionType.Config) Then Exit Sub

            output = -1 'Anzahl Statements
            ' Adds readonly with default 0 to the table named by DatakonfigTables.Config.
            output += _TableService.AddColumn(DatakonfigTables.Config.ToString, "readonly", $"{IntegerDatatype} default 0", DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    Protected Overrides Sub DBUpdate1011_1012(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If Not DBType.HasFlag(DBConnectionType.Config) Then Exit Sub

            'Anzahl Updates = 1

            output = 1 'Anzahl Statements
            ' Output starts at 1, so a column already named binarydata gives 1 + -1 = 0, and no
            ' matching column gives 1 + -99 = -98.
            output += RenameBilderBinaryColumn()
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Renames whichever TBILDER column contains "binary" to binarydata, typed as BLOB with default
    ''' NULL. Because binarydata itself contains "binary", a second run finds it and returns -1
    ''' without renaming, which keeps this step repeatable.
    ''' </summary>
    Private Function RenameBilderBinaryColumn() As Integer
        Dim columnNameOld As String = GetBinaryColumnForBilderTable()
        If String.IsNullOrWhiteSpace(columnNameOld) Then
            ' -99 marks "no column found"; it is also returned when the rename throws.
            Return -99
        ElseIf String.Equals(columnNameOld, "binarydata", StringComparison.CurrentCultureIgnoreCase) Then
            Return -1
        End If

        Try
            Return _TableService.RenameColumn("TBILDER", columnNameOld, "binarydata", $"{BlobDatatype} default NULL", DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
            Return -99
        End Try
    End Function

    ''' <summary>
    ''' Friend, so other code in the assembly can call it. Returns the first column name of TBILDER
    ''' containing "binary", or Nothing after logging when the table reports no columns or no match.
    ''' With several matching columns, the first in the returned list wins.
    ''' </summary>
    Friend Function GetBinaryColumnForBilderTable() As String
        Dim listofColumns As List(Of String) = _TableService.GetColumnNamesForTable("TBILDER", DBConnectionType.Config)
        If listofColumns Is Nothing OrElse listofColumns.Count = 0 Then
            LogError(New Exception($"Table '{"TBILDER"}' has no columns?"), True, False)
            Return Nothing
        End If
        Dim columnNameOld As String = listofColumns.FirstOrDefault(Function(columnName) columnName.ContainsInvariant("binary"))
        If String.IsNullOrWhiteSpace(columnNameOld) Then
            LogError(New Exception("No column containing 'binary'"), True, False)
            Return Nothing
        End If
        Return columnNameOld
    End Function

    ''' <summary>
    ''' Only the flag is checked: this step changes nothing and leaves output as the caller passed
    ''' it.
    ''' </summary>
    Protected Overrides Sub DBUpdate1012_1013(ByRef output As Integer, DBType As DBConnectionType)
        If Not DBType.HasFlag(DBConnectionType.Config) Then Exit Sub
    End Sub

    ''' <summary>
    ''' Writes three dbstack settings with the text values "0", "1000" and "10". Output starts at
    ''' -3, so three results of 1 give 0.
    ''' </summary>
    Protected Overrides Sub DBUpdate1013_1014(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If Not DBType.HasFlag(DBConnectionType.Config) Then Exit Sub

            output = -3 'Anzahl Statements
            output += _XnsystemService.schreibeXNSystem(New clsXNSystem With {.BEZ = "dbstack_GroupData", .WERTTEXT = "0"}, DBConnectionType.Config)
            output += _XnsystemService.schreibeXNSystem(New clsXNSystem With {.BEZ = "dbstack_WaitingForCancelDelayMS", .WERTTEXT = "1000"}, DBConnectionType.Config)
            output += _XnsystemService.schreibeXNSystem(New clsXNSystem With {.BEZ = "dbstack_ConsumeLoopDelayMS", .WERTTEXT = "10"}, DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the websocket connector table and its read and write mapping tables through one
    ''' shared SqliteCommand that Finally releases. The connector table keeps SNAME unique, and the
    ''' mapping tables keep each (REFDKSNAME, REFHOST) pair unique. A failure sets output to -999.
    ''' </summary>
    Protected Overrides Sub DBUpdate1014_1015(ByRef output As Integer, DBType As DBConnectionType)
        If Not DBType.HasFlag(DBConnectionType.Config) Then Exit Sub

        ' The command is created without a connection; the CreateTable overload receives it, and
        ' Finally releases it along with whatever Connection it holds by then.
        Dim commandSQLite = New Microsoft.Data.Sqlite.SqliteCommand
        Try
            output = -3 'Anzahl Statements
            'TWebsocketConnectorWrite
            'TWebsocketConnectorRead
            output += _TableService.CreateTable(commandSQLite, "TWebsocketConnector", $"ID {AutoIncText}, " &
                    $"SNAME {TextDatatype}, " &
                    $"ACTIVE {BooleanDatatype}, " &
                    $"CHANNEL {TextDatatype}, " &
                    $"FORCEROUTER {BooleanDatatype}, " &
                    $"ISREMOTECONNECTION {BooleanDatatype}, " &
                    $"NETWORK {TextDatatype}, " &
                    $"PORT {IntegerDatatype} default 80, " &
                    $"TARGET {TextDatatype} default NULL," &
                    "UNIQUE (SNAME)", DBConnectionType.Config)
            ' Read and write mapping tables share one layout, each row mapping a data point to a
            ' new name on a referenced host.
            output += _TableService.CreateTable(commandSQLite, "TWebsocketConnectorRead", $"ID {AutoIncText}, " &
                    $"REFHOST {TextDatatype}, " &
                    $"ACTIVE {BooleanDatatype}, " &
                    $"REFDKSNAME {TextDatatype}, " &
                    $"DKNEWNAME {TextDatatype}, " &
                    "UNIQUE (REFDKSNAME, REFHOST)", DBConnectionType.Config)
            output += _TableService.CreateTable(commandSQLite, "TWebsocketConnectorWrite", $"ID {AutoIncText}, " &
                    $"REFHOST {TextDatatype}, " &
                    $"ACTIVE {BooleanDatatype}, " &
                    $"REFDKSNAME {TextDatatype}, " &
                    $"DKNEWNAME {TextDatatype}, " &
                    "UNIQUE (REFDKSNAME, REFHOST)", DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
            output = -999
        Finally
            _ConnectionService.ReleaseDbObjects(commandSQLite?.Connection, commandSQLite, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the dbstack_UseExecuteBlocks setting as "0"; output -1 plus one result of 1 gives 0.
    ''' </summary>
    Protected Overrides Sub DBUpdate1015_1016(ByRef output As Integer, DBType As DBConnectionType)
        If Not DBType.HasFlag(DBConnectionType.Config) Then Exit Sub

        Try
            output = -1 'Anzahl Statements
            output += _XnsystemService.schreibeXNSystem(New clsXNSystem With {.BEZ = "dbstack_UseExecuteBlocks", .WERTTEXT = "0"}, DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds SNAME indexes to the macro, macro template and XAML schema tables. No IF NOT EXISTS is
    ''' used, so an index that already exists makes SQLite raise an error, the catch logs it and the
    ''' remaining statements are skipped.
    ''' </summary>
    Protected Overrides Sub DBUpdate1016_1017(ByRef output As Integer, DBType As DBConnectionType)
        If Not DBType.HasFlag(DBConnectionType.Config) Then Exit Sub

        Try
            output = -3 'Anzahl Statements

            ' The doubled quotes in the interpolated string become plain double quotes, quoting
            ' the index, table and column names as SQLite identifiers.
            output += _QueryService.DoExecuteNonQuery($"CREATE INDEX ""INDEXSNAMEMACRO"" ON ""{MacroTables.Macros.ToString}"" (""SNAME"")", DBConnectionType.Config, Nothing)
            output += _QueryService.DoExecuteNonQuery($"CREATE INDEX ""INDEXSNAMEMACROVORLAGEN"" ON ""{MacroTables.Templates.ToString}"" (""SNAME"")", DBConnectionType.Config, Nothing)
            output += _QueryService.DoExecuteNonQuery($"CREATE INDEX ""INDEXSNAMESCHEMA"" ON ""{SchemaTables.XAML.ToString}"" (""SNAME"")", DBConnectionType.Config, Nothing)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Encrypts formulas, macro texts and macro template text and XAML, then the macrocode setting.
    ''' The helper returns 1 or 0, but its results are ignored, and output is never assigned in this
    ''' step. Each value is encrypted as read, so already encrypted content would be encrypted
    ''' again.
    ''' </summary>
    Protected Overrides Sub DBUpdate1017_1018(ByRef output As Integer, DBType As DBConnectionType)
        Const connType = DBConnectionType.Config
        Dim TableName = TableNames.getXNSystemNameByConnType(connType)

        ' connType is Config, so this check and the next test the same flag.
        If Not DBType.HasFlag(connType) Then Exit Sub
        If Not DBType.HasFlag(DBConnectionType.Config) Then Exit Sub

        DBUpdate1017_1018_EncryptionHelper("TFORMEL", "SNAME", "FORMEL")
        DBUpdate1017_1018_EncryptionHelper("TMACROS", "SNAME", "MACROTEXT")
        ' TMACROVORLAGEN is passed twice, once per value column, because the helper rewrites only
        ' one column per pass.
        DBUpdate1017_1018_EncryptionHelper("TMACROVORLAGEN", "SNAME", "MACROTEXT")
        DBUpdate1017_1018_EncryptionHelper("TMACROVORLAGEN", "SNAME", "MACROXAML")

        Dim reader As IDataReader = Nothing
        Dim command As IDbCommand = Nothing
        Dim commandUpdate As IDbCommand = Nothing
        Try
            command = _QueryService.GetDBCommand($"SELECT WERTTEXT FROM {TableName} where bez='macrocode'", connType, Nothing)
            reader = _QueryService.DoExecuteReader(command)
            ' Exit Sub inside the Try still runs Finally, so a missing, NULL or blank macrocode
            ' value skips encryption but still releases the reader and command.
            If Not reader.Read Then Exit Sub
            If IsDBNull(reader("WERTTEXT")) Then Exit Sub
            Dim WERTTEXT = reader("WERTTEXT").ToString
            If String.IsNullOrWhiteSpace(WERTTEXT) Then Exit Sub

            Dim para = New List(Of DbParameter) From {
                _QueryService.GetDBParameter("@VALUE", BasicSiMonCrypt.EncryptWithParameters(WERTTEXT, _DbSettings.CryptPW, Nothing))
            }

            ' The parameter list is passed when the command is built; the command takes the DBType
            ' flags, while execution names Config.
            commandUpdate = _QueryService.GetDBCommand($"UPDATE {TableName} SET WERTTEXT=@VALUE WHERE bez='macrocode'", DBType, para)
            _QueryService.DoExecuteNonQuery(commandUpdate, DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            _ConnectionService.ReleaseDbObject(reader)
            _ConnectionService.ReleaseDbObject(command)
            _ConnectionService.ReleaseDbObject(commandUpdate)
        End Try
    End Sub

    Private Function DBUpdate1017_1018_EncryptionHelper(TableName As String, IdentifierColumnName As String, ValueColumnName As String) As Integer
        Dim cmdSelect As IDbCommand = _QueryService.GetDBCommand($"SELECT {IdentifierColumnName}, {ValueColumnName} FROM {TableName}", DBConnectionType.Config, Nothing)
        ' The update command is built once and reused for every row, with parameter names taken
        ' from the column names.
        Dim cmdUpdate As IDbCommand = _QueryService.GetDBCommand($"UPDATE {TableName} SET {ValueColumnName}=@{ValueColumnName} WHERE {IdentifierColumnName}=@{IdentifierColumnName}", DBConnectionType.Config, Nothing)

        Dim reader As IDataReader = Nothing
        Try
            reader = _QueryService.DoExecuteReader(cmdSelect)
            While reader.Read
                If IsDBNull(reader(IdentifierColumnName)) Then Continue While
                If IsDBNull(reader(ValueColumnName)) Then Continue While
                Dim identifierValue = reader(IdentifierColumnName).ToString
                Dim valueToEncrypt = reader(ValueColumnName).ToString
                If String.IsNullOrWhiteSpace(valueToEncrypt) Then Continue While

                ' Parameters are cleared for each row so the command never carries the previous
                ' row's pair.
                cmdUpdate.Parameters.Clear()
                _QueryService.AddCommandParameter(cmdUpdate, $"@{IdentifierColumnName}", identifierValue)
                _QueryService.AddCommandParameter(cmdUpdate, $"@{ValueColumnName}", BasicSiMonCrypt.EncryptWithParameters(valueToEncrypt, _DbSettings.CryptPW, Nothing))
                ' Executed directly on the command rather than through the query service. The
                ' WHERE clause matches every row with the same identifier, so rows that share an
                ' SNAME are all overwritten by each of their updates.
                cmdUpdate.ExecuteNonQuery()
            End While
            Return 1
        Catch ex As Exception
            LogError(ex, True, False)
            Return 0
        Finally
            _ConnectionService.ReleaseDbObject(reader)
            _ConnectionService.ReleaseDbObject(cmdSelect)
            _ConnectionService.ReleaseDbObject(cmdUpdate)
        End Try
    End Function

    ''' <summary>
    ''' With the Config flag, adds lastvaluedatetime to TDATAKONFIG. With the History flag, creates
    ''' TDATAWERTEDATETIME. Both run when both flags are set. There is no Try here, so exceptions
    ''' reach the caller, and the History CreateTable result is not added to output.
    ''' </summary>
    Protected Overrides Sub DBUpdate1018_1019(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            output = -1 'Anzahl Statements
            output += _TableService.AddColumn("TDATAKONFIG", "lastvaluedatetime", DateTimeDatatype, DBConnectionType.Config)
        End If
        If DBType.HasFlag(DBConnectionType.History) Then
            Dim cmd As IDbCommand = _QueryService.GetDBCommand()
            ' The composite key (REFID, DATUM) allows one value per reference and timestamp.
            _TableService.CreateTable(cmd, "TDATAWERTEDATETIME", $"REFID {IntegerDatatype} not null, WERT {DateTimeDatatype}, DATUM {DateTimeDatatype}, PRIMARY KEY (REFID, DATUM)", DBConnectionType.History)
        End If
    End Sub

    ''' <summary>
    ''' Adds FAKTOR to nine address tables and then sets each row's factor from the decimal count of
    ''' its matching TDATAKONFIG entry.
    ''' </summary>
    Protected Overrides Sub DBUpdate1019_1020(ByRef output As Integer, DBType As DBConnectionType)
        'Add Columns 
        'TCONFIGNMODBUSMASTERREADADDR
        'TCONFIGNMODBUSMASTERWRITEADDR
        'TCONFIGNMODBUSSLAVEDKADDR
        'TCONFIGUDPCMIREAD
        'TCONFIGUDPCMIWRITE
        'TCONFIGOPCCLIENTREADADD
        'TCONFIGOPCCLIENTWRITEADD
        'TCONFIGSNMPREADADDR
        'TCONFIGSNMPWRITEADDR
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                Dim ColumnisconfigDefinition = $"{NumericDatatype} default 1"

                ' -9 covers the nine AddColumn calls; the UPDATE statements and the formula loop
                ' are not counted.
                output = -9
                output += _TableService.AddColumn(ModbusTables.MasterReadAddress.ToString, "FAKTOR", ColumnisconfigDefinition, DBConnectionType.Config)
                ' Every existing row starts at 1, which remains the value wherever the formula
                ' loop finds no TDATAKONFIG match.
                _QueryService.DoExecuteNonQuery($"UPDATE {ModbusTables.MasterReadAddress.ToString} SET FAKTOR=1", DBConnectionType.Config, Nothing)
                output += _TableService.AddColumn(ModbusTables.MasterWriteAddress.ToString, "FAKTOR", ColumnisconfigDefinition, DBConnectionType.Config)
                _QueryService.DoExecuteNonQuery($"UPDATE {ModbusTables.MasterWriteAddress.ToString} SET FAKTOR=1", DBConnectionType.Config, Nothing)
                output += _TableService.AddColumn(ModbusTables.SlaveDkAddress.ToString, "FAKTOR", ColumnisconfigDefinition, DBConnectionType.Config)
                _QueryService.DoExecuteNonQuery($"UPDATE {ModbusTables.SlaveDkAddress.ToString} SET FAKTOR=1", DBConnectionType.Config, Nothing)
                output += _TableService.AddColumn(CMITables.UDPRead.ToString, "FAKTOR", ColumnisconfigDefinition, DBConnectionType.Config)
                _QueryService.DoExecuteNonQuery($"UPDATE {CMITables.UDPRead.ToString} SET FAKTOR=1", DBConnectionType.Config, Nothing)
                output += _TableService.AddColumn(CMITables.UDPWrite.ToString, "FAKTOR", ColumnisconfigDefinition, DBConnectionType.Config)
                _QueryService.DoExecuteNonQuery($"UPDATE {CMITables.UDPWrite.ToString} SET FAKTOR=1", DBConnectionType.Config, Nothing)
                output += _TableService.AddColumn(OPCTables.ClientRead.ToString, "FAKTOR", ColumnisconfigDefinition, DBConnectionType.Config)
                _QueryService.DoExecuteNonQuery($"UPDATE {OPCTables.ClientRead.ToString} SET FAKTOR=1", DBConnectionType.Config, Nothing)
                output += _TableService.AddColumn(OPCTables.ClientWrite.ToString, "FAKTOR", ColumnisconfigDefinition, DBConnectionType.Config)
                _QueryService.DoExecuteNonQuery($"UPDATE {OPCTables.ClientWrite.ToString} SET FAKTOR=1", DBConnectionType.Config, Nothing)
                output += _TableService.AddColumn(SNMPTables.Read.ToString, "FAKTOR", ColumnisconfigDefinition, DBConnectionType.Config)
                _QueryService.DoExecuteNonQuery($"UPDATE {SNMPTables.Read.ToString} SET FAKTOR=1", DBConnectionType.Config, Nothing)
                output += _TableService.AddColumn(SNMPTables.Write.ToString, "FAKTOR", ColumnisconfigDefinition, DBConnectionType.Config)
                _QueryService.DoExecuteNonQuery($"UPDATE {SNMPTables.Write.ToString} SET FAKTOR=1", DBConnectionType.Config, Nothing)

                'Values to Factor Formula
                Dim formulaPowerOfMinusValueRead = "POWER(CAST(10 as " & NumericDatatype & "), ({0}*-1))"
                Dim formulaPowerOfPlusValueWrite = "POWER(CAST(10 as " & NumericDatatype & "), ({0}*1))"
                ' The Modbus tables match TDATAKONFIG through DK, the CMI, OPC and SNMP tables
                ' through REFSNAME.
                Dim updateList As New List(Of (TableName As String, ValueColumnName As String, FormulaFormat As String)) From {
                        (ModbusTables.MasterReadAddress.ToString, "DK", formulaPowerOfMinusValueRead),
                        (ModbusTables.MasterWriteAddress.ToString, "DK", formulaPowerOfPlusValueWrite),
                        (ModbusTables.SlaveDkAddress.ToString, "DK", formulaPowerOfMinusValueRead),
                        (CMITables.UDPRead.ToString, "REFSNAME", formulaPowerOfMinusValueRead),
                        (CMITables.UDPWrite.ToString, "REFSNAME", formulaPowerOfPlusValueWrite),
                        (OPCTables.ClientRead.ToString, "REFSNAME", formulaPowerOfMinusValueRead),
                        (OPCTables.ClientWrite.ToString, "REFSNAME", formulaPowerOfPlusValueWrite),
                        (SNMPTables.Read.ToString, "REFSNAME", formulaPowerOfMinusValueRead),
                        (SNMPTables.Write.ToString, "REFSNAME", formulaPowerOfPlusValueWrite)
                    }

                For Each item In updateList
                    ' The subquery is matched against the row being updated through its DK or
                    ' REFSNAME column. A row with no TDATAKONFIG entry of that SNAME gets NULL
                    ' from the subquery, so POWER yields NULL, which COALESCE turns back into
                    ' the 1 set above.
                    Dim subSelect = $"(SELECT DEZIMALEN FROM {DatakonfigTables.Config} WHERE SNAME={item.ValueColumnName})"
                    Dim formula = String.Format(item.FormulaFormat, subSelect)
                    ' Runs without a WHERE clause, so every row of the table is recomputed.
                    Dim query = $"UPDATE {item.TableName} SET FAKTOR=COALESCE(({formula}),1)"
                    _QueryService.DoExecuteNonQuery(query, DBConnectionType.Config, Nothing)
                Next
            Catch ex As Exception
                LogError(ex, True, False)
            End Try
        End If
    End Sub

    Protected Overrides Sub DBUpdate1020_1021(ByRef output As Integer, DBType As DBConnectionType)
        Try
            If Not DBType.HasFlag(DBConnectionType.Config) Then Exit Sub

            output = -1 'Anzahl Statements
            ' Adds the integer isconfig column to TDATAKONFIG; output -1 plus a result of 1 gives
            ' 0.
            output += _TableService.AddColumn("TDATAKONFIG", "isconfig", IntegerDatatype, DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Renames FAKTOR to FAKTORfix and back on each of the nine tables, passing the NUMERIC default
    ''' 1 definition each time, so the name ends unchanged. The second rename of a pair needs the
    ''' first to have produced FAKTORfix; an exception stops the step at that table and leaves later
    ''' tables untouched. Output gains 2 per table plus each rename's result, so with every result 1
    ''' the total is 36.
    ''' </summary>
    Protected Overrides Sub DBUpdate1021_1022(ByRef output As Integer, DBType As DBConnectionType)
        If Not DBType.HasFlag(DBConnectionType.Config) Then Exit Sub

        Try
            Dim columnDefinition = $"{NumericDatatype} default 1"

            'Anzahl Updates = 2
            output = 2 'Anzahl Statements
            output += _TableService.RenameColumn(ModbusTables.MasterReadAddress.ToString, "FAKTOR", "FAKTORfix", $"{columnDefinition}", DBConnectionType.Config)
            output += _TableService.RenameColumn(ModbusTables.MasterReadAddress.ToString, "FAKTORfix", "FAKTOR", $"{columnDefinition}", DBConnectionType.Config)

            output += 2
            output += _TableService.RenameColumn(ModbusTables.MasterWriteAddress.ToString, "FAKTOR", "FAKTORfix", $"{columnDefinition}", DBConnectionType.Config)
            output += _TableService.RenameColumn(ModbusTables.MasterWriteAddress.ToString, "FAKTORfix", "FAKTOR", $"{columnDefinition}", DBConnectionType.Config)

            output += 2
            output += _TableService.RenameColumn(ModbusTables.SlaveDkAddress.ToString, "FAKTOR", "FAKTORfix", $"{columnDefinition}", DBConnectionType.Config)
            output += _TableService.RenameColumn(ModbusTables.SlaveDkAddress.ToString, "FAKTORfix", "FAKTOR", $"{columnDefinition}", DBConnectionType.Config)

            output += 2
            output += _TableService.RenameColumn(CMITables.UDPRead.ToString, "FAKTOR", "FAKTORfix", $"{columnDefinition}", DBConnectionType.Config)
            output += _TableService.RenameColumn(CMITables.UDPRead.ToString, "FAKTORfix", "FAKTOR", $"{columnDefinition}", DBConnectionType.Config)

            output += 2
            output += _TableService.RenameColumn(CMITables.UDPWrite.ToString, "FAKTOR", "FAKTORfix", $"{columnDefinition}", DBConnectionType.Config)
            output += _TableService.RenameColumn(CMITables.UDPWrite.ToString, "FAKTORfix", "FAKTOR", $"{columnDefinition}", DBConnectionType.Config)

            output += 2
            output += _TableService.RenameColumn(OPCTables.ClientRead.ToString, "FAKTOR", "FAKTORfix", $"{columnDefinition}", DBConnectionType.Config)
            output += _TableService.RenameColumn(OPCTables.ClientRead.ToString, "FAKTORfix", "FAKTOR", $"{columnDefinition}", DBConnectionType.Config)

            output += 2
            output += _TableService.RenameColumn(OPCTables.ClientWrite.ToString, "FAKTOR", "FAKTORfix", $"{columnDefinition}", DBConnectionType.Config)
            output += _TableService.RenameColumn(OPCTables.ClientWrite.ToString, "FAKTORfix", "FAKTOR", $"{columnDefinition}", DBConnectionType.Config)

            output += 2
            output += _TableService.RenameColumn(SNMPTables.Read.ToString, "FAKTOR", "FAKTORfix", $"{columnDefinition}", DBConnectionType.Config)
            output += _TableService.RenameColumn(SNMPTables.Read.ToString, "FAKTORfix", "FAKTOR", $"{columnDefinition}", DBConnectionType.Config)

            output += 2
            output += _TableService.RenameColumn(SNMPTables.Write.ToString, "FAKTOR", "FAKTORfix", $"{columnDefinition}", DBConnectionType.Config)
            output += _TableService.RenameColumn(SNMPTables.Write.ToString, "FAKTORfix", "FAKTOR", $"{columnDefinition}", DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    Protected Overrides Sub DBUpdate1022_1023(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = -1
                ' Adds a text BBMD column to the BACnet transport table.
                output += _TableService.AddColumn(BACNetTables.Transport.ToString, "BBMD", TextDatatype, DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False)
            End Try
        End If
    End Sub

    Protected Overrides Sub DBUpdate1023_1024(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = -3
                ' The broker table defaults port to 1883 and tls to 0. The read and write tables
                ' link refsname and dk to a topic, and none of the three has a primary key.
                output += _TableService.CreateTable("TConfigMQTTBroker", $"sname {TextDatatype},bez {TextDatatype},ip {TextDatatype},port {IntegerDatatype} default 1883,username {TextDatatype},pass {TextDatatype},tls {IntegerDatatype} default 0", DBConnectionType.Config)
                output += _TableService.CreateTable("TConfigMQTTRead", $"refsname {TextDatatype},dk {TextDatatype},Topic {TextDatatype}", DBConnectionType.Config)
                output += _TableService.CreateTable("TConfigMQTTWrite", $"refsname {TextDatatype},dk {TextDatatype},Topic {TextDatatype}", DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False)
            End Try
        End If
    End Sub

    Protected Overrides Sub DBUpdate1024_1025(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = -1
                ' API keys get an autoincrement id, a unique non-NULL name, a validity window, an
                ' access integer and isactive defaulting to 0.
                output += _TableService.CreateTable(ApiKeyTables.ApiKeys.ToString, $"id {AutoIncText}, name {TextDatatype} not null unique,description {TextDatatype}, validfrom {DateTimeDatatype}, validto {DateTimeDatatype}, isactive {IntegerDatatype} default 0, apikey {TextDatatype}, access {IntegerDatatype}", DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False)
            End Try
        End If
    End Sub
    Protected Overrides Sub DBUpdate1025_1026(ByRef output As Integer, DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                'Anzahl Updates = 1
                output = -1 'Anzahl Statements
                'ADD Websocket Security Setting
                output += _XnsystemService.schreibeXNSystem(New clsXNSystem With {.BEZ = "router_connection_is_secure", .WERTTEXT = "1"}, DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False)
            End Try
        End If
    End Sub

#End Region

End Class
