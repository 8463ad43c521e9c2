' Reads and writes the history and API-configuration tables of the SQLite backend, overriding
' members of the shared database base class. The history methods build SQL against the numeric and
' integer history tables on a history connection. Those SQL strings are either handed to
' HandleFormattedHistoryValueQuery or run directly to prune old rows or fill config objects with
' values. The API-configuration methods upsert, list and delete class and method definitions and
' look up API keys on a config connection. Every method opens its own connection and releases it
' through ReleaseSqliteObjects. Errors are logged rather than thrown, so callers get an empty or
' partial result, 0 or -1 instead of an exception.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Text
Imports Microsoft.Data.Sqlite
Imports SiMon_Classes

Partial Public Class SQLDBHandlingSQLite
    Inherits SIMON.SQLDBHandlingBase

    ''' <summary>
    ''' Sums the values per hour of day for one data point between Von and Bis, bucketed according
    ''' to Modus. Only numeric data points produce rows; any other type returns an empty list. Any
    ''' exception, including the unsupported-mode one below, is logged and swallowed, and the list
    ''' built up to that point is returned.
    ''' </summary>
    Public Overrides Function LoadFormattedHistoryByDKIDWithinTimeframe(ID As Long, Modus As clsLastgang.CalculationMode, Von As Date, Bis As Date) As List(Of LastgangHistoryValue)
        Dim result As New List(Of LastgangHistoryValue)

        Try
            ' Resolves the data point's value type first, because only the numeric history table
            ' is queried here.
            Dim valueTyp As clsDataKonfig.DataKonfigTyp = getValueTypDataKonfigFromID(ID)

            If valueTyp = clsDataKonfig.DataKonfigTyp._Numeric Then
                Dim valueTypeTable As String = SIMON.TableNames.GetHistoryDBNameByType(clsDataKonfig.DataKonfigTyp._Numeric)
                ' The hour and weekday expressions come from the base class so the GROUP BY
                ' columns match the engine's date functions; they are reused as column aliases
                ' Stunde and Wochentag.
                Dim hourPart = GetExtractFromSqlBuilder(ExtractParameter.Hour, "Datum")
                Dim weekdayPart = GetExtractFromSqlBuilder(ExtractParameter.Weekday, "Datum")
                Dim sqlAddHours As New StringBuilder()

                ' One row per weekday and hour pair, so up to 7 × 24 = 168 rows.
                ' HandleFormattedHistoryValueQuery's list is returned as is, without relabelling
                ' Weekday.
                If Modus = clsLastgang.CalculationMode.SevenDays24HoursPerWeek Then
                    sqlAddHours.Append("SELECT SUM(Wert) as Wertsumme, ").Append(hourPart).Append(" AS Stunde, ").Append(weekdayPart).Append(" AS Wochentag ")
                    sqlAddHours.Append("FROM ").Append(valueTypeTable).Append(" "c)
                    sqlAddHours.Append("WHERE refID=@ID ")
                    sqlAddHours.Append("AND (Datum BETWEEN '" & Von.ToString("yyyy-MM-dd HH:mm:ss") & "' AND '" & Bis.ToString("yyyy-MM-dd HH:mm:ss") & "') ")
                    sqlAddHours.Append("GROUP BY Wochentag, Stunde ")
                    sqlAddHours.Append("ORDER BY Wochentag, Stunde ")

                    Return HandleFormattedHistoryValueQuery(ID, sqlAddHours.ToString(), Modus)

                ElseIf Modus = clsLastgang.CalculationMode.ThreeDays24HoursPerWeek Then
                    'Sun
                    Dim res As New List(Of LastgangHistoryValue)
                    ' Same query as the seven-day mode but restricted to weekday value 0. The rows
                    ' are then relabelled as bucket 0 of the three-bucket result.
                    sqlAddHours.Append("SELECT SUM(Wert) as Wertsumme, ").Append(hourPart).Append(" AS Stunde, ").Append(weekdayPart).Append(" AS Wochentag ")
                    sqlAddHours.Append("FROM ").Append(valueTypeTable).Append(" "c)
                    sqlAddHours.Append("WHERE refID=@ID ")
                    sqlAddHours.Append("AND ").Append(weekdayPart).Append(" = 0 ")
                    sqlAddHours.Append("AND (Datum BETWEEN '" & Von.ToString("yyyy-MM-dd HH:mm:ss") & "' AND '" & Bis.ToString("yyyy-MM-dd HH:mm:ss") & "') ")
                    sqlAddHours.Append("GROUP BY Wochentag, Stunde ")
                    sqlAddHours.Append("ORDER BY Wochentag, Stunde ")
                    ' Results of the three sub-queries are appended to result in order: bucket 0,
                    ' then 1, then 2, each ordered by hour. Callers can rely on that ordering.
                    res = HandleFormattedHistoryValueQuery(ID, sqlAddHours.ToString(), Modus)
                    For Each values In res
                        values.Weekday = 0
                        result.Add(values)
                    Next

                    'Mo-Fr
                    sqlAddHours.Clear()
                    ' The inner query sums per weekday and hour, and the outer query adds those
                    ' sums across weekdays 1–5 per hour. Example: Monday 08:00 sum 10 and Tuesday
                    ' 08:00 sum 12 give one row with Stunde 8 and Wertsumme 22.
                    sqlAddHours.Append("SELECT SUM(TmpWertsumme) AS Wertsumme, Stunde ")
                    sqlAddHours.Append("FROM ( ")
                    sqlAddHours.Append("  SELECT SUM(Wert) as TmpWertsumme, ").Append(hourPart).Append(" AS Stunde, ").Append(weekdayPart).Append(" AS Wochentag ")
                    sqlAddHours.Append("  FROM ").Append(valueTypeTable).Append(" "c)
                    sqlAddHours.Append(" WHERE refID=@ID ")
                    sqlAddHours.Append(" AND (")
                    sqlAddHours.Append("     ").Append(weekdayPart).Append(" = 1 ")
                    sqlAddHours.Append("         OR ").Append(weekdayPart).Append(" = 2 ")
                    sqlAddHours.Append("         OR ").Append(weekdayPart).Append(" = 3 ")
                    sqlAddHours.Append("         OR ").Append(weekdayPart).Append(" = 4 ")
                    sqlAddHours.Append("         OR ").Append(weekdayPart).Append(" = 5 ")
                    sqlAddHours.Append(" ) ")
                    sqlAddHours.Append(" AND (Datum BETWEEN '" & Von.ToString("yyyy-MM-dd HH:mm:ss") & "' AND '" & Bis.ToString("yyyy-MM-dd HH:mm:ss") & "') ")

                    sqlAddHours.Append("  GROUP BY Wochentag, Stunde ")
                    sqlAddHours.Append("  ORDER BY Wochentag, Stunde ")
                    sqlAddHours.Append(") ")
                    sqlAddHours.Append("GROUP BY Stunde ")
                    sqlAddHours.Append("ORDER BY Stunde ")
                    ' Rows from the combined weekday query carry no per-day weekday, so they are
                    ' all assigned bucket 1.
                    res = HandleFormattedHistoryValueQuery(ID, sqlAddHours.ToString(), Modus)
                    For Each values In res
                        values.Weekday = 1
                        result.Add(values)
                    Next

                    'Sa
                    sqlAddHours.Clear()
                    ' Weekday value 6 is queried alone and its rows become bucket 2, the last part
                    ' of the three-bucket result.
                    sqlAddHours.Append("SELECT SUM(Wert) as Wertsumme, ").Append(hourPart).Append(" AS Stunde, ").Append(weekdayPart).Append(" AS Wochentag ")
                    sqlAddHours.Append("FROM ").Append(valueTypeTable).Append(" "c)
                    sqlAddHours.Append("WHERE refID=@ID ")
                    sqlAddHours.Append("AND ").Append(weekdayPart).Append(" = 6 ")
                    sqlAddHours.Append("AND (Datum BETWEEN '" & Von.ToString("yyyy-MM-dd HH:mm:ss") & "' AND '" & Bis.ToString("yyyy-MM-dd HH:mm:ss") & "') ")
                    sqlAddHours.Append("GROUP BY Wochentag, Stunde ")
                    sqlAddHours.Append("ORDER BY Wochentag, Stunde ")
                    res = HandleFormattedHistoryValueQuery(ID, sqlAddHours.ToString(), Modus)
                    For Each values In res
                        values.Weekday = 2
                        result.Add(values)
                    Next
                ElseIf Modus = clsLastgang.CalculationMode.OneDay24HoursPerWeek Then

                    Dim res As New List(Of LastgangHistoryValue)

                    ' No weekday column is selected here, so every day in the range falls into the
                    ' same 24 hourly sums, all labelled weekday 0.
                    sqlAddHours.Append("Select  SUM(Wert) As Wertsumme, ").Append(hourPart).Append(" As Stunde ")
                    sqlAddHours.Append("From ").Append(valueTypeTable).Append(" "c)
                    sqlAddHours.Append("WHERE refID=@ID ")
                    sqlAddHours.Append("AND (Datum BETWEEN '" & Von.ToString("yyyy-MM-dd HH:mm:ss") & "' AND '" & Bis.ToString("yyyy-MM-dd HH:mm:ss") & "') ")
                    sqlAddHours.Append("Group By Stunde ")
                    sqlAddHours.Append("Order By Stunde ")

                    res = HandleFormattedHistoryValueQuery(ID, sqlAddHours.ToString(), Modus)

                    For Each values In res
                        values.Weekday = 0
                        result.Add(values)
                    Next

                Else
                    ' Reached only for an unrecognised mode. The Catch below turns it into a
                    ' logged error and an empty result.
                    Throw New InvalidOperationException($"Mode {Modus} not supported")
                End If
            End If

        Catch ex As Exception
            LogError(ex, True, False)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Keeps only the newest valuesToKeep rows of one data point in valueTable and deletes the
    ''' rest. Returns the number of deleted rows, or 0 if the statement fails.
    ''' </summary>
    Public Overrides Function DeleteHistoryValuesForDBCleaner(ID As Long, valueTable As String, valuesToKeep As Long) As Integer
        Dim result As Integer = 0
        Dim command As New SqliteCommand
        Try
            command.Connection = GetNewSqliteConnection(DBConnectionType.History, True, "")
            ' The sub-select returns the Datum of the row just past the ones to keep. Example:
            ' valuesToKeep 3 and dates d1<d2<d3<d4<d5 in descending order gives offset 3 → d2, so
            ' d1 and d2 are deleted and three rows remain. With valuesToKeep or fewer rows the
            ' sub-select yields NULL, the comparison is never true and nothing is deleted. Rows
            ' sharing the boundary date are deleted with it.
            command.CommandText &= "DELETE FROM " & valueTable & " WHERE DATUM <= ( SELECT DATUM FROM " & valueTable & " WHERE refid=@ID ORDER BY DATUM DESC LIMIT 1 OFFSET @valuesToKeep) AND refid=@ID"
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@ID", ID)
            command.Parameters.AddWithValue("@valuesToKeep", valuesToKeep)
            result = command.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        ' Runs after the Try block, so the connection is released whether or not the delete threw.
        ReleaseSqliteObjects(command.Connection, command, Nothing)
        Return result
    End Function

    ''' <summary>
    ''' Returns all numeric and integer data configs. Each one that has a history row at exactly
    ''' _datum gets that value stored in slot 1 of its last-value arrays, along with the timestamp.
    ''' </summary>
    Public Overrides Function LoadDataKonfigByDatum(_datum As Date) As BlockingCollection(Of clsDataKonfig)

        Dim dataKonfigList As New BlockingCollection(Of clsDataKonfig)
        Dim command As New SqliteCommand
        Dim reader As SqliteDataReader = Nothing

        Try
            ' Starts from the full config set and keeps only numeric and integer types. These are
            ' the only types that have history tables queried below.
            Dim dataKonfig = LoadDataKonfig(Nothing)

            For Each value In dataKonfig.Values.Where(Function(x) x.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric _
                OrElse x.valuetyp = clsDataKonfig.DataKonfigTyp._Integer)

                dataKonfigList.Add(value)
            Next

            command.Connection = GetNewSqliteConnection(DBConnectionType.History, True, "")

            ' Matches Datum by equality, so only rows stored at exactly this timestamp are picked
            ' up.
            command.CommandText = String.Format("SELECT * FROM {0} WHERE Datum=@Datum", SIMON.TableNames.GetHistoryDBNameByType(clsDataKonfig.DataKonfigTyp._Numeric))
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@Datum", _datum)

            reader = command.ExecuteReader()

            While reader.Read()

                ' Rows without a value are skipped, leaving the config's slot 1 untouched.
                If IsDBNull(reader.Item("Wert")) Then
                    Continue While
                End If

                ' Linear search of the collected configs for each row. Rows whose refID has no
                ' matching config are ignored.
                Dim item = dataKonfigList.FirstOrDefault(Function(x) x.ID = CLng(reader.Item("refID")))
                If item IsNot Nothing Then
                    item.lastvaluenumeric(1) = CDbl(reader.Item("Wert"))
                    item.lastvalueupdate(1) = _datum
                End If

            End While

            ' The first reader is closed before the same command runs the second query. The @Datum
            ' parameter stays attached and is reused.
            reader.Close()

            command.CommandText = String.Format("SELECT * FROM {0} WHERE Datum=@Datum", SIMON.TableNames.GetHistoryDBNameByType(clsDataKonfig.DataKonfigTyp._Integer))
            reader = command.ExecuteReader()

            While reader.Read()

                If IsDBNull(reader.Item("Wert")) Then
                    Continue While
                End If

                Dim item = dataKonfigList.FirstOrDefault(Function(x) x.ID = CLng(reader.Item("refID")))
                If item IsNot Nothing Then
                    ' Integer history values go into lastvalueint instead of lastvaluenumeric.
                    ' lastvalueupdate(1) is shared by both types.
                    item.lastvalueint(1) = CLng(reader.Item("Wert"))
                    item.lastvalueupdate(1) = _datum
                End If

            End While

        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        ReleaseSqliteObjects(command.Connection, command, reader)

        Return dataKonfigList

    End Function

    ''' <summary>
    ''' Upserts one API class definition. It tries an UPDATE by ID first and INSERTs a new row if no
    ''' row matched. Returns the affected row count, or -1 after logging an error.
    ''' </summary>
    Public Overrides Function schreibeConfigApiClass(ByVal Config As clsConfigApiClass) As Integer
        Dim sqliteCmd As New SqliteCommand

        Try
            sqliteCmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            sqliteCmd.CommandText = String.Format("UPDATE {0} set sname=@sname, class_body=@class_body where id=@id", "TCONFIGAPICLASS")
            sqliteCmd.Parameters.Clear()
            sqliteCmd.Parameters.AddWithValue("@id", Config.ID)
            sqliteCmd.Parameters.AddWithValue("@class_body", Config.ClassBody)
            sqliteCmd.Parameters.AddWithValue("@sname", Config.ClassName)

            ' Zero affected rows means no row had this ID, for example a new object whose ID is
            ' not in the table yet.
            Dim _RowsEffected As Integer = sqliteCmd.ExecuteNonQuery

            If _RowsEffected = 0 Then
                ' The insert leaves out id, so the new row does not keep Config.ID. The leftover
                ' @id parameter is simply unused by this statement.
                sqliteCmd.CommandText = "INSERT INTO TCONFIGAPICLASS (sname, class_body) VALUES (@sname,@class_body)"
                _RowsEffected = sqliteCmd.ExecuteNonQuery
            End If

            Return _RowsEffected
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ' The Finally block runs even after the Return statements above, so the connection is
            ' always handed back.
            ReleaseSqliteObjects(sqliteCmd.Connection, sqliteCmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Same update-then-insert pattern as schreibeConfigApiClass, applied to API method definitions
    ''' and their active flag, return type and version range. Returns the affected row count, or -1
    ''' on error.
    ''' </summary>
    Public Overrides Function schreibeConfigApiMethod(ByVal Config As clsConfigApiMethod) As Integer
        Dim sqliteCmd As New SqliteCommand

        Try
            sqliteCmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            sqliteCmd.CommandText = String.Format("UPDATE {0} set sname=@sname, method_body=@method_body, returnvaluetype=@returnvaluetype, is_active=@is_active, minversion=@minversion, maxversion=@maxversion where id=@id", "TCONFIGAPIMETHOD")
            sqliteCmd.Parameters.Clear()
            sqliteCmd.Parameters.AddWithValue("@id", Config.ID)
            sqliteCmd.Parameters.AddWithValue("@method_body", Config.MethodBody)
            sqliteCmd.Parameters.AddWithValue("@returnvaluetype", Config.ReturnValueType)
            sqliteCmd.Parameters.AddWithValue("@is_active", Config.IsActive)
            sqliteCmd.Parameters.AddWithValue("@sname", Config.MethodName)
            sqliteCmd.Parameters.AddWithValue("@minversion", Config.MinVersion)
            sqliteCmd.Parameters.AddWithValue("@maxversion", Config.MaxVersion)

            ' No row with this ID was updated, so the definition is inserted as a new row. The
            ' stored ID is not set from Config.ID.
            Dim _RowsEffected As Integer = sqliteCmd.ExecuteNonQuery

            If _RowsEffected = 0 Then
                sqliteCmd.CommandText = "INSERT INTO TCONFIGAPIMETHOD (sname, method_body, returnvaluetype, is_active, minversion, maxversion) VALUES (@sname, @method_body, @returnvaluetype, @is_active, @minversion, @maxversion)"
                _RowsEffected = sqliteCmd.ExecuteNonQuery
            End If

            Return _RowsEffected
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(sqliteCmd.Connection, sqliteCmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Loads every API class row into a new collection. Columns that are NULL leave the
    ''' corresponding property at its default. On error the rows read so far are returned.
    ''' </summary>
    Public Overrides Function readConfigApiClassFromDB() As ObservableCollection(Of clsConfigApiClass)
        Dim _lst As New ObservableCollection(Of clsConfigApiClass)
        Dim sqliteCmd As New SqliteCommand
        Dim sqliteRD As SqliteDataReader = Nothing

        Try
            ' The connection is attached after the command text is set. The order does not matter
            ' as long as it happens before ExecuteReader.
            sqliteCmd.CommandText = String.Format("SELECT * FROM {0}", "TCONFIGAPICLASS")
            sqliteCmd.Parameters.Clear()
            sqliteCmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            Dim _Value As clsConfigApiClass
            sqliteRD = sqliteCmd.ExecuteReader
            While sqliteRD.Read
                _Value = New clsConfigApiClass
                If Not IsDBNull(sqliteRD.Item("id")) Then
                    _Value.ID = CLng(sqliteRD.Item("id"))
                End If
                If Not IsDBNull(sqliteRD.Item("sname")) Then
                    _Value.ClassName = sqliteRD.Item("sname").ToString
                End If
                If Not IsDBNull(sqliteRD.Item("class_body")) Then
                    _Value.ClassBody = sqliteRD.Item("class_body").ToString
                End If

                _lst.Add(_Value)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(sqliteCmd.Connection, sqliteCmd, sqliteRD)
        End Try
        Return _lst
    End Function

    ''' <summary>
    ''' Loads every API method row. Each column is copied only when it is not NULL, and is_active,
    ''' minversion and maxversion are converted to Integer. On error the rows read so far are
    ''' returned.
    ''' </summary>
    Public Overrides Function readConfigApiMethodFromDB() As ObservableCollection(Of clsConfigApiMethod)
        Dim _lst As New ObservableCollection(Of clsConfigApiMethod)
        Dim sqliteCmd As New SqliteCommand
        Dim sqliteRD As SqliteDataReader = Nothing

        Try
            sqliteCmd.CommandText = String.Format("SELECT * FROM {0}", "TCONFIGAPIMETHOD")
            sqliteCmd.Parameters.Clear()
            sqliteCmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            Dim _Value As clsConfigApiMethod
            sqliteRD = sqliteCmd.ExecuteReader
            While sqliteRD.Read
                _Value = New clsConfigApiMethod
                If Not IsDBNull(sqliteRD.Item("id")) Then
                    _Value.ID = CLng(sqliteRD.Item("id"))
                End If
                If Not IsDBNull(sqliteRD.Item("sname")) Then
                    _Value.MethodName = sqliteRD.Item("sname").ToString
                End If
                If Not IsDBNull(sqliteRD.Item("method_body")) Then
                    _Value.MethodBody = sqliteRD.Item("method_body").ToString
                End If
                If Not IsDBNull(sqliteRD.Item("returnvaluetype")) Then
                    _Value.ReturnValueType = sqliteRD.Item("returnvaluetype").ToString
                End If
                If Not IsDBNull(sqliteRD.Item("is_active")) Then
                    ' is_active is read back as an integer, mirroring how IsActive is written in
                    ' schreibeConfigApiMethod.
                    _Value.IsActive = CInt(sqliteRD.Item("is_active"))
                End If
                If Not IsDBNull(sqliteRD.Item("minversion")) Then
                    _Value.MinVersion = CInt(sqliteRD.Item("minversion"))
                End If
                If Not IsDBNull(sqliteRD.Item("maxversion")) Then
                    _Value.MaxVersion = CInt(sqliteRD.Item("maxversion"))
                End If

                _lst.Add(_Value)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(sqliteCmd.Connection, sqliteCmd, sqliteRD)
        End Try
        Return _lst
    End Function

    ''' <summary>
    ''' Deletes the API class row whose ID matches ApiClass.ID. Returns the number of deleted rows,
    ''' which is 0 when the ID is not present, or -1 on error.
    ''' </summary>
    Public Overrides Function DeleteSingleApiClassFromDB(ByVal ApiClass As clsConfigApiClass) As Integer
        Dim sqliteCmd As New SqliteCommand

        Try
            sqliteCmd.CommandText = String.Format("DELETE FROM {0} WHERE ID = @id", "TCONFIGAPICLASS")
            sqliteCmd.Parameters.Clear()
            sqliteCmd.Parameters.AddWithValue("@id", ApiClass.ID)
            sqliteCmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            Return sqliteCmd.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(sqliteCmd.Connection, sqliteCmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the API method row by ID. Returns 0 when nothing matched and -1 on error, with the
    ''' connection released in Finally either way.
    ''' </summary>
    Public Overrides Function DeleteSingleApiMethodFromDB(ApiMethod As clsConfigApiMethod) As Integer
        Dim sqliteCmd As New SqliteCommand

        Try
            sqliteCmd.CommandText = String.Format("DELETE FROM {0} WHERE ID = @id", "TCONFIGAPIMETHOD")
            sqliteCmd.Parameters.Clear()
            sqliteCmd.Parameters.AddWithValue("@id", ApiMethod.ID)
            sqliteCmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            Return sqliteCmd.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(sqliteCmd.Connection, sqliteCmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Builds the select over all API keys and lets ReadKeysFromCommand execute it and map the
    ''' rows. The result is wrapped in an ObservableCollection for binding.
    ''' </summary>
    Public Overrides Function ReadApiKeys() As ObservableCollection(Of clsApiKey)
        Dim sqliteCmd As New SqliteCommand
        sqliteCmd.CommandText = String.Format("SELECT * FROM {0}", "TAPIKEYS")

        Return New ObservableCollection(Of clsApiKey)(ReadKeysFromCommand(sqliteCmd))
    End Function

    ''' <summary>
    ''' Looks up a key by its GUID. Returns False when no row matches. Otherwise it stores the first
    ''' matching key in the ByRef argument and returns that key's own IsValid flag.
    ''' </summary>
    Public Overrides Function CheckApiKeyValid(keyValue As Guid,
                                                  ByRef key As clsApiKey) As Boolean
        Dim sqliteCmd As New SqliteCommand
        sqliteCmd.CommandText = String.Format("SELECT * FROM {0} WHERE apikey=@apikey", "TAPIKEYS")
        sqliteCmd.Parameters.Clear()
        ' Guid.ToString yields the 36-character lowercase hyphenated form, so the lookup only
        ' matches rows stored in that text form.
        sqliteCmd.Parameters.AddWithValue("@apikey", keyValue.ToString)

        Dim _lst As List(Of clsApiKey) = ReadKeysFromCommand(sqliteCmd).ToList

        ' When nothing matches, key is left as the caller passed it. When several rows match, only
        ' the first one returned is used.
        If _lst.Count < 1 Then
            Return False
        Else
            key = _lst(0)
            Return key.IsValid
        End If
    End Function

End Class
