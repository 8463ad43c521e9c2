' Runs Firebird schema changes and batched value writes: it checks whether tables exist, creates
' tables, generators, triggers and procedures, renames a column, writes data-configuration values,
' and performs schema upgrade steps. Write requests for the config and history stores become one
' parameterized statement each (DBStackStatementAufbereitet) and are then passed to
' BuildExecuteBlocksAndExecute. That method packs them into Firebird EXECUTE BLOCK commands,
' limited by text length and statement count. Parameter names carry a running counter, so
' statements merged into one block never share a name. Connections are opened through
' GetNewFBConnection and handed back through ReleaseFBObjects or ReleaseFBObject.
Imports System.Text
Imports FirebirdSql.Data.FirebirdClient
Imports SiMon_Classes
Imports GarroDor.DB
Imports GarroDor.SIMON
Imports System.Data.Common
Imports SiMon_Classes.clsDataKonfig
Imports DataKonfigTyp = SiMon_Classes.clsDataKonfig.DataKonfigTyp

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

#Region "Utility"

    ''' <summary>
    ''' Prüft ob eine Tabelle in der Firebird Datenbank vorhanden ist
    ''' </summary>
    Public Function TableExists(tabelle_name As String, conntype As DBConnectionType) As Boolean

        Dim dr As FbDataReader = Nothing
        Dim cmdQueryIfTableExists As New FbCommand
        ' Firebird keeps table names in RDB$RELATIONS and stores unquoted names in upper case,
        ' which is why the parameter is upper-cased below. A table created with a quoted
        ' mixed-case name is therefore not found.
        Dim SQLQuery As String = "SELECT COUNT(*) FROM RDB$RELATIONS WHERE RDB$RELATION_NAME = @tabelle_name"

        Try

            cmdQueryIfTableExists.CommandText = SQLQuery
            cmdQueryIfTableExists.Parameters.AddWithValue("@tabelle_name", tabelle_name.ToUpper)

            ' Each check opens its own connection of the given type, separate from any command the
            ' caller already holds.
            cmdQueryIfTableExists.Connection = GetNewFBConnection(conntype, True, "")

            Dim howmany As Integer = Convert.ToInt32(cmdQueryIfTableExists.ExecuteScalar())

            ' True only for a count of exactly 1. Any error is logged and reported as False, so
            ' callers cannot tell a missing table from a failed query.
            Return howmany = 1
        Catch ex As Exception
            LogError(ex, True, True)
            Return False 'Fehler bei exec, deshb. return false
        Finally
            ReleaseFBObjects(cmdQueryIfTableExists.Connection, cmdQueryIfTableExists, dr)
        End Try

    End Function

#End Region

#Region "DDL"

    ''' <summary>
    ''' Erzeugt eine neue Tabelle in der Firebird Datenbank
    ''' </summary>
    ''' <param name="tableName">Der Name der neuen Tabelle</param>
    ''' <param name="data">Die Spaltennamen der neuen Tabelle, jeweils mit Datentyp und allen Zusätzen die nötig sind</param>
    ''' <returns>0 -> Tabelle erzeugt
    ''' <para>&lt; 0 Fehler bei der Erzeugung</para></returns>
    Public Function CreateTable(tableName As String, data As String, Optional autoincrementField As String = "", Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        ' Delegates with a fresh command that has no connection, so the other overload opens one
        ' of type ConnType.
        Dim cmd As New FbCommand
        Return CreateTable(cmd, tableName, data, autoincrementField, ConnType)
    End Function

    ''' <summary>
    ''' Erzeugt eine neue Tabelle in der Firebird Datenbank
    ''' </summary>
    ''' <param name="cmd">Externes Command Objekt, kann für für viele Statements verwendet werden, muss allerdings erzeugt werden</param>
    ''' <param name="tableName">Der Name der neuen Tabelle</param>
    ''' <param name="data">Die Spaltennamen der neuen Tabelle, jeweils mit Datentyp und allen Zusätzen die nötig sind</param>
    ''' <returns>0 -> Tabelle erzeugt
    ''' <para>&lt; 0 Fehler bei der Erzeugung</para></returns>
    Public Function CreateTable(ByRef cmd As FbCommand, tableName As String, data As String, Optional autoincrementField As String = "", Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Try

            ' A connection the caller supplied is kept; only a command without one gets a new
            ' connection.
            If IsNothing(cmd.Connection) Then cmd.Connection = GetNewFBConnection(ConnType, True, "")

            ' Any existing table of that name is dropped first, so its data is lost. A failed drop
            ' is only logged inside DropTableIfExists, and creation is still attempted.
            DropTableIfExists(cmd, tableName, ConnType)

            ' tableName and data are inserted into the SQL text as given, so data must be a full
            ' column list such as "ID integer, NAME varchar(50)".
            cmd.CommandText = $"CREATE TABLE {tableName} ({data})"
            cmd.ExecuteNonQuery()

            ' Generator and trigger errors are logged inside erzeugeAutoincrement and do not
            ' change the result.
            If Not autoincrementField = "" Then
                erzeugeAutoincrement(autoincrementField, tableName, cmd)
            End If

            ' Success yields 1 and any exception yields -1.
            Return 1
        Catch ex As Exception
            LogError(ex, True, True)

            Return -1
        Finally
            ' The connection goes to ReleaseFBObjects whether it was opened here or set by the
            ' caller; the command itself is not passed.
            ReleaseFBObjects(cmd.Connection, Nothing, Nothing)
        End Try
    End Function

    Private Sub DropTableIfExists(ByRef cmd As FbCommand, tableName As String, Optional connectionType As DBConnectionType = DBConnectionType.Config)
        Try
            ' TableExists uses its own connection rather than cmd's, so the check and the drop run
            ' on separate connections.
            If Not TableExists(tableName, connectionType) Then
                Trace.TraceInformation($"Tried to drop table '{tableName}', but table doesnt exist")
                Exit Sub
            End If
            cmd.CommandText = $"DROP TABLE {tableName}"
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' Errors are logged and swallowed, so the caller always continues.
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike DropTableIfExists, this does no existence check; dropping a missing table raises an
    ''' error that is logged and swallowed.
    ''' </summary>
    Private Sub DropTable(ByRef cmd As FbCommand, tableName As String)
        Try
            cmd.CommandText = $"DROP TABLE {tableName}"
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' For table T and column ID this creates generator gen_T_ID, sets it to 0 and adds trigger
    ''' trg_T. The first insert that leaves ID null or 0 then gets 1, and the next gets 2. The
    ''' trigger name depends only on the table, so each table can carry only one such trigger.
    ''' </summary>
    Private Sub erzeugeAutoincrement(colName As String, tableName As String, ByRef cmd As FbCommand)

        cmd.CommandText = "CREATE GENERATOR gen_" & tableName & "_" & colName & ";"
        ' Each statement has its own Try, so a failure such as an already existing generator is
        ' logged and the remaining statements still run.
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, True)
        End Try

        cmd.CommandText = "Set GENERATOR gen_" & tableName & "_" & colName & " To 0;"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, True)
        End Try

        ' Inserts that supply a non-zero value keep it, and the generator is not advanced for
        ' them.
        cmd.CommandText = "CREATE TRIGGER trg_" & tableName & " For " & tableName & " active before insert position 0 As begin If ((New." & colName & " Is null) Or (New." & colName & " = 0)) Then begin New." & colName & " = gen_id( gen_" & tableName & "_" & colName & ", 1 );End End"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, True)
        End Try

    End Sub

    ''' <summary>
    ''' Erzeugt eine neue Procedure
    ''' </summary>
    Public Sub CreateProcedure(ByRef cmd As FbCommand, name As String, CommandText As String,
                      Params As String, Optional Variables As String = "")
        Try

            ' The old procedure is dropped first; when it does not exist yet, the drop fails and
            ' that error is only logged.
            Try

                cmd.CommandText = $"DROP PROCEDURE {name}"
                cmd.ExecuteNonQuery()

            Catch ex As Exception
                LogError(ex, True, False)
            End Try

            Dim BeginEnd As String = "BEGIN"
            ' Variables is inserted verbatim after "declare": for example, "v integer;" gives
            ' "declare v integer; BEGIN".
            If Not Variables = "" Then BeginEnd = "declare " & Variables & " BEGIN"

            ' No connection is assigned here, so cmd must already carry one, and the caller keeps
            ' ownership of it.
            cmd.CommandText = $"Create PROCEDURE {name} ({Params}) As {BeginEnd} " &
                              $"{CommandText}" &
                              " END"
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, True)

        End Try
    End Sub

    ''' <summary>
    ''' Benennt eine Spalte um
    ''' </summary>
    Public Overrides Function RenameColumn(tableName As String, oldColumnName As String, newColumnName As String, columnSettings As String, connectionType As DBConnectionType) As Integer
        Dim cmd As New FbCommand

        ' newColumnName is unquoted and therefore stored in upper case, while oldColumnName is
        ' double-quoted and must match the stored name's case exactly.
        Dim SQLCommand1 As String = $"ALTER TABLE {tableName} ADD {newColumnName} {columnSettings}"
        Dim SQLCommand2 As String = $"UPDATE {tableName} SET {newColumnName} = ""{oldColumnName}"""
        Dim SQLCommand3 As String = $"ALTER TABLE {tableName} DROP ""{oldColumnName}"""

        Dim retval As Integer = 0
        Try

            ' No transaction is set on cmd, so the three statements run one after another. If the
            ' copy or the drop fails, the added column stays in place next to the old one.
            cmd.Connection = GetNewFBConnection(connectionType, True, "")
            cmd.CommandText = SQLCommand1
            cmd.ExecuteNonQuery()
            cmd.CommandText = SQLCommand2
            cmd.ExecuteNonQuery()
            cmd.CommandText = SQLCommand3
            cmd.ExecuteNonQuery()

            ' Success is reported as -1 and failure as -99, unlike CreateTable's 1 and -1.
            retval = -1

        Catch ex As Exception
            LogError(ex, True, True)

            retval = -99 'Fehler bei Exec
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
        Return retval
    End Function

#End Region

#Region "Write / insert / update"

    Public Overrides Function ExecuteDBStackItem(myItem As DbDkWriteArgs, connConfig As System.Data.IDbConnection, connHistory As IDbConnection, ByRef GenerateExOutput As Boolean) As Integer
        ' Single items skip block batching and go straight to DbDkWrite with both connections.
        Return DbDkWrite(myItem, connConfig, connHistory, GenerateExOutput)
    End Function

    Public Overrides Function ExecuteDBStackHistoryBlock(myItems As IEnumerable(Of DbDkWriteArgs), connHistory As IDbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Try
            'HISTORY
            Dim vorbereiteteStatements As New List(Of DBStackStatementAufbereitet)
            Dim counter As Long = 0
            For Each currentItem As DbDkWriteArgs In myItems
                ' _nix and _XAML items produce no history row, and the counter is not advanced for
                ' them.
                If currentItem.MyDK.valuetyp = DataKonfigTyp._nix Then
                    Continue For
                End If
                If currentItem.MyDK.valuetyp = DataKonfigTyp._XAML Then
                    Continue For
                End If

                ' The counter keeps every parameter name unique across the batch, because all
                ' statements may end up in one EXECUTE BLOCK sharing one parameter list; for
                ' example, the third kept item uses I2, V2 and D2. The history table is chosen by
                ' value type. Non-revision-safe writes use UPDATE OR INSERT matching REFID and
                ' DATUM, so a second value for the same timestamp replaces the first.
                Dim VArg As String = $"V{counter}"
                Dim DArg = $"D{counter}"
                Dim IArg = $"I{counter}"

                ' Revision-safe writes take this branch, so an existing row with
                ' the same REFID and DATUM is left unchanged.
                If currentItem.myType = DbDkWriteType.revisionsave OrElse currentItem.myType = DbDkWriteType.revisionsaveWOL Then
                    'statements for insert
                    vorbereiteteStatements.Add(New DBStackStatementAufbereitet(currentItem,
                                                    $"IF (NOT EXISTS (SELECT FIRST 1 * FROM {TableNames.GetHistoryDBNameByType(currentItem.MyDK.valuetyp)} WHERE REFID=:{IArg} AND DATUM=:{DArg})) THEN{Environment.NewLine}" &
                                                    $"INSERT INTO {TableNames.GetHistoryDBNameByType(currentItem.MyDK.valuetyp)} (REFID, WERT, DATUM) VALUES (:{IArg}, :{VArg}, :{DArg});",
                                                    New List(Of (String, Object, String)) From {(IArg, currentItem.MyDK.ID, "Integer"),
                                                        (VArg, currentItem.Wert, GetDKKonfigTableValueType(currentItem.MyDK.valuetyp)),
                                                        (DArg, currentItem.Datum, "TIMESTAMP")}))
                Else
                    'statements for update and insert
                    vorbereiteteStatements.Add(New DBStackStatementAufbereitet(currentItem,
                                                    $"UPDATE OR INSERT INTO {TableNames.GetHistoryDBNameByType(currentItem.MyDK.valuetyp)} (REFID, WERT, DATUM) VALUES (:{IArg}, :{VArg}, :{DArg}) MATCHING (REFID, DATUM);",
                                                    New List(Of (String, Object, String)) From {(IArg, currentItem.MyDK.ID, "Integer"),
                                                        (VArg, currentItem.Wert, GetDKKonfigTableValueType(currentItem.MyDK.valuetyp)),
                                                        (DArg, currentItem.Datum, "TIMESTAMP")}))
                End If
                counter += 1
            Next
            ' An empty or fully skipped input reaches BuildExecuteBlocksAndExecute as an empty
            ' list, which returns 1 without touching the database.
            Return BuildExecuteBlocksAndExecute(connHistory, vorbereiteteStatements, GenerateExOutput)
        Catch ex As Exception
            ' Errors are logged only when GenerateExOutput is set; -1 is returned either way.
            If GenerateExOutput Then LogError(ex, True, False)
            Return -1
        End Try
    End Function


    Public Overrides Function ExecuteDBStackConfigBlock(myItems As IEnumerable(Of DbDkWriteArgs), connConfig As IDbConnection, ByRef GenerateExOutput As Boolean) As Integer

        Try
            'CONFIG
            Dim groupedAttributes = myItems.GroupBy(Function(x) x.MyDK.valuetyp)

            ' Grouping by value type places items of one type next to each other in the statement
            ' list, and order within a group follows the input.
            Dim vorbereiteteStatements As New List(Of DBStackStatementAufbereitet)
            Dim counter As Long = 0
            For Each currentItemGroup In groupedAttributes
                ' _nix items are skipped; unlike the history path, _XAML items are written here.
                If currentItemGroup.Key = DataKonfigTyp._nix Then
                    Continue For
                End If
                If Not currentItemGroup.Any Then
                    Continue For
                End If
                For Each mydKWAItem As DbDkWriteArgs In currentItemGroup
                    Dim SNAMEArg = $"N{counter}"
                    Dim VArgI As String = $"V{counter}"
                    Dim DArgI As String = $"D{counter}"

                    ' XAML values live in TDATAKONFIGBLOB, so they need two updates keyed by the
                    ' same N parameter, while the timestamp still goes to TDATAKONFIG.
                    If mydKWAItem.MyDK.valuetyp = DataKonfigTyp._XAML Then

                        vorbereiteteStatements.Add(New DBStackStatementAufbereitet(mydKWAItem,
                                                        $"UPDATE TDATAKONFIGBLOB SET LASTVALUE=:{VArgI} WHERE SNAME=:{SNAMEArg};" & Environment.NewLine &
                                                        $"UPDATE TDATAKONFIG SET LASTVALUEUPDATE=:{DArgI} WHERE SNAME=:{SNAMEArg};",
                                                        New List(Of (String, Object, String)) From {(SNAMEArg, mydKWAItem.MyDK.sName, _Varchar255Function),
                                                            (VArgI, mydKWAItem.Wert, GetDKKonfigTableValueType(DataKonfigTyp._XAML)),
                                                            (DArgI, mydKWAItem.Datum, "TIMESTAMP")}))
                    Else

                        ' Other types update the TDATAKONFIG column that GetDKDBFieldNameByType
                        ' picks for the value type, plus LASTVALUEUPDATE. These are plain UPDATEs,
                        ' so an SNAME without a row changes nothing and raises no error.
                        vorbereiteteStatements.Add(New DBStackStatementAufbereitet(mydKWAItem,
                                                        $"UPDATE TDATAKONFIG SET {MyBase.GetDKDBFieldNameByType(mydKWAItem.MyDK.valuetyp)}=:{VArgI},LASTVALUEUPDATE=:{DArgI} WHERE SNAME=:{SNAMEArg};",
                                                        New List(Of (String, Object, String)) From {(SNAMEArg, mydKWAItem.MyDK.sName, _Varchar255Function),
                                                            (VArgI, mydKWAItem.Wert, GetDKKonfigTableValueType(mydKWAItem.MyDK.valuetyp)),
                                                            (DArgI, mydKWAItem.Datum, "TIMESTAMP")}))
                    End If
                    ' Numbering runs across groups, so the N, V and D names stay unique within the
                    ' batch.
                    counter += 1
                Next
            Next

            Return BuildExecuteBlocksAndExecute(connConfig, vorbereiteteStatements, GenerateExOutput)
        Catch ex As Exception
            If GenerateExOutput Then LogError(ex, True, False)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Consumes aufbereiteteItems from the front, so after a successful run the caller's list is
    ''' empty. Statements are packed into EXECUTE BLOCK commands that are sent whenever the next
    ''' item would reach the length or count limit.
    ''' </summary>
    Private Function BuildExecuteBlocksAndExecute(myconnection As IDbConnection, aufbereiteteItems As List(Of DBStackStatementAufbereitet), ByRef GenerateExOutput As Boolean) As Integer
        Dim cmd As New FbCommand


        Try

            Dim executeBlock As New StringBuilder
            executeBlock.AppendLine("EXECUTE BLOCK")
            Dim executeBlockParams As New StringBuilder
            Dim executeStatements As New StringBuilder

            ' The fixed text of AS, BEGIN and END (2 + 5 + 3 = 10) plus 5 for line breaks gives an
            ' overhead of 15 characters. It is counted before the footer is actually appended.
            Dim executeBlockOverheadDatalength As New Long
            executeBlockOverheadDatalength += "AS".Length                       'As
            executeBlockOverheadDatalength += "BEGIN".Length                    'Begin
            executeBlockOverheadDatalength += "END".Length                      'End
            executeBlockOverheadDatalength += 5 'AS" & vbNewLine & "BEGIN() & vbNewLine & "END  => 
            Dim statementCounter As Integer = 0
            ' Sums the data lengths of the pending items, so large parameter values count toward
            ' the limit along with the SQL text.
            Dim executeDataLength As New Long
            Dim tlength As Long = 0
            Dim tl As Long = 0
            Dim tlengthWithItem As Long = 0

            ' The caller's connection is used as is; only the command is released at the end.
            cmd.Connection = myconnection

            While aufbereiteteItems.Any
                Dim currentItem As DBStackStatementAufbereitet = aufbereiteteItems(0)
                aufbereiteteItems.RemoveAt(0)

                tlength = executeBlock.Length + executeBlockParams.Length + executeStatements.Length + executeBlockOverheadDatalength + executeDataLength
                tl = currentItem.GetFullLength
                tlengthWithItem = tlength + tl

                ' A block is sent only if it holds at least one statement and either adding this
                ' item would reach ExecuteBlockMaxLength or statementCounter has reached
                ' ExecuteBlockGroupCount. With a group count of 50, for example, the 51st item
                ' first flushes items 1 to 50 and then starts the next block. Because of the
                ' single-statement guard, one oversized item is still sent on its own.
                If statementCounter > 0 AndAlso (ExecuteBlockMaxLength <= (executeBlock.Length + executeBlockParams.Length + executeStatements.Length + executeBlockOverheadDatalength + executeDataLength + currentItem.GetFullLength) OrElse Not (ExecuteBlockGroupCount > statementCounter)) Then
                    'ausführen

                    executeBlock.AppendLine(
                        executeBlockParams.Remove(executeBlockParams.Length - 1, 1).Insert(0, "(").Append(")").ToString)
                    ' The trailing comma of the parameter list was removed and the list wrapped in
                    ' parentheses ("x,y," becomes "(x,y)") before this AS BEGIN … End body.
                    executeBlock.AppendLine("AS")
                    executeBlock.AppendLine("BEGIN")
                    executeBlock.AppendLine(executeStatements.ToString)
                    executeBlock.AppendLine("End")

                    cmd.CommandText = executeBlock.ToString
                    ' Each block runs as its own command, so blocks already sent are not undone
                    ' here if a later block fails.
                    cmd.ExecuteNonQuery()

                    cmd.CommandText = ""
                    ' Parameters are cleared together with the text, so the next block binds only
                    ' the parameters of its own items.
                    cmd.Parameters.Clear()

                    executeBlock.Clear()
                    executeBlock.AppendLine("EXECUTE BLOCK")
                    executeBlockParams.Clear()
                    executeStatements.Clear()

                    LogInfo($"statments executet: {statementCounter} | calculated length: {tlength}", True, False)

                    statementCounter = 0
                    executeDataLength = 0
                End If

                ' The current item is added after any flush, so it always opens or extends the
                ' pending block.
                statementCounter += 1
                executeBlockParams.Append($"{currentItem.getParamsString},")
                executeStatements.AppendLine(currentItem.statement)
                ' Parameters are bound by name and value only; the type text in each tuple's third
                ' field is not passed to the command here.
                currentItem.params.ForEach(Sub(p) cmd.Parameters.AddWithValue(p.Item1, p.Item2))

                executeDataLength += currentItem.data.GetDataLength
            End While

            ' Nothing left to write (an empty list, or only skipped types): no block is sent.
            If statementCounter = 0 Then Return 1
            ' The last, partly filled block is sent here with the same footer as in the loop.
            executeBlock.AppendLine(executeBlockParams.Remove(executeBlockParams.Length - 1, 1).Insert(0, "(").Append(")").ToString)
            executeBlock.AppendLine("AS")
            executeBlock.AppendLine("BEGIN")
            executeBlock.AppendLine(executeStatements.ToString)
            executeBlock.AppendLine("End")

            cmd.CommandText = executeBlock.ToString
            LogInfo($"statments executet: {statementCounter} | calculated length: {tlength}", True, False)
            cmd.ExecuteNonQuery()

            Return 1
        Catch ex As Exception
            If GenerateExOutput Then LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObject(cmd)
        End Try

    End Function

#End Region

#Region "DB update"

    ''' <summary>
    ''' output starts at the number of statements below (2), and each DoExecuteNonQuery result is
    ''' added to it. Without the Config flag in DBType, output is left as passed in.
    ''' </summary>
    Protected Overrides Sub DBUpdate100_101(ByRef output As Integer, DBType As DBConnectionType)

        Try

            If DBType.HasFlag(DBConnectionType.Config) Then

                output = 2

                ' If a call throws, the remaining statement is skipped, the error is only logged,
                ' and output keeps what was added so far.
                output += DoExecuteNonQuery("ALTER TABLE TBILDER DROP hoehe", DBConnectionType.Config, Nothing)
                output += DoExecuteNonQuery("ALTER TABLE TBILDER DROP breite", DBConnectionType.Config, Nothing)

            End If

        Catch ex As Exception
            LogError(ex, True, False)
        End Try

    End Sub

    Protected Overrides Sub DBUpdate101_102(ByRef output As Integer, DBType As DBConnectionType)

        Try

            If DBType.HasFlag(DBConnectionType.Config) Then

                output = 4
                ' Adds minversion and maxversion to both API tables; output starts at 4, the
                ' statement count.
                output += DoExecuteNonQuery("ALTER TABLE TConfigApiClass ADD minversion int", DBConnectionType.Config, Nothing)
                output += DoExecuteNonQuery("ALTER TABLE TConfigApiClass ADD maxversion int", DBConnectionType.Config, Nothing)
                output += DoExecuteNonQuery("ALTER TABLE TConfigApiMethod ADD minversion int", DBConnectionType.Config, Nothing)
                output += DoExecuteNonQuery("ALTER TABLE TConfigApiMethod ADD maxversion int", DBConnectionType.Config, Nothing)

            End If

        Catch ex As Exception
            LogError(ex, True, False)
        End Try

    End Sub

    Protected Overrides Sub DBUpdate102_103(ByRef output As Integer, DBType As DBConnectionType)

        Try

            If DBType.HasFlag(DBConnectionType.Config) Then

                output = 2
                ' Only TConfigApiClass loses the columns again; TConfigApiMethod keeps the
                ' minversion and maxversion added in the 101-to-102 step.
                output += DoExecuteNonQuery("ALTER TABLE TConfigApiClass DROP minversion", DBConnectionType.Config, Nothing)
                output += DoExecuteNonQuery("ALTER TABLE TConfigApiClass DROP maxversion", DBConnectionType.Config, Nothing)

            End If

        Catch ex As Exception
            LogError(ex, True, False)
        End Try

    End Sub

    Protected Overrides Sub DBUpdate103_104(ByRef output As Integer, DBType As DBConnectionType)

        Try

            If DBType.HasFlag(DBConnectionType.Config) Then

                output = 1
                ' A plain CREATE TABLE through DoExecuteNonQuery rather than CreateTable, so no
                ' existing table is dropped first. BACnetType defaults to 0 for rows that omit it.
                output += DoExecuteNonQuery($"CREATE TABLE TConfigBACnetServerProp (REFDK {_Varchar255Function}, BACnetKey {_Varchar255Function}, BACnetType integer default 0)", DBConnectionType.Config, Nothing)

            End If

        Catch ex As Exception
            LogError(ex, True, False)
        End Try

    End Sub

#End Region

End Class
