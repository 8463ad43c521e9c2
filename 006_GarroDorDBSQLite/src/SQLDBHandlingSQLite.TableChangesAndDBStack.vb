' Changes the app's SQLite schema and writes queued data-configuration values in batches. The
' schema helpers put names into ALTER, CREATE or DROP text, run it on a new connection from
' GetNewSqliteConnection, then check the schema again with DoesTableExist or
' DoesColumnForTableExist to choose the return code. The stack methods turn each queued
' DbDkWriteArgs into a DBStackStatementAufbereitet, which is an SQL fragment plus parameters named
' with a running index. They pass the list to BuildExecuteBlocksAndExecute, which joins fragments
' into one command until a length, statement-count or parameter limit would be reached, then
' executes it and starts a new block. The DBUpdate routines apply column changes for successive
' schema versions of the config database.
Imports System.Data.Common
Imports System.Text
Imports Microsoft.Data.Sqlite
Imports SiMon_Classes

Partial Public Class SQLDBHandlingSQLite
  Inherits SIMON.SQLDBHandlingBase

  ''' <summary>
  ''' create a table of the sqlitedb of the app
  ''' </summary>
  ''' <param name="tableName">Name of the Table</param>
  ''' <param name="data">Datastring e.g.   "timestamp TEXT, temp REAL"</param>
  ''' <returns>0 falls nichts passiert, -1 im Fehlerfall, 1 im Erfolgsfall</returns>
  Public Function CreateTable(ByVal tableName As String, ByVal data As String, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As Integer
    ' The command starts without a connection, so the overload below opens one for the chosen
    ' connection type.
    Dim myCMD As New SqliteCommand
    Return CreateTable(myCMD, tableName, data, ConnType)
  End Function
  ''' <summary>
  ''' Accepts a command that may already carry a connection, and opens a new one only when it has
  ''' none. The name and the column definitions go into the SQL text unchanged, so they must form
  ''' valid SQLite syntax. For example, tableName T1 and data "timestamp TEXT, temp REAL" give
  ''' CREATE TABLE IF NOT EXISTS T1 (timestamp TEXT, temp REAL).
  ''' </summary>
  Public Function CreateTable(ByRef cmd As SqliteCommand, ByVal tableName As String, ByVal data As String, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As Integer
    Try
      If cmd.Connection Is Nothing Then cmd.Connection = GetNewSqliteConnection(ConnType, True, "")
      cmd.CommandText = String.Format("CREATE TABLE IF NOT EXISTS {0} ({1})", tableName, data)
      ' IF NOT EXISTS leaves an existing table untouched and raises no error.
      cmd.ExecuteNonQuery()
      Return If(DoesTableExist(tableName, ConnType) = False, 1, 0)
    Catch ex As Exception
      LogError(ex, True, True)
      ' Any exception is logged and reported as -1, and the Finally block still runs.
      Return -1
    Finally
      ' Runs on success and failure alike. It passes on the command's connection whether that
      ' connection was opened here or came in with the command.
      ReleaseSqliteObjects(cmd.Connection, Nothing, Nothing)
    End Try
  End Function

  ''' <summary>
  ''' drops a table from the sqlitedb of the app
  ''' </summary>
  ''' <param name="tableName">Name of the Table</param>
  ''' <returns>0 falls nichts passiert, -1 im Fehlerfall, 1 im Erfolgsfall</returns>
  Public Function DropTable(ByVal tableName As String, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As Integer
    Dim myCMD As New SqliteCommand
    Return DropTable(myCMD, tableName, ConnType)
  End Function
  ''' <summary>
  ''' Follows the same pattern as CreateTable and reuses the command's connection if one is set.
  ''' DROP TABLE has no IF EXISTS here, so dropping a missing table raises an error and the method
  ''' returns -1.
  ''' </summary>
  Public Function DropTable(ByRef cmd As SqliteCommand, ByVal tableName As String, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As Integer
    Try
      If IsNothing(cmd.Connection) Then cmd.Connection = GetNewSqliteConnection(ConnType, True, "")
      cmd.CommandText = String.Format("DROP TABLE {0}", tableName)
      cmd.ExecuteNonQuery()

      Return If(DoesTableExist(tableName, ConnType) = -1, 1, 0)
    Catch ex As Exception
      LogError(ex, True, True)
      Return -1
    Finally
      ReleaseSqliteObjects(cmd.Connection, Nothing, Nothing)
    End Try
  End Function

  ''' <summary>
  ''' adds a column to a table of the sqlitedb of the app
  ''' </summary>
  ''' <param name="tablename">Name of the Table</param>
  ''' <param name="columnname">Name of the column</param>
  ''' <param name="columnProperties">specification of the column</param>
  ''' <returns>0 falls nichts passiert, -999 im Fehlerfall, 1 im Erfolgsfall</returns>
  Public Function AddColumn(ByVal tablename As String, ByVal columnname As String, ByVal columnProperties As String, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As Integer
    Dim cmd As New SqliteCommand
    ' For example, tablename TCONFIGAPICLASS and columnname minversion with the integer type
    ' string give ALTER TABLE TCONFIGAPICLASS ADD COLUMN minversion followed by that type.
    Dim CommandText As String = String.Format("ALTER TABLE {0} ADD COLUMN {1} {2}", tablename, columnname, columnProperties)

    Try
      cmd.CommandText = CommandText
      cmd.Connection = GetNewSqliteConnection(ConnType, True, "")
      cmd.ExecuteNonQuery()

      ' The result comes from reading the schema again, not from ExecuteNonQuery. It is 1 when the
      ' column is now present and 0 when it is not.
      Return If(DoesColumnForTableExist(tablename, columnname, ConnType) = True, 1, 0)
    Catch ex As Exception
      LogError(ex, True, True)
      ' This -999 is added into the output of the DBUpdate routines below, which sum these return
      ' values.
      Return -999
    Finally
      ' Releases both the connection and the command.
      ReleaseSqliteObjects(cmd.Connection, cmd, Nothing)
    End Try
  End Function

  ''' <summary>
  ''' drops a column of the sqlitedb of the app
  ''' </summary>
  ''' <param name="tablename">Name of the Table</param>
  ''' <param name="columnname">Name of the column</param>
  ''' <returns>0 falls nichts passiert, -999 im Fehlerfall, 1 im Erfolgsfall</returns>
  Public Function DropColumn(ByVal tablename As String, ByVal columnname As String, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As Integer
    Dim reader As SqliteDataReader = Nothing
    Dim cmd As New SqliteCommand
    Dim CommandText As String = String.Format("ALTER TABLE {0} DROP COLUMN {1}", tablename, columnname)

    Try
      cmd.CommandText = CommandText
      cmd.Connection = GetNewSqliteConnection(ConnType, True, "")
      cmd.ExecuteNonQuery()

      ' Returns 1 when the check finds the column gone and 0 when it is still listed.
      Return If(DoesColumnForTableExist(tablename, columnname, ConnType) = False, 1, 0)
    Catch ex As Exception
      LogError(ex, True, True)
      Return -999
    Finally
      ReleaseSqliteObjects(cmd.Connection, cmd, reader)
    End Try
  End Function

  ''' <summary>
  ''' Renames by copying: it adds the new column, copies every row's value, then drops the old
  ''' column. Each statement commits on its own, so a failure partway through can leave both columns
  ''' in the table.
  ''' </summary>
  Public Overrides Function RenameColumn(ByVal tableName As String, ByVal oldColumnName As String, ByVal newColumnName As String, ByVal columnSettings As String, ByVal connectionType As DBConnectionType) As Integer
    Dim CMD As New Microsoft.Data.Sqlite.SqliteCommand
    Dim AddCommandText = String.Format("ALTER TABLE {0} ADD {1} {2}", tableName, newColumnName, columnSettings)
    ' The double quotes make SQLite read the old name as an identifier, so each row gets its own
    ' old value. With no WHERE clause, every row is updated.
    Dim UpdateCommandText = String.Format("UPDATE {0} SET {1} = ""{2}""", tableName, newColumnName, oldColumnName)
    Dim myOutput As Integer = 0

    Try
      CMD.Connection = GetNewSqliteConnection(connectionType, True, "")
      CMD.CommandText = AddCommandText
      CMD.ExecuteNonQuery()

      CMD.CommandText = UpdateCommandText
      CMD.ExecuteNonQuery()

      ' DropColumn opens and releases its own connection, separate from the one held by CMD.
      DropColumn(tableName, oldColumnName, connectionType)

      ' Both columns are checked again here instead of relying on the value returned by
      ' DropColumn.
      Dim DropSuccess = Not DoesColumnForTableExist(tableName, oldColumnName, connectionType)
      Dim AddSuccess = DoesColumnForTableExist(tableName, newColumnName, connectionType)

      Return If(DropSuccess AndAlso AddSuccess, -1, 0)
    Catch ex As Exception
      LogError(ex, True, True)
      ' On an exception the result is -99, which is returned after the Finally block has released
      ' the connection and command.
      myOutput = -99
    Finally
      ReleaseSqliteObjects(CMD.Connection, CMD, Nothing)
    End Try

    Return myOutput
  End Function

  Public Overrides Function ExecuteDBStackItem(myItem As SIMON.DbDkWriteArgs,
                                               connConfig As System.Data.IDbConnection,
                                               connHistory As System.Data.IDbConnection,
                                               ByRef GenerateExOutput As Boolean) As Integer

    ' Single items are passed unchanged to DbDkWrite together with both connections.
    Return DbDkWrite(myItem, connConfig, connHistory, GenerateExOutput)

  End Function

  ''' <summary>
  ''' Executeblocks werden aufgrund von Parameterlimits gebildet -> Wird die Grenze erreicht, so wird ausgeführt.
  ''' </summary>
  Public Overrides Function ExecuteDBStackHistoryBlock(myItems As IEnumerable(Of SIMON.DbDkWriteArgs),
                                                       connHistory As System.Data.IDbConnection,
                                                       ByRef GenerateExOutput As Boolean) As Integer
    Try
      Dim statements As New List(Of SIMON.DBStackStatementAufbereitet)
      Dim customIndex As Long = 0

      ' customIndex counts only the items that are accepted, so parameter names stay unique within
      ' the list. For example, three items whose middle one is _XAML get the suffixes 0 and 1.
      For Each singleInput In myItems
        ' Items of type _nix and _XAML are left out of history writes entirely.
        If singleInput.MyDK.valuetyp = clsDataKonfig.DataKonfigTyp._nix Then Continue For
        If singleInput.MyDK.valuetyp = clsDataKonfig.DataKonfigTyp._XAML Then Continue For

        Dim singleStatement = GetHistoryInsertStatement(singleInput, customIndex)

        statements.Add(singleStatement)

        customIndex += 1
      Next

      ' BuildExecuteBlocksAndExecute removes each statement from the list as it uses it, so the
      ' list is empty afterwards.
      Return BuildExecuteBlocksAndExecute(connHistory, statements, GenerateExOutput)

    Catch ex As Exception
      ' Errors are logged only when GenerateExOutput is True, and -1 is returned either way.
      If GenerateExOutput = True Then LogError(ex, True, False)
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' The revisionsave and revisionsaveWOL types never overwrite a stored value, while every other
  ''' write type does.
  ''' </summary>
  Private Function GetHistoryInsertStatement(singleinput As SIMON.DbDkWriteArgs, customIndex As Long) As SIMON.DBStackStatementAufbereitet
    'Revision Safe Insert -> No Updates
    If singleinput.myType = SIMON.DbDkWriteType.revisionsave OrElse singleinput.myType = SIMON.DbDkWriteType.revisionsaveWOL Then
      Return GetHistoryInsertStatementRevisionSafe(singleinput, customIndex)
    Else
      'non revision safe -> Update values
      Return GetHistoryInsertStatementWithUpdateOnConflict(singleinput, customIndex)
    End If
  End Function

  Private Function GetHistoryInsertStatementRevisionSafe(singleinput As SIMON.DbDkWriteArgs, customIndex As Long) As SIMON.DBStackStatementAufbereitet
    Dim paramName As String = $"@V{customIndex}"
    Dim paramDate As String = $"@D{customIndex}"
    Dim paramID As String = $"@I{customIndex}"
    Dim DKType As clsDataKonfig.DataKonfigTyp = singleinput.MyDK.valuetyp
    Dim tableName As String = SIMON.TableNames.GetHistoryDBNameByType(DKType)

    ' ON CONFLICT (REFID, DATUM) needs a unique constraint on those columns. With it, a second
    ' write for the same reference and timestamp is silently ignored and the first value stays.
    Dim statement As String =
      $"INSERT INTO {tableName} (REFID, WERT, DATUM) VALUES ({paramID}, {paramName}, {paramDate}) " &
      $"ON CONFLICT (REFID, DATUM) DO NOTHING;{System.Environment.NewLine}"
    ' Each tuple holds a name, a value and a datatype string, and the value's type follows the
    ' item's configuration type.
    Dim params As New List(Of (String, Object, String)) From {
      (paramID, singleinput.MyDK.ID, IntegerDatatype),
      (paramName, singleinput.Wert, GetDKKonfigTableValueType(singleinput.MyDK.valuetyp)),
      (paramDate, singleinput.Datum, DateTimeDatatype)
    }

    Return New SIMON.DBStackStatementAufbereitet(singleinput, statement, params)
  End Function

  Private Function GetHistoryInsertStatementWithUpdateOnConflict(singleinput As SIMON.DbDkWriteArgs, customIndex As Long) As SIMON.DBStackStatementAufbereitet
    Dim paramName As String = $"@V{customIndex}"
    Dim paramDate As String = $"@D{customIndex}"
    Dim paramID As String = $"@I{customIndex}"
    Dim DKType As clsDataKonfig.DataKonfigTyp = singleinput.MyDK.valuetyp
    Dim tableName As String = SIMON.TableNames.GetHistoryDBNameByType(DKType)

    ' On a clash on (REFID, DATUM), only WERT is replaced by the incoming value (excluded.WERT),
    ' so the last write for a timestamp wins.
    Dim statement As String =
      $"INSERT INTO {tableName} (REFID, WERT, DATUM) VALUES ({paramID}, {paramName}, {paramDate}) " &
      "ON CONFLICT (REFID, DATUM) DO UPDATE SET " &
$" WERT=excluded.WERT;{System.Environment.NewLine}"
    Dim params As New List(Of (String, Object, String)) From {
      (paramID, singleinput.MyDK.ID, IntegerDatatype),
      (paramName, singleinput.Wert, GetDKKonfigTableValueType(singleinput.MyDK.valuetyp)),
      (paramDate, singleinput.Datum, DateTimeDatatype)
    }

    Return New SIMON.DBStackStatementAufbereitet(singleinput, statement, params)
  End Function

  Public Overrides Function ExecuteDBStackConfigBlock(myItems As IEnumerable(Of SIMON.DbDkWriteArgs),
                                                      connConfig As IDbConnection,
                                                      ByRef GenerateExOutput As Boolean) As Integer

    Try
      ' Grouping by value type puts items of the same type next to each other in the batch.
      ' customIndex keeps counting across all groups.
      Dim DkGroups = myItems.GroupBy(Function(x) x.MyDK.valuetyp)
      Dim statements As New List(Of SIMON.DBStackStatementAufbereitet)
      Dim customIndex As Long = 0

      For Each singleGroup In DkGroups
        ' Items of type _nix are skipped. Unlike the history path, _XAML items are kept here and
        ' sent to the blob table.
        If singleGroup.Key = clsDataKonfig.DataKonfigTyp._nix Then Continue For
        If Not singleGroup.Any Then Continue For

        For Each singleDK In singleGroup

          Dim singleStatement = GetConfigUpdateStatement(singleDK, customIndex)

          statements.Add(singleStatement)

          customIndex += 1
        Next
      Next
      Return BuildExecuteBlocksAndExecute(connConfig, statements, GenerateExOutput)

    Catch ex As Exception
      If GenerateExOutput = True Then LogError(ex, True, False)
      Return -1
    End Try
  End Function

  Private Function GetConfigUpdateStatement(singleDK As SIMON.DbDkWriteArgs, customIndex As Long) As SIMON.DBStackStatementAufbereitet
    Select Case singleDK.MyDK.valuetyp
      Case clsDataKonfig.DataKonfigTyp._XAML
        Return GetConfigUpdateStatementForXamlType(singleDK, customIndex)
      Case Else
        Return GetConfigUpdateStatementForRegularType(singleDK, customIndex)
    End Select
  End Function

  Private Function GetConfigUpdateStatementForXamlType(singleDK As SIMON.DbDkWriteArgs, customIndex As Long) As SIMON.DBStackStatementAufbereitet
    Dim paramValue As String = $"@V{customIndex}"
    Dim paramName As String = $"@N{customIndex}"
    Dim paramDate As String = $"@D{customIndex}"

    Dim statement As String = $"UPDATE TDATAKONFIGBLOB SET LASTVALUE={paramValue} WHERE SNAME={paramName};{System.Environment.NewLine}" &
      $"UPDATE TDATAKONFIG SET LASTVALUEUPDATE={paramDate} WHERE SNAME={paramName};"

    Dim params As New List(Of (String, Object, String)) From {
      (paramName, singleDK.MyDK.sName, TextDatatype),
      (paramValue, singleDK.Wert, GetDKKonfigTableValueType(clsDataKonfig.DataKonfigTyp._XAML)),
      (paramDate, singleDK.Datum, DateTimeDatatype)
    }

    Return New SIMON.DBStackStatementAufbereitet(singleDK, statement, params)

  End Function

  Private Function GetConfigUpdateStatementForRegularType(singleDK As SIMON.DbDkWriteArgs, customIndex As Long) As SIMON.DBStackStatementAufbereitet
    Dim paramValue As String = $"@V{customIndex}"
    Dim paramName As String = $"@N{customIndex}"
    Dim paramDate As String = $"@D{customIndex}"
    Dim DKType As clsDataKonfig.DataKonfigTyp = singleDK.MyDK.valuetyp

    ' The target column depends on the value type and comes from the base class, so one UPDATE
    ' sets both the value and its timestamp.
    Dim valueFieldName As String = MyBase.GetDKDBFieldNameByType(DKType)

    Dim statement As String = $"UPDATE TDATAKONFIG SET {valueFieldName}={paramValue},LASTVALUEUPDATE={paramDate} WHERE SNAME={paramName};"
    Dim params As New List(Of (String, Object, String)) From {
      (paramName, singleDK.MyDK.sName, TextDatatype),
      (paramValue, singleDK.Wert, GetDKKonfigTableValueType(DKType)),
      (paramDate, singleDK.Datum, DateTimeDatatype)
    }

    Return New SIMON.DBStackStatementAufbereitet(singleDK, statement, params)
  End Function

  ''' <summary>
  ''' Uses up the statements from front to back. Before each statement is added, the pending block
  ''' is executed if adding it would reach ExecuteBlockMaxLength, ExecuteBlockGroupCount or
  ''' ExecuteBlockMaxParams. Parameters collect on the single command and are cleared after each
  ''' run. For example, with a group limit of 2 and three statements, the first two are added, the
  ''' third causes those two to run, and the third then runs in the final block. The connection
  ''' belongs to the caller; only the command is released here.
  ''' </summary>
  Private Function BuildExecuteBlocksAndExecute(connection As DbConnection, statements As List(Of SIMON.DBStackStatementAufbereitet), ByRef GenerateExOutput As Boolean) As Integer
    ' in einem DBCommand zusammenfassen und über Connection laufen lassen
    Dim cmd As New SqliteCommand With {.Connection = connection}
    Dim statementsThisGroup As Integer = 0
    Dim currentLength As Long = 0
    Dim currentParamNameIndex As Long = 0

    Dim plannedLength As Long = 0
    Dim plannedMaxParamNameIndex As Long = 0
    Dim currentQueryLength As Long = 0

    Try
      Dim output As New Text.StringBuilder
      Dim currentCommand As New Text.StringBuilder

      While statements.Count <> 0
        Dim currentStatement = statements(0)

        statements.RemoveAt(0)

        ' Estimates the size of the pending block as the text already built plus the summed data
        ' lengths of its statements.
        currentQueryLength = output.Length + currentCommand.Length + currentLength + currentParamNameIndex

        plannedLength = currentStatement.GetFullLength()
        plannedMaxParamNameIndex = currentQueryLength + plannedLength

        ' The comparisons use <=, so reaching a limit exactly already forces the pending block to
        ' run first.
        If ExecuteBlockMaxLength <= currentQueryLength + currentStatement.GetFullLength OrElse
           ExecuteBlockGroupCount <= statementsThisGroup OrElse
           ExecuteBlockMaxParams <= cmd.Parameters.Count + currentStatement.params.Count Then
          'Limits erreicht -> Execute current Block

          output.Append(currentCommand).AppendLine()
          cmd.CommandText = output.ToString
          cmd.ExecuteNonQuery()

          'neuen Block bilden

          cmd.CommandText = ""
          ' Parameters are cleared together with the text; otherwise names from the executed block
          ' would still be bound to the next one.
          cmd.Parameters.Clear()

          output.Clear()
          currentCommand.Clear()

          LogInfo($"statements executed: {statementsThisGroup} | calculated length: {currentQueryLength}", True, False)

          ' The counters restart for the next block, and the current statement is then added to
          ' it.
          statementsThisGroup = 0
          currentLength = 0

        End If

        ' ausgewähltes Statement zum nächsten Block hinzufügen

        statementsThisGroup += 1

        currentCommand.AppendLine(currentStatement.statement)

        For Each singleParam In currentStatement.params
          cmd.Parameters.AddWithValue(singleParam.Item1, singleParam.Item2)
        Next

        ' Tracks the size of the values, which the next pass adds to the text length for the limit
        ' check.
        currentLength = currentLength + currentStatement.data.GetDataLength()
      End While

      ' Whatever remains after the loop forms the last block and is always executed, even if it
      ' holds only one statement.
      output.AppendLine(currentCommand.ToString)

      cmd.CommandText = output.ToString

      LogInfo($"statements executed: {statementsThisGroup} | calculated length: {currentQueryLength}", True, False)

      cmd.ExecuteNonQuery()

      ' A result of 1 only means every block ran; the number of affected rows is not checked.
      Return 1
    Catch ex As Exception
      If GenerateExOutput = True Then LogError(ex, True, False)
      Return -1
    Finally
      ReleaseSqliteObject(cmd)
    End Try

  End Function

  ''' <summary>
  ''' Runs only when the Config flag is set in DBType. Output starts at 2 and each DropColumn result
  ''' is added: a successful drop adds 1, an unchanged column adds 0 and a failure adds -999. Two
  ''' successful drops therefore give 4.
  ''' </summary>
  Protected Overrides Sub DBUpdate100_101(ByRef output As Integer, DBType As DBConnectionType)
    Try
      If DBType.HasFlag(DBConnectionType.Config) Then
        output = 2
        output += DropColumn("TBILDER", "hoehe")
        output += DropColumn("TBILDER", "breite")
      End If
    Catch ex As Exception
      LogError(ex, True, False)
    End Try
  End Sub

  ''' <summary>
  ''' Uses the same scheme with four AddColumn calls: output starts at 4, so full success gives 8.
  ''' </summary>
  Protected Overrides Sub DBUpdate101_102(ByRef output As Integer, DBType As DBConnectionType)
    Try
      If DBType.HasFlag(DBConnectionType.Config) Then
        output = 4
        output += AddColumn("TCONFIGAPICLASS", "minversion", IntegerDatatype)
        output += AddColumn("TCONFIGAPICLASS", "maxversion", IntegerDatatype)
        output += AddColumn("TCONFIGAPIMETHOD", "minversion", IntegerDatatype)
        output += AddColumn("TCONFIGAPIMETHOD", "maxversion", IntegerDatatype)
      End If
    Catch ex As Exception
      LogError(ex, True, False)
    End Try
  End Sub
  ''' <summary>
  ''' Removes the two columns that the previous update added to TCONFIGAPICLASS, while
  ''' TCONFIGAPIMETHOD keeps its own copies.
  ''' </summary>
  Protected Overrides Sub DBUpdate102_103(ByRef output As Integer, DBType As DBConnectionType)
    Try
      If DBType.HasFlag(DBConnectionType.Config) Then
        output = 2
        output += DropColumn("TCONFIGAPICLASS", "minversion")
        output += DropColumn("TCONFIGAPICLASS", "maxversion")
      End If
    Catch ex As Exception
      LogError(ex, True, False)
    End Try
  End Sub

End Class
