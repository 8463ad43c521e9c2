' Part of a SQL Server data layer that changes schema (tables, columns, stored procedures, staged
' upgrade steps) and writes queued value updates in batches. Most schema helpers open their own
' connection with GetNewSqlConnection, run a SqlCommand, log failures with LogError and hand the
' connection back through ReleaseSQLObjects in a Finally block. The queued writes go in two
' stages. ExecuteDBStackHistoryBlock and ExecuteDBStackConfigBlock turn each item into a
' parameterised statement with numbered parameter names. BuildExecuteBlocksAndExecute then packs
' those statements into BEGIN … End batches under length, statement and parameter limits and runs
' each batch.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text
Imports SiMon_Classes

Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase

    ''' <summary>
    ''' Upper bound, in characters, on the estimated size of one batch that
    ''' BuildExecuteBlocksAndExecute sends, counting statement text plus the data length of its
    ''' values.
    ''' </summary>
    Private Const ExecuteBlockMaxLength As Long = 200000
    ''' <summary>
    ''' SQL Server accepts at most 2100 parameters per request, so a batch is closed before its
    ''' parameter count would reach this number.
    ''' </summary>
    Private Const ExecuteBlockMaxParams As Long = 2100

    ''' <summary>
    ''' Counts INFORMATION_SCHEMA.TABLES rows that match the upper-cased name, on a connection of
    ''' its own. The result is True only when the count is exactly 1: a name found in two schemas
    ''' gives 2 and thus False. Any error is logged and also gives False.
    ''' </summary>
    Private Function TableExists(tabelle_name As String, conntype As DBConnectionType) As Boolean
        Dim sqlreader As SqlDataReader = Nothing
        Dim cmd As New SqlCommand
        Dim sql As String = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @TableName"
        cmd.Parameters.AddWithValue("@TableName", tabelle_name.ToUpper)

        Try
            cmd.CommandText = sql
            cmd.Connection = GetNewSqlConnection(conntype, True, "")
            Dim exists As Object = cmd.ExecuteScalar()
            ' ExecuteScalar returns the count as an Object, and this comparison with 1 is
            ' evaluated late-bound.
            Return (exists = 1)
        Catch ex As Exception
            LogError(ex, True, True)
            Return False
        Finally
            ' sqlreader is never assigned and stays Nothing. It is passed so the shared release
            ' routine receives its usual three arguments.
            ReleaseSQLObjects(cmd.Connection, cmd, sqlreader)
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that supplies a fresh command with no connection, so the main overload
    ''' opens one of type ConnType.
    ''' </summary>
    Public Function CreateTable(tableName As String, data As String, Optional ConnType As DBConnectionType = 1) As Integer
        Return CreateTable(New SqlCommand(), tableName, data, ConnType)

    End Function
    ''' <summary>
    ''' Replaces a table. Any existing table of that name is dropped first, then CREATE TABLE runs
    ''' with data as the raw column definition list. Returns 1 on success or -1 after logging an
    ''' error. The connection goes to ReleaseSQLObjects on every exit, whether this method opened it
    ''' or the caller set it on cmd.
    ''' </summary>
    Public Function CreateTable(ByRef cmd As SqlCommand, tableName As String, data As String, Optional ConnType As DBConnectionType = 1) As Integer
        Try
            ' A connection already set on cmd is reused. Only a command without one gets a new
            ' connection.
            If IsNothing(cmd.Connection) Then cmd.Connection = GetNewSqlConnection(ConnType, True, "")
            ' Tabelle erstellen
            DropTableIfExists(cmd, tableName, ConnType)
            cmd.CommandText = String.Format("CREATE TABLE {0} ({1})",
                                            tableName,
                                            data)
            cmd.ExecuteNonQuery()
            Return 1
        Catch ex As Exception
            LogError(ex, True, True)
            Return -1
        Finally
            ReleaseSQLObjects(cmd.Connection, Nothing, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Unconditional drop on the caller's command. An error, such as a missing table, is logged and
    ''' swallowed, so the caller continues either way.
    ''' </summary>
    Private Sub DropTable(ByRef cmd As SqlCommand, tableName As String)
        Try
            cmd.CommandText = String.Format("DROP TABLE {0}",
                                            tableName)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub
    ''' <summary>
    ''' The existence check runs through TableExists on a separate connection of connectionType,
    ''' while the DROP runs on cmd's connection. Both must point at the same database for the check
    ''' to apply. A missing table is only traced, not treated as an error.
    ''' </summary>
    Private Sub DropTableIfExists(ByRef cmd As SqlCommand, tableName As String, Optional connectionType As SiMon_Classes.DBConnectionType = DBConnectionType.Config)
        Try
            If Not TableExists(tableName, connectionType) Then
                Trace.TraceInformation(String.Format("Tried to drop table '{0}', but table doesnt exist",
                                                tableName))
                Return
            End If

            cmd.CommandText = String.Format("DROP TABLE {0}",
                                            tableName)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub
    Public Sub CreateProcedure(ByRef cmd As SqlCommand, name As String, CommandText As String, Params As String, Optional Variables As String = "")
        Try

            Try
                cmd.CommandText = String.Format("DROP PROCEDURE {0}",
                                                name)
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                LogError(ex, True, False)
            End Try

            Dim begin As String = "BEGIN"
            ' With Variables "@x int" the body starts "As declare @x int BEGIN", so the
            ' declarations come before the BEGIN … END block.
            If Not Variables = "" Then begin = "declare " & Variables & " BEGIN"

            cmd.CommandText = String.Format("Create PROCEDURE {0} ({1}) As {2} ",
                                            name,
                                            Params,
                                            begin) &
                              String.Format("{0}",
                                            CommandText) &
                              " END"

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, True)
        End Try

    End Sub
    ''' <summary>
    ''' SQL Server refuses to drop a column that still has a default constraint. The batch therefore
    ''' first looks up that constraint's name in sys.default_constraints, drops it through dynamic
    ''' SQL, and only then drops the column. The names are parameters in the lookups but are placed
    ''' into the ALTER TABLE text directly. The method returns ExecuteNonQuery's count, which
    ''' ADO.NET reports as -1 when no rows change, as with DDL alone, or -999 after a logged error.
    ''' </summary>
    Public Function DropColumn(tablename As String, columnname As String, Optional ConnType As DBConnectionType = 1) As Integer
        Dim sqlreader As SqlDataReader = Nothing
        Dim cmd As New SqlCommand
        Dim sql As String = "-- first define variables" & Environment.NewLine &
                            "declare @default sysname, @sql nvarchar(max)" & Environment.NewLine &
                            "-- get name of default constraint" & Environment.NewLine &
                            "select @default = name " & Environment.NewLine &
                            "from sys.default_constraints " & Environment.NewLine &
                            "where parent_object_id = object_id(@TableName)" & Environment.NewLine &
                            "AND type = 'D'" & Environment.NewLine &
                            "AND parent_column_id = (" & Environment.NewLine &
                            "select column_id " & Environment.NewLine &
                            "from sys.columns " & Environment.NewLine &
                            "where object_id = object_id(@TableName)" & Environment.NewLine &
                            "and name = @ColumnName" & Environment.NewLine &
                            ")" & Environment.NewLine &
                            "-- create alter table command as string and run it" & Environment.NewLine &
                            String.Format("set @sql = N'alter table {0} drop constraint ' + @default",
                                          tablename) & Environment.NewLine &
                            "exec sp_executesql @sql" & Environment.NewLine &
                            "-- now we can finally drop column" & Environment.NewLine &
                            String.Format("ALTER TABLE [{0}]",
                                          tablename) & Environment.NewLine &
                            String.Format("DROP COLUMN {0} ",
                                          columnname)
        ' A Nothing name is sent as an empty string, so the parameter always has a value.
        cmd.Parameters.AddWithValue("@TableName", If(tablename, ""))
        cmd.Parameters.AddWithValue("@ColumnName", If(columnname, ""))

        Try
            cmd.CommandText = sql
            cmd.Connection = GetNewSqlConnection(ConnType, True, "")
            Return cmd.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex, True, True)
            Return -999
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, sqlreader)
        End Try
    End Function
    ''' <summary>
    ''' Renaming works as add, copy, drop: the new column is created with columnSettings, filled
    ''' from the old one, and then the old column is removed through DropColumn, whose result
    ''' becomes the return value. Any exception in the first two steps returns -99.
    ''' </summary>
    Public Overrides Function RenameColumn(tableName As String, oldColumnName As String, newColumnName As String, columnSettings As String, connectionType As SiMon_Classes.DBConnectionType) As Integer
        Dim cmd As New SqlCommand
        Dim sql As String = String.Format("ALTER TABLE {0} ADD {1} {2}",
                                          tableName,
                                          newColumnName,
                                          columnSettings)
        ' The old name sits in double quotes, which SQL Server reads as a quoted identifier under
        ' its default QUOTED_IDENTIFIER setting, so each row copies the old column's value.
        Dim sql2 As String = String.Format("UPDATE {0} SET {1} = ""{2}""",
                                           tableName,
                                           newColumnName,
                                           oldColumnName)
        Dim output As Integer = 0

        Try
            cmd.Connection = GetNewSqlConnection(connectionType, True, "")
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            cmd.CommandText = sql2
            cmd.ExecuteNonQuery()

            ' DropColumn opens its own connection. cmd's connection stays open until the Finally
            ' block below.
            output = DropColumn(tableName, oldColumnName, connectionType)

        Catch ex As Exception
            LogError(ex, True, True)
            output = -99
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try

        Return output
    End Function

    ''' <summary>
    ''' A single stack item is written through DbDkWrite, the same path as a direct write, with no
    ''' batching.
    ''' </summary>
    Public Overrides Function ExecuteDBStackItem(myItem As SIMON.DbDkWriteArgs, connConfig As IDbConnection, connHistory As IDbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Return DbDkWrite(myItem, connConfig, connHistory, GenerateExOutput)
    End Function

    ''' <summary>
    ''' Builds one history statement per item and passes all of them to BuildExecuteBlocksAndExecute
    ''' on connHistory. Items keep their input order. Returns that method's result, or -1 when
    ''' building the statements fails.
    ''' </summary>
    Public Overrides Function ExecuteDBStackHistoryBlock(myItems As IEnumerable(Of SIMON.DbDkWriteArgs), connHistory As IDbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Try
            Dim aufbereiteteItems As New List(Of SIMON.DBStackStatementAufbereitet)
            Dim currentParamIndex As Long = 0

            For Each myDkWriteArgsItem As SIMON.DbDkWriteArgs In myItems
                ' Untyped and XAML values are never written to a history table by this
                ' method.
                If myDkWriteArgsItem.MyDK.valuetyp = SiMon_Classes.clsDataKonfig.DataKonfigTyp._nix Then Continue For
                If myDkWriteArgsItem.MyDK.valuetyp = SiMon_Classes.clsDataKonfig.DataKonfigTyp._XAML Then Continue For

                ' The counter gives every item its own suffix across the whole call. For example,
                ' the third written item uses @V2, @D2 and @I2, so names never collide inside one
                ' batch.
                Dim prmvalue As String = $"@V{currentParamIndex}"
                Dim prmdate As String = $"@D{currentParamIndex}"
                Dim prmid As String = $"@I{currentParamIndex}"

                ' Both write types listed here get an upsert keyed on REFID and DATUM. The UPDATE
                ' runs first, and the INSERT runs only when @@rowcount shows that no row matched.
                If myDkWriteArgsItem.myType = SIMON.DbDkWriteType.pwritewerte OrElse
                   myDkWriteArgsItem.myType = SIMON.DbDkWriteType.pwritewerteWOL Then

                    aufbereiteteItems.Add(New SIMON.DBStackStatementAufbereitet(
                                                       myDkWriteArgsItem,
                                                       $"UPDATE {SIMON.TableNames.GetHistoryDBNameByType(myDkWriteArgsItem.MyDK.valuetyp)} SET WERT={prmvalue} WHERE REFID={prmid} AND DATUM={prmdate};{Environment.NewLine}" &
                                                       $"IF @@rowcount = 0{Environment.NewLine}" &
                                                       $"INSERT INTO {SIMON.TableNames.GetHistoryDBNameByType(myDkWriteArgsItem.MyDK.valuetyp)} (REFID, WERT, DATUM) VALUES ({prmid}, {prmvalue}, {prmdate});",
                                                       New List(Of (String, Object, String)) From {
                                                           (prmid, myDkWriteArgsItem.MyDK.ID, "Integer"),
                                                           (prmvalue, myDkWriteArgsItem.Wert, GetDKKonfigTableValueType(myDkWriteArgsItem.MyDK.valuetyp)),
                                                           (prmdate, myDkWriteArgsItem.Datum, "TIMESTAMP")
                                                           }))
                Else
                    ' Every other write type only inserts. An existing row for the same REFID and
                    ' DATUM is left unchanged.
                    aufbereiteteItems.Add(New SIMON.DBStackStatementAufbereitet(
                    myDkWriteArgsItem,
                    $"IF (NOT EXISTS (SELECT TOP 1 * FROM {SIMON.TableNames.GetHistoryDBNameByType(myDkWriteArgsItem.MyDK.valuetyp)} WHERE REFID={prmid} AND DATUM={prmdate})){Environment.NewLine}" &
                    $"INSERT INTO {SIMON.TableNames.GetHistoryDBNameByType(myDkWriteArgsItem.MyDK.valuetyp)} (REFID, WERT, DATUM) VALUES ({prmid}, {prmvalue}, {prmdate});",
                    New List(Of (String, Object, String)) From {
                        (prmid, myDkWriteArgsItem.MyDK.ID, "Integer"),
                        (prmvalue, myDkWriteArgsItem.Wert, GetDKKonfigTableValueType(myDkWriteArgsItem.MyDK.valuetyp)),
                        (prmdate, myDkWriteArgsItem.Datum, "TIMESTAMP")
                        }))
                End If

                ' The counter advances only for items that produced a statement, so skipped items
                ' leave no gaps.
                currentParamIndex += 1
            Next

            Return BuildExecuteBlocksAndExecute(connHistory, aufbereiteteItems, GenerateExOutput)
        Catch ex As Exception
            If GenerateExOutput Then LogError(ex, True, False)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Writes the current value of each item into TDATAKONFIG by SNAME. Items are grouped by value
    ''' type, so statements of one type sit together, and groups follow the order in which their
    ''' type first appears. Items of type _nix are dropped. No INSERT is generated, so a name with
    ''' no existing row changes nothing.
    ''' </summary>
    Public Overrides Function ExecuteDBStackConfigBlock(myItems As IEnumerable(Of SIMON.DbDkWriteArgs), connConfig As IDbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Try
            Dim myItemsGroupedByTyp As IEnumerable(Of IGrouping(Of SiMon_Classes.clsDataKonfig.DataKonfigTyp, SIMON.DbDkWriteArgs)) = myItems.GroupBy(Function(x) x.MyDK.valuetyp)
            Dim aufbereiteteItems As New List(Of SIMON.DBStackStatementAufbereitet)
            Dim currentParamIndex As Long = 0

            For Each myTyp As IGrouping(Of SiMon_Classes.clsDataKonfig.DataKonfigTyp, SIMON.DbDkWriteArgs) In myItemsGroupedByTyp
                If myTyp.Key = SiMon_Classes.clsDataKonfig.DataKonfigTyp._nix Then Continue For
                If Not myTyp.Any Then Continue For

                For Each myDkWriteArgsItem As SIMON.DbDkWriteArgs In myTyp
                    Dim prmvalue As String = $"@V{currentParamIndex}"
                    Dim prmname As String = $"@N{currentParamIndex}"
                    Dim prmdate As String = $"@D{currentParamIndex}"

                    ' XAML values are stored in TDATAKONFIGBLOB, while their timestamp stays
                    ' in TDATAKONFIG. Both statements match on the same name parameter.
                    If myDkWriteArgsItem.MyDK.valuetyp = SiMon_Classes.clsDataKonfig.DataKonfigTyp._XAML Then
                        aufbereiteteItems.Add(New SIMON.DBStackStatementAufbereitet(
                                                   myDkWriteArgsItem,
                                                       $"UPDATE TDATAKONFIGBLOB SET LASTVALUE={prmvalue} WHERE SNAME={prmname};{Environment.NewLine}" &
                                                       $"UPDATE TDATAKONFIG SET LASTVALUEUPDATE={prmdate} WHERE SNAME={prmname};",
                                                       New List(Of (String, Object, String)) From {
                                                           (prmname, myDkWriteArgsItem.MyDK.sName, varchar255Function),
                                                           (prmvalue, myDkWriteArgsItem.Wert, GetDKKonfigTableValueType(SiMon_Classes.clsDataKonfig.DataKonfigTyp._XAML)),
                                                           (prmdate, myDkWriteArgsItem.Datum, "TIMESTAMP")
                                                           }))
                    Else
                        aufbereiteteItems.Add(New SIMON.DBStackStatementAufbereitet(
                                                myDkWriteArgsItem,
                                                    $"UPDATE TDATAKONFIG SET {MyBase.GetDKDBFieldNameByType(myDkWriteArgsItem.MyDK.valuetyp)}={prmvalue},LASTVALUEUPDATE={prmdate} WHERE SNAME={prmname};",
                                                    New List(Of (String, Object, String)) From {
                                                        (prmname, myDkWriteArgsItem.MyDK.sName, varchar255Function),
                                                        (prmvalue, myDkWriteArgsItem.Wert, GetDKKonfigTableValueType(myDkWriteArgsItem.MyDK.valuetyp)),
                                                        (prmdate, myDkWriteArgsItem.Datum, "TIMESTAMP")
                                                        }))
                    End If

                    currentParamIndex += 1
                Next
            Next

            Return BuildExecuteBlocksAndExecute(connConfig, aufbereiteteItems, GenerateExOutput)

        Catch ex As Exception
            If GenerateExOutput Then LogError(ex, True, False)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Consumes aufbereiteteItems from the front, so the caller's list is empty afterwards.
    ''' Statements are appended to a batch until the next one would break a limit; the batch is then
    ''' closed with End and executed, and a new one starts. Returns 1 when every batch ran, or when
    ''' there was nothing to run, and -1 on an error. Batches already executed before an error are
    ''' not undone here.
    ''' </summary>
    Private Function BuildExecuteBlocksAndExecute(myconnection As DbConnection, aufbereiteteItems As List(Of SIMON.DBStackStatementAufbereitet), ByRef GenerateExOutput As Boolean) As Integer
        Dim cmd As New SqlCommand

        Try
            Dim Block As New StringBuilder
            Block.AppendLine("BEGIN")
            Dim StatementBlock As New StringBuilder()
            ' Reserve of 8 characters for the closing "End" and its line break.
            Dim endblocklength As Long = "END".Length + 5
            Dim currentBlockStatements As Integer = 0
            Dim currentBlockDataLength As Long = 0
            Dim currentBlockTotalLength As Long = 0
            Dim currentStatementLength As Long = 0
            Dim newBlockTotalLength As Long = 0

            cmd.Connection = myconnection

            Do While aufbereiteteItems.Any
                Dim currentItem As SIMON.DBStackStatementAufbereitet = aufbereiteteItems(0)
                aufbereiteteItems.RemoveAt(0)

                ' Estimated size of the current batch before the new item: header, collected
                ' statements, closing reserve and accumulated value data. Example: 6 header
                ' characters, 1000 statement characters, the reserve of 8 and 500 data characters
                ' give 1514.
                currentBlockTotalLength = Block.Length + StatementBlock.Length + endblocklength + currentBlockDataLength
                currentStatementLength = currentItem.GetFullLength
                newBlockTotalLength = currentBlockTotalLength + currentStatementLength

                ' An empty batch always accepts the item, so a single statement larger than the
                ' limits is still sent alone. Otherwise, size, statement count and parameter count
                ' must all stay strictly below their limits. Example: with 2097 parameters in the
                ' batch and 3 more in the item, the total is 2100, which is not below 2100, so the
                ' batch is flushed first.
                If currentBlockStatements = 0 OrElse (ExecuteBlockMaxLength > currentBlockTotalLength + currentItem.GetFullLength AndAlso
                    ExecuteBlockGroupCount > currentBlockStatements AndAlso
                    ExecuteBlockMaxParams > cmd.Parameters.Count + currentItem.params.Count) Then
                    'CurrentBlock passt noch

                Else
                    ' CurrentBlock wird mit der CurrentBlockDataLenght voll. Also hier Ausführen!
                    Block.AppendLine(StatementBlock.ToString)
                    Block.AppendLine("End")
                    cmd.CommandText = Block.ToString

                    cmd.ExecuteNonQuery()
                    cmd.CommandText = ""
                    ' Parameters are cleared together with the text, so the next batch counts its
                    ' parameters from zero.
                    cmd.Parameters.Clear()

                    Block.Clear()
                    Block.AppendLine("BEGIN")
                    StatementBlock.Clear()
                    ' The logged length is the estimate computed before the item that triggered
                    ' the flush, i.e. the size of the batch just executed.
                    LogInfo($"statments executet: {currentBlockStatements} | calculated length: {currentBlockTotalLength}", True, False)
                    currentBlockStatements = 0
                    currentBlockDataLength = 0
                End If

                currentBlockStatements += 1
                StatementBlock.AppendLine(currentItem.statement)
                ' Parameters are added to cmd as soon as the statement joins the batch, which is
                ' why the limit check above compares against cmd.Parameters.Count.
                currentItem.params.ForEach(Sub(param) cmd.Parameters.Add(GetSqlParam(param.Item1, param.Item2, param.Item3)))
                currentBlockDataLength += currentItem.data.GetDataLength
            Loop

            ' Nothing left to send: an empty input or an empty final batch is a success.
            If currentBlockStatements = 0 Then Return 1
            Block.AppendLine(StatementBlock.ToString)
            Block.AppendLine("End")
            cmd.CommandText = Block.ToString
            LogInfo($"statments executet: {currentBlockStatements} | calculated length: {currentBlockTotalLength}", True, False)

            cmd.ExecuteNonQuery()

            Return 1
        Catch ex As Exception
            If GenerateExOutput Then LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObject(cmd)
        End Try

    End Function

    ''' <summary>
    ''' One parameter of an execute block. sqlType is the column type text of the statement; the
    ''' parameter takes its type from the value, as AddWithValue does.
    ''' </summary>
    Private Function GetSqlParam(name As String, value As Object, sqlType As String) As SqlClient.SqlParameter
        Return New SqlClient.SqlParameter(name, If(value, DBNull.Value))
    End Function

    ''' <summary>
    ''' Runs only when DBType includes the Config flag; otherwise output is left as it was. Output
    ''' starts at 2 and each DropColumn result is added. Two drops that each report -1 bring it to
    ''' 0, while a failed drop adds -999.
    ''' </summary>
    Protected Overrides Sub DBUpdate100_101(ByRef output As Integer, DBType As SiMon_Classes.DBConnectionType)
        Try
            If DBType.HasFlag(SiMon_Classes.DBConnectionType.Config) Then
                output = 2

                output = output + DropColumn("TBilder", "hoehe", SiMon_Classes.DBConnectionType.Config)
                output = output + DropColumn("TBilder", "breite", SiMon_Classes.DBConnectionType.Config)
            End If

        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub
    ''' <summary>
    ''' Runs only for the Config flag. Output starts at 4, and the results of the four ALTER TABLE
    ''' statements that add minversion and maxversion columns are added to it.
    ''' </summary>
    Protected Overrides Sub DBUpdate101_102(ByRef output As Integer, DBType As SiMon_Classes.DBConnectionType)

        Try
            If DBType.HasFlag(SiMon_Classes.DBConnectionType.Config) Then
                output = 4
                output = output + DoExecuteNonQuery("ALTER TABLE TConfigApiClass ADD minversion int", SiMon_Classes.DBConnectionType.Config, Nothing)
                output = output + DoExecuteNonQuery("ALTER TABLE TConfigApiClass ADD maxversion int", SiMon_Classes.DBConnectionType.Config, Nothing)
                output = output + DoExecuteNonQuery("ALTER TABLE TConfigApiMethod ADD minversion int", SiMon_Classes.DBConnectionType.Config, Nothing)
                output = output + DoExecuteNonQuery("ALTER TABLE TConfigApiMethod ADD maxversion int", SiMon_Classes.DBConnectionType.Config, Nothing)
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub
    ''' <summary>
    ''' Runs only for the Config flag and removes the two TConfigApiClass columns added in the
    ''' previous step. Output starts at 2 plus both DropColumn results, the same arithmetic as in
    ''' DBUpdate100_101.
    ''' </summary>
    Protected Overrides Sub DBUpdate102_103(ByRef output As Integer, DBType As SiMon_Classes.DBConnectionType)

        Try
            If DBType.HasFlag(SiMon_Classes.DBConnectionType.Config) Then
                output = 2

                output = output + DropColumn("TConfigApiClass", "minversion", SiMon_Classes.DBConnectionType.Config)
                output = output + DropColumn("TConfigApiClass", "maxversion", SiMon_Classes.DBConnectionType.Config)
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub
End Class
