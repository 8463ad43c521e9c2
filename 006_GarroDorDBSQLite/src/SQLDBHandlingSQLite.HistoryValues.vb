' Reads and formats history values stored in SQLite, and offers schema helpers for checking and
' renaming columns. Each value method resolves the value type of a data configuration ID, maps
' that type to a history table name, builds SQL for that table and reads the rows either into
' value objects or into semicolon-separated text lines. Every method opens its connection per call
' or lets DoSQLExecuteReader run the command, logs any exception through LogError and releases
' command, connection and reader in Finally. Errors are not rethrown, so callers get an empty or
' partly filled result instead of an exception.
Imports System.Collections.ObjectModel
Imports System.Runtime.ExceptionServices
Imports CryptoLib
Imports Microsoft.Data.Sqlite
Imports SiMon_Classes
Imports GarroDor.DB
Imports SIMON

Partial Public Class SQLDBHandlingSQLite
  Inherits SQLDBHandlingBase

  ''' <summary>
  ''' Returns True only when an entry in the trimmed column list equals columnName; columnName
  ''' itself is not trimmed, so a padded name never matches.
  ''' </summary>
  Public Function DoesColumnForTableExist(tableName As String, columnName As String, connectionType As DBConnectionType) As Boolean
    Try
      Dim ColumnNames = GetColumnNamesForTable(tableName, connectionType)
      ' An empty list comes back both for a table without columns and after GetColumnNamesForTable
      ' has logged an error, and both cases give False.
      If (ColumnNames.Count = 0) Then
        Return False
      Else
        Return ColumnNames.Any(Function(columns) (columns = columnName))
      End If
    Catch ex As Exception
      LogError(ex, True, False)
    End Try
    Return False
  End Function

  Public Overrides Function GetColumnNamesForTable(tableName As String, connectionType As DBConnectionType) As List(Of String)
    Dim ResultList As New List(Of String)
    Dim SQLCommand As New SqliteCommand
    Dim SQLReader As SqliteDataReader = Nothing

    Try
      SQLCommand.Connection = GetNewSqliteConnection(connectionType, True, "")
      SQLCommand.CommandText += "select name from pragma_table_info(@tablename)"
      SQLCommand.Parameters.Clear()
      SQLCommand.Parameters.AddWithValue("@tablename", tableName)
      SQLReader = SQLCommand.ExecuteReader()
      While (SQLReader.Read)
        Dim AktValue As String = ""
        If (Not IsDBNull(SQLReader("name"))) Then AktValue = CType(SQLReader("name"), String)
        ' NULL or blank names are skipped, and the others are stored trimmed.
        If (String.IsNullOrWhiteSpace(AktValue)) Then Continue While
        ResultList.Add(AktValue.Trim)
      End While
    Catch ex As Exception
      LogError(ex, True, False)
    Finally
      ' This runs even when the reader was never opened and SQLReader is still Nothing.
      ReleaseSqliteObjects(SQLCommand.Connection, SQLCommand, SQLReader)
    End Try

    Return ResultList
  End Function

  ''' <summary>
  ''' Return codes: -99 when no binary column is found or the rename throws, -1 when the column is
  ''' already called binarydata (compared ignoring case), otherwise the result of RenameColumn.
  ''' </summary>
  Protected Overrides Function RenameBilderBinaryColumn() As Integer
    Dim OldColumnName As String = GetBinaryColumnForBilderTable()

    If String.IsNullOrWhiteSpace(OldColumnName) Then Return -99

    If String.Equals(OldColumnName, "binarydata", StringComparison.CurrentCultureIgnoreCase) Then Return -1

    Try
      ' The renamed column is defined with BlobDatatype and a NULL default in the Config database.
      Return RenameColumn("TBILDER", OldColumnName, "binarydata", $"{BlobDatatype} default NULL", DBConnectionType.Config) ' DFLT_VALUE = NULL
    Catch ex As Exception
      LogError(ex, True, False)
      Return -99
    End Try
  End Function

  Private Function GetExtractFromSqlString(extractWhat As ExtractParameter, columnName As String) As String
    Return GetExtractFromSqlBuilder(extractWhat, columnName).ToString()
  End Function

  ''' <summary>
  ''' columnName is inserted unquoted into the SQL, so it must be a column name or expression.
  ''' Example: Hour with "Datum" gives CAST(strftime('%H', Datum) AS INTEGER), which is the hour
  ''' 0–23 as an integer. %w gives the weekday 0–6 with Sunday as 0. Any other value throws.
  ''' </summary>
  Private Function GetExtractFromSqlBuilder(extractWhat As ExtractParameter, columnName As String) As System.Text.StringBuilder
    Dim ExtractFromSql As New System.Text.StringBuilder()

    ExtractFromSql.Append("CAST(strftime('")
    Select Case extractWhat
      Case ExtractParameter.Hour
        ExtractFromSql.Append("%H")
      Case ExtractParameter.Weekday
        ExtractFromSql.Append("%w")
      Case Else
        Throw New InvalidOperationException("Invalid parameter")
    End Select

    ExtractFromSql.Append("', ").Append(columnName).Append(") AS INTEGER)")

    Return ExtractFromSql
  End Function

  ''' <summary>
  ''' Reads all rows for ID from the history table for its type. With no ORDER BY, LIMIT keeps
  ''' whichever TOP rows SQLite returns first. A TOP of 0 or less returns every row.
  ''' </summary>
  Public Overrides Function LoadAllWerteByDataKonfig(ID As Long, Optional Upload As Boolean = False, Optional TOP As Long = 0) As ObservableCollection(Of clsValueDate)
    Dim ResultList As New ObservableCollection(Of clsValueDate)
    Dim SQLCommand As New SqliteCommand
    Dim SQLReader As SqliteDataReader = Nothing

    Try
      SQLCommand.Connection = GetNewSqliteConnection(DBConnectionType.History, True, "")
      Dim DType = getValueTypDataKonfigFromID(ID)
      Dim TableName As String = TableNames.GetHistoryDBNameByType(DType)

      Dim sql As New System.Text.StringBuilder
      sql.Append("SELECT *").Append(" ")
      sql.Append("FROM ").Append(TableName).Append(" ")
      sql.Append("WHERE refID=@ID").Append(" ")
      ' The LIMIT clause and the @TOPN parameter share the same condition; if one is added without
      ' the other, the command either has an unbound parameter or an unused one.
      If (TOP > 0) Then
        sql.Append("LIMIT @TOPN").Append(" ")
      End If
      SQLCommand.CommandText = sql.ToString()
      SQLCommand.Parameters.Clear()
      SQLCommand.Parameters.AddWithValue("@ID", ID)
      If (TOP > 0) Then SQLCommand.Parameters.AddWithValue("@TOPN", TOP)

      SQLReader = SQLCommand.ExecuteReader()

      Dim AktWert As clsValueDate = Nothing

      While (SQLReader.Read)
        AktWert = New clsValueDate

        If (Not IsDBNull(SQLReader("refID"))) Then AktWert.refID = Convert.ToInt32(SQLReader("refID"))
        If (Not IsDBNull(SQLReader("Datum"))) Then AktWert.Datum = Convert.ToDateTime(SQLReader("Datum"))
        If (Not IsDBNull(SQLReader("Wert"))) Then
          ' The raw value is always kept as text, and one typed field is filled next to it.
          AktWert.WertAsString = Convert.ToString(SQLReader("Wert"))
          ' The value type is looked up again for each row instead of reusing DType.
          Select Case getValueTypDataKonfigFromID(ID)
            Case clsDataKonfig.DataKonfigTyp._Integer
              AktWert.WertInt = Convert.ToInt32(SQLReader("Wert"))
            Case clsDataKonfig.DataKonfigTyp._Bool
              ' Bool values are stored as the integer 0 or 1 and copied into WertBool as a number.
              AktWert.WertBool = Convert.ToInt32(SQLReader("Wert"))
            Case clsDataKonfig.DataKonfigTyp._Numeric
              AktWert.WertNumeric = Convert.ToDouble(SQLReader("Wert"))
            Case clsDataKonfig.DataKonfigTyp._String
              AktWert.WertText = Convert.ToString(SQLReader("Wert"))
            Case clsDataKonfig.DataKonfigTyp._DateTime
              ' DateTime values are read as dates and turned back into text with CStr, so WertText
              ' holds the date in the current culture's format.
              AktWert.WertText = CStr(Convert.ToDateTime(SQLReader("Wert")))
          End Select
        End If
        ResultList.Add(AktWert)
      End While
    Catch ex As Exception
      LogError(ex, True, False)
    Finally
      ReleaseSqliteObjects(SQLCommand.Connection, SQLCommand, SQLReader)
    End Try

    Return ResultList
  End Function

  ''' <summary>
  ''' Returns the values for ID whose Datum lies in the range, inclusive at both ends because of
  ''' BETWEEN, oldest first. An unknown value type returns the empty list before any query runs.
  ''' </summary>
  Public Overrides Function LoadAllWerteByDataKonfigAndREALTime(ID As Long, Von As Date, Bis As Date) As List(Of clsValueDate)
    Dim ResultList As New List(Of clsValueDate)
    Dim SQLCommand As New SqliteCommand
    Dim SQLReader As SqliteDataReader = Nothing

    Try
      Dim DType = getValueTypDataKonfigFromID(ID)
      Dim TableName As String = TableNames.GetHistoryDBNameByType(DType)

      Dim sql As New System.Text.StringBuilder
      sql.Append("SELECT refID, Datum, ")
      Select Case DType
        Case clsDataKonfig.DataKonfigTyp._Integer
          ' Integer values are stored scaled and divided here by 10 to the power of getDez(ID).
          ' For example, Wert 1234 with getDez 2 gives 12.34.
          sql.Append("CAST(Wert / POWER(10, ").Append(getDez(ID)).Append(") as ").Append(NumericDatatype).Append(")")

        Case clsDataKonfig.DataKonfigTyp._Bool
          sql.Append("CAST(Wert as ").Append(NumericDatatype).Append(")")

        Case clsDataKonfig.DataKonfigTyp._Numeric
          sql.Append("Wert")

        Case clsDataKonfig.DataKonfigTyp._String
          sql.Append("Wert")

        Case clsDataKonfig.DataKonfigTyp._DateTime
          sql.Append("Wert")
        Case Else
          Return ResultList
      End Select

      ' The alias Wert2 gives the computed expression a single column name that the reader can use
      ' for every type.
      sql.Append(" as Wert2 ")
      sql.Append("FROM ").Append(TableName).Append(" ")
      sql.Append("WHERE refID=@ID").Append(" ")
      sql.Append("AND (Datum BETWEEN @VONDATE AND @BISDATE) ORDER BY DATUM ASC")
      SQLCommand.CommandText = sql.ToString
      SQLCommand.Parameters.Clear()
      SQLCommand.Parameters.AddWithValue("@ID", ID)
      SQLCommand.Parameters.AddWithValue("@VONDATE", Von)
      SQLCommand.Parameters.AddWithValue("@BISDATE", Bis)

      Dim IsValueNumeric As Boolean

      SQLReader = DoSQLExecuteReader(SQLCommand.CommandText, SQLCommand, DBConnectionType.History)

      Dim TypeOfValue As clsDataKonfig.DataKonfigTyp = getValueTypDataKonfigFromID(ID)
      Dim AktWert As New clsValueDate

      While (SQLReader.Read)
        AktWert = New clsValueDate

        If (Not IsDBNull(SQLReader("refID"))) Then AktWert.refID = Convert.ToInt32(SQLReader("refID"))
        If (Not IsDBNull(SQLReader("Datum"))) Then AktWert.Datum = Convert.ToDateTime(SQLReader("Datum"))
        If (Not IsDBNull(SQLReader("Wert2"))) Then
          Select Case TypeOfValue
            Case clsDataKonfig.DataKonfigTyp._Integer
              AktWert.WertNumeric = Convert.ToDouble(SQLReader("Wert2"))
              ' If the scaled value comes back as a floating-point number, Convert.ToInt32 rounds
              ' it to the nearest integer with ties to even, so 12.34 becomes 12 and 12.5 becomes
              ' 12.
              AktWert.WertInt = Convert.ToInt32(SQLReader("Wert2"))

            Case clsDataKonfig.DataKonfigTyp._Bool
              AktWert.WertNumeric = Convert.ToDouble(SQLReader("Wert2"))
              ' Only the exact text "1" counts as true; any other text, including "1.0", gives 0.
              AktWert.WertBool = If((SQLReader("Wert2").ToString() = "1"), 1, 0)

            Case clsDataKonfig.DataKonfigTyp._Numeric
              AktWert.WertNumeric = Convert.ToDouble(SQLReader("Wert2"))

            Case clsDataKonfig.DataKonfigTyp._String
              ' Double.TryParse uses the current culture and sets WertNumeric to 0 when the text
              ' is not a number, so WertNumeric is always set and WertText keeps the original
              ' text.
              IsValueNumeric = Double.TryParse(SQLReader("Wert2").ToString(), AktWert.WertNumeric) ' prüfen ob Zahl oder Text ergibt
              AktWert.WertText = SQLReader("Wert2").ToString

            Case clsDataKonfig.DataKonfigTyp._DateTime
              Dim IsValidDate As Boolean
              Dim NewDat As Date
              ' If the text cannot be parsed as a date, WertNumeric and WertDateTime keep their
              ' defaults. If it can, the tick count serves as the numeric value.
              IsValidDate = Date.TryParse(SQLReader("Wert2").ToString(), NewDat)

              If (IsValidDate) Then
                AktWert.WertNumeric = NewDat.Ticks
                AktWert.WertDateTime = NewDat
              End If
          End Select
        End If
        ResultList.Add(AktWert)
      End While
    Catch ex As Exception
      LogError(ex, True, False)
    Finally
      ReleaseSqliteObjects(SQLCommand.Connection, SQLCommand, SQLReader)
    End Try

    Return ResultList
  End Function

  ''' <summary>
  ''' Builds one CSV text for several IDs: a header "Datum;name0;name1..." followed by one line per
  ''' timestamp. Each ID gets a subquery aliased T0, T1, and so on. These are full-outer-joined on
  ''' Datum, and the outer SELECT joins the first non-null date and every value with ';'.
  ''' </summary>
  Public Overrides Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(IDs() As Long, Von As Date, Bis As Date) As String
    Dim ResultString As New Text.StringBuilder
    Dim SQLCommand As New SqliteCommand
    Dim SQLReader As SqliteDataReader = Nothing

    Try
      SQLCommand.Connection = GetNewSqliteConnection(DBConnectionType.History, True, "")

      Dim CoaleseDatumSelect As Text.StringBuilder = CreateCoalesceDatumBuilder(IDs)
      Dim Sql As New Text.StringBuilder
      Dim WertSelect As New Text.StringBuilder
      Dim TableSelect As New Text.StringBuilder
      Dim FullJoinSelect As New Text.StringBuilder

      ResultString.Append("Datum")

      WertSelect.Append(CoaleseDatumSelect)

      For idx As Integer = 0 To IDs.Length - 1
        Dim DType = getValueTypDataKonfigFromID(IDs(idx))
        Dim TableName As String = TableNames.GetHistoryDBNameByType(DType)

        If (idx <> 0) Then
          TableSelect.Append(", ")
          FullJoinSelect.Append(" FULL OUTER JOIN ")
        End If
        ' The column caption is the sName of the cached configuration with this ID. First throws
        ' if the ID is not in the cache, and the error is logged, so the header already built is
        ' returned without any data lines.
        ResultString.Append(";").Append(_newDataConfigCache.Values.First(Function(k) k.ID = IDs(idx)).sName)

        ' A missing value becomes a single space, and decimal points become commas. For example,
        ' 12.5 is written as 12,5.
        WertSelect.Append("||';'||REPLACE(COALESCE(Wert").Append(idx).Append(",' '),'.',',')")
        TableSelect.Append("T").Append(idx).Append(".Datum as Datum").Append(idx).Append(", ").Append("T").Append(idx).Append(".Wert as Wert").Append(idx)
        ' IDs are Long, so they are written into the SQL as plain digits, while the date range
        ' stays bound as parameters shared by all subqueries.
        FullJoinSelect.Append("(").Append("SELECT * FROM ").Append(TableName).Append(" ").Append("WHERE refID=").Append(IDs(idx)).Append(" ").Append("And (Datum BETWEEN @VONDATE AND @BISDATE)").Append(" ").Append("ORDER BY Datum asc)").Append(" ").Append("T").Append(idx)
        ' Every later subquery joins on T0.Datum only. As a result, rows that T1 and T2 share at a
        ' time missing from T0 do not merge and appear as separate lines.
        If (idx <> 0) Then FullJoinSelect.Append(" ON T0.Datum=T").Append(idx).Append(".Datum")
      Next

      ResultString.AppendLine()
      Sql.Append("SELECT ").Append(WertSelect).Append(" as Txt FROM (SELECT ")
      Sql.Append(TableSelect).Append(" FROM ")
      Sql.Append(FullJoinSelect)
      Sql.Append(")")
      SQLCommand.CommandText = Sql.ToString
      SQLCommand.Parameters.Clear()
      SQLCommand.Parameters.AddWithValue("@VONDATE", Von)
      SQLCommand.Parameters.AddWithValue("@BISDATE", Bis)

      SQLReader = SQLCommand.ExecuteReader()

      While (SQLReader.Read)
        If (Not IsDBNull(SQLReader("Txt"))) Then
          ResultString.Append(Convert.ToString(SQLReader("Txt"))).AppendLine()
        End If
      End While
    Catch ex As Exception
      LogError(ex, True, False)
    Finally
      ReleaseSqliteObjects(SQLCommand.Connection, SQLCommand, SQLReader)
    End Try

    Return ResultString.ToString
  End Function

  ''' <summary>
  ''' Returns CSV text for one ID with the header "refID;Datum;Wert". Each line joins refID, Datum
  ''' and the value with ';' in SQL, with Integer values scaled by getDez and decimal points turned
  ''' into commas for Integer, Bool and Numeric.
  ''' </summary>
  Public Overrides Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(ID As Long, Von As Date, Bis As Date) As String
    Dim resultText As New Text.StringBuilder
    Dim SQLCommand As New SqliteCommand
    Dim SQLReader As SqliteDataReader = Nothing

    Try
      Dim DType = getValueTypDataKonfigFromID(ID)
      Dim TableName As String = TableNames.GetHistoryDBNameByType(DType)

      Dim sql As New Text.StringBuilder

      sql.Append("SELECT refID||';'||DATUM||';'||")
      ' A type with no case here leaves the expression ending in '||', so the statement fails, the
      ' error is logged and only the header line is returned.
      Select Case DType
        Case clsDataKonfig.DataKonfigTyp._Integer
          sql.Append("(REPLACE(CAST(Wert / POWER(10, ").Append(getDez(ID)).Append(") as ").Append(NumericDatatype).Append("),'.',','))")

        Case clsDataKonfig.DataKonfigTyp._Bool
          sql.Append("(REPLACE(CAST(Wert as ").Append(NumericDatatype).Append("),'.',','))")

        Case clsDataKonfig.DataKonfigTyp._Numeric
          sql.Append("REPLACE(Wert,'.',',')")

        Case clsDataKonfig.DataKonfigTyp._String
          sql.Append("Wert")

        Case clsDataKonfig.DataKonfigTyp._DateTime
          sql.Append("Wert")
      End Select

      sql.Append(" as Txt ")
      sql.Append("FROM ").Append(TableName).Append(" ")
      sql.Append("WHERE refID=@ID ")
      sql.Append("AND (Datum BETWEEN @VONDATE AND @BISDATE) ")
      sql.Append("ORDER BY DATUM ASC")
      SQLCommand.CommandText = sql.ToString
      SQLCommand.Parameters.Clear()
      SQLCommand.Parameters.AddWithValue("@ID", ID)
      SQLCommand.Parameters.AddWithValue("@VONDATE", Von)
      SQLCommand.Parameters.AddWithValue("@BISDATE", Bis)

      ' The header is added before the query runs, so it is present even when reading fails.
      resultText.Append("refID;Datum;Wert").AppendLine()

      SQLReader = DoSQLExecuteReader(SQLCommand.CommandText, SQLCommand, DBConnectionType.History)
      While (SQLReader.Read)
        ' In SQLite, concatenating with NULL gives NULL, so a row whose Wert is NULL produces a
        ' NULL Txt and is skipped.
        If (Not IsDBNull(SQLReader("Txt"))) Then
          resultText.Append(Convert.ToString(SQLReader("Txt"))).AppendLine()
        End If
      End While
    Catch ex As Exception
      LogError(ex, True, False)
    Finally
      ReleaseSqliteObjects(SQLCommand.Connection, SQLCommand, SQLReader)
    End Try

    Return resultText.ToString
  End Function

  ''' <summary>
  ''' For three IDs this builds "COALESCE(Datum0,Datum1,Datum2,' ')". The trailing space literal
  ''' means a joined row without any date still yields text. For an empty array, only "COALESCE('
  ''' ')" remains.
  ''' </summary>
  Private Function CreateCoalesceDatumBuilder(ids() As Long) As Text.StringBuilder
    Dim CoalesceSql As New Text.StringBuilder
    CoalesceSql.Append("COALESCE(")

    For idx As Integer = 0 To ids.Length - 1
      CoalesceSql.Append("Datum").Append(idx).Append(",")
    Next
    CoalesceSql.Append("' ')")

    Return CoalesceSql
  End Function

  ''' <summary>
  ''' Returns the most recent values for ID, newest first. A TOP above 0 keeps only that many rows,
  ''' while 0 or less returns all of them. Integer values are read unscaled here, unlike in the
  ''' time-range methods.
  ''' </summary>
  Public Overrides Function LoadWerteByDataKonfigAndTop(ID As Long, Optional TOP As Long = 0) As ObservableCollection(Of clsWertMig)
    Dim ResultList As New ObservableCollection(Of clsWertMig)
    Dim SQLCommand As New SqliteCommand
    Dim SQLReader As SqliteDataReader = Nothing

    Try

      Dim DType = getValueTypDataKonfigFromID(ID)
      Dim TableName As String = TableNames.GetHistoryDBNameByType(DType)
      SQLCommand.Connection = GetNewSqliteConnection(DBConnectionType.History, True, "")
      Dim sql As New Text.StringBuilder
      sql.Append("SELECT * ")
      sql.Append("FROM ").Append(TableName).Append(" ")
      sql.Append("WHERE refID=@ID ")
      sql.Append("ORDER BY Datum desc ")
      If (TOP > 0) Then
        sql.Append("LIMIT @TOPN").Append(" ")
      End If
      SQLCommand.CommandText = sql.ToString()
      SQLCommand.Parameters.Clear()
      SQLCommand.Parameters.AddWithValue("@ID", ID)
      If (TOP > 0) Then SQLCommand.Parameters.AddWithValue("@TOPN", TOP)

      SQLReader = SQLCommand.ExecuteReader()

      Dim AktWert As New clsWertMig

      While (SQLReader.Read)
        AktWert = New clsWertMig
        If (Not IsDBNull(SQLReader("Datum"))) Then AktWert.Datum = Convert.ToDateTime(SQLReader("Datum"))
        If (Not IsDBNull(SQLReader("Wert"))) Then
          ' Wert receives a value whose .NET type depends on DType: Integer for Integer and Bool,
          ' Double, String or Date.
          Select Case DType
            Case clsDataKonfig.DataKonfigTyp._Integer
              AktWert.Wert = Convert.ToInt32(SQLReader("Wert"))
            Case clsDataKonfig.DataKonfigTyp._Bool
              AktWert.Wert = Convert.ToInt32(SQLReader("Wert"))
            Case clsDataKonfig.DataKonfigTyp._Numeric
              AktWert.Wert = Convert.ToDouble(SQLReader("Wert"))
            Case clsDataKonfig.DataKonfigTyp._String
              AktWert.Wert = Convert.ToString(SQLReader("Wert"))
            Case clsDataKonfig.DataKonfigTyp._DateTime
              AktWert.Wert = Convert.ToDateTime(SQLReader("Wert"))
          End Select
        End If
        ResultList.Add(AktWert)
      End While
    Catch ex As Exception
      LogError(ex, True, False)
    Finally
      ReleaseSqliteObjects(SQLCommand.Connection, SQLCommand, SQLReader)
    End Try

    Return ResultList
  End Function

End Class
