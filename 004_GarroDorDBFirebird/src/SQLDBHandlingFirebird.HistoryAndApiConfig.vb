' Reads and writes the history value tables and the API configuration tables of a Firebird
' database, as overrides of SQLDBHandlingBase. The history methods turn numeric value rows into
' hourly load profiles grouped by weekday. They also prune old value rows per reference ID and
' fill data configurations with the values stored at one exact timestamp. The config methods
' upsert, list and delete API class and method definitions, and the key methods hand their queries
' to ReadKeysFromCommand. Methods that open a connection pick the history or config database
' through GetNewFBConnection and release their objects through ReleaseFBObjects. Methods with a
' Try block log failures through LogError instead of rethrowing and return what they have built so
' far, 0 or -1.
Imports System.Collections.Concurrent
Imports FirebirdSql.Data.FirebirdClient
Imports SiMon_Classes
Imports SIMON
Imports System.Collections.ObjectModel

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Loads the lastgang from the DB
    ''' </summary>
    Public Overrides Function LoadFormattedHistoryByDKIDWithinTimeframe(ID As Long, Modus As SiMon_Classes.clsLastgang.CalculationMode, Von As Date, Bis As Date) As List(Of LastgangHistoryValue)

        ' Collects the profile for the branches that relabel weekdays; the early return for
        ' non-numeric types and the seven-day branch bypass it.
        Dim history As New List(Of LastgangHistoryValue)
        Dim values As New List(Of String)
        ' Von and Bis go into the queries as invariant date literals.
        Dim vonText As String = Von.ToString("yyyy-MM-dd HH:mm:ss.ffff", Globalization.CultureInfo.InvariantCulture)
        Dim bisText As String = Bis.ToString("yyyy-MM-dd HH:mm:ss.ffff", Globalization.CultureInfo.InvariantCulture)

        Dim aConnection As FbConnection = Nothing

        Try

            ' Only numeric configurations are profiled here; any other value type ends the method
            ' at once with an empty list.
            Dim Typ As clsDataKonfig.DataKonfigTyp = MyBase.getValueTypDataKonfigFromID(ID)

            If Typ <> clsDataKonfig.DataKonfigTyp._Numeric Then Return history

            Dim CommandString As String = ""

            '#Ziel: Zeitspanne von Startdate bis Enddate; davon die Ränder des Startdates und Enddates wegschneiden
            'Barometrisch: 
            ' - Jeweils Tage gruppieren und Summe aus den von/bis Tagen ziehen
            'Arithmetisch: 
            ' Kompliziert: Liste aller Datums seit Startdate erstellen. Dann jeder n-te Tag auswählen und Durchschnitt bilden aus jedem Stunden-Mittelwert 
            ' Einfach: Es werden alle Durchschnittswerte für die Wochentage bestimmt und gemittelt. Aus den Mittelwerten der Wochentage
            '   wird der Durchschnitt gebildet

            If Modus = clsLastgang.CalculationMode.SevenDays24HoursPerWeek Then

                ' One summed value per weekday and hour pair, so a full week of data gives up to 7
                ' × 24 = 168 rows, ordered by weekday and then by hour.
                CommandString += "SELECT SUM(Wert) as Wertsumme, EXTRACT(HOUR FROM Datum) AS Stunde, EXTRACT(WEEKDAY FROM Datum) AS Wochentag "
                CommandString += "FROM TDataWerteNumeric "
                CommandString += "WHERE refID=@ID "
                ' BETWEEN includes both bounds, so rows stamped exactly at Von or Bis are counted.
                CommandString += "AND (Datum BETWEEN '" & vonText & "' AND '" & bisText & "') "
                CommandString += "GROUP BY Wochentag, Stunde "
                CommandString += "ORDER BY Wochentag, Stunde "

                ' The query result goes straight to the caller, without the fixed Weekday labels
                ' that the other modes assign.
                Return HandleFormattedHistoryValueQuery(ID, CommandString, Modus)

            ElseIf Modus = clsLastgang.CalculationMode.ThreeDays24HoursPerWeek Then

                ' Three separate queries fill history in a fixed order, each group tagged with
                ' Weekday 0, 1 or 2, giving up to 3 × 24 values.
                Dim tmp As New List(Of LastgangHistoryValue)

                'Samstage
                CommandString += "SELECT SUM(Wert) as Wertsumme, EXTRACT(HOUR FROM Datum) AS Stunde, EXTRACT(WEEKDAY FROM Datum) AS Wochentag "
                CommandString += "FROM TDataWerteNumeric "
                CommandString += "WHERE refID=@ID "
                ' Only rows with WEEKDAY 0 are summed, one sum per hour, and their items get
                ' Weekday 0 below.
                CommandString += "AND EXTRACT(WEEKDAY FROM Datum) = 0 "
                CommandString += "AND (Datum BETWEEN '" & vonText & "' AND '" & bisText & "') "
                CommandString += "GROUP BY Wochentag, Stunde "
                CommandString += "ORDER BY Wochentag, Stunde "

                tmp = HandleFormattedHistoryValueQuery(ID, CommandString, Modus)
                For Each item In tmp
                    item.Weekday = 0
                    history.Add(item)
                Next

                'Werktage
                CommandString = ""
                ' The inner query sums each hour per weekday for WEEKDAY 1 to 5, and the outer
                ' query adds those five sums per hour. For example, hour 8 with daily sums 10, 12,
                ' 11, 9 and 13 yields 55. No division takes place, so the value is a total, not an
                ' average.
                CommandString += "SELECT SUM(TmpWertsumme) AS Wertsumme, Stunde "
                CommandString += "FROM ( "
                CommandString += "  SELECT SUM(Wert) as TmpWertsumme, EXTRACT(HOUR FROM Datum) AS Stunde, EXTRACT(WEEKDAY FROM Datum) AS Wochentag "
                CommandString += "  FROM TDataWerteNumeric "
                CommandString += "    WHERE refID=@ID "
                CommandString += "    AND ("
                CommandString += "        EXTRACT(WEEKDAY FROM datum) = 1 "
                CommandString += "            OR EXTRACT(WEEKDAY FROM datum) = 2 "
                CommandString += "            OR EXTRACT(WEEKDAY FROM datum) = 3 "
                CommandString += "            OR EXTRACT(WEEKDAY FROM datum) = 4 "
                CommandString += "            OR EXTRACT(WEEKDAY FROM datum) = 5 "
                CommandString += "    ) "
                CommandString += "    AND (Datum BETWEEN '" & vonText & "' AND '" & bisText & "') "

                CommandString += "  GROUP BY Wochentag, Stunde "
                CommandString += "  ORDER BY Wochentag, Stunde "
                CommandString += ") "
                CommandString += "GROUP BY Stunde "
                CommandString += "ORDER BY Stunde "

                ' The outer query returns no weekday column, so the group label 1 is set here on
                ' every item.
                tmp = HandleFormattedHistoryValueQuery(ID, CommandString, Modus)
                For Each item In tmp
                    item.Weekday = 1
                    history.Add(item)
                Next

                'Sonntage
                CommandString = ""
                CommandString += "SELECT SUM(Wert) as Wertsumme, EXTRACT(HOUR FROM Datum) AS Stunde, EXTRACT(WEEKDAY FROM Datum) AS Wochentag "
                CommandString += "FROM TDataWerteNumeric "
                CommandString += "WHERE refID=@ID "
                ' Only WEEKDAY 6 rows are summed here, and their items are tagged Weekday 2, which
                ' places them after the other two groups.
                CommandString += "AND EXTRACT(WEEKDAY FROM Datum) = 6 "
                CommandString += "AND (Datum BETWEEN '" & vonText & "' AND '" & bisText & "') "
                CommandString += "GROUP BY Wochentag, Stunde "
                CommandString += "ORDER BY Wochentag, Stunde "

                tmp = HandleFormattedHistoryValueQuery(ID, CommandString, Modus)
                For Each item In tmp
                    item.Weekday = 2
                    history.Add(item)
                Next

            ElseIf Modus = clsLastgang.CalculationMode.ThreeDays24HoursPerWeek Then

                Dim tmp As New List(Of LastgangHistoryValue)
                Dim item As LastgangHistoryValue

                Dim CommandStringWeekday As String = CommandString

                'Samstage
                CommandStringWeekday += "SELECT SUM(Wert) as Wertsumme, EXTRACT(HOUR FROM Datum) AS Stunde, EXTRACT(WEEKDAY FROM Datum) AS Wochentag "
                CommandStringWeekday += "FROM TDataWerteNumeric "
                CommandStringWeekday += "WHERE refID=@ID "
                CommandStringWeekday += "AND EXTRACT(WEEKDAY FROM Datum) = 0 "
                CommandStringWeekday += "AND (Datum BETWEEN '" & vonText & "' AND '" & bisText & "') "
                CommandStringWeekday += "GROUP BY Wochentag, Stunde "
                CommandStringWeekday += "ORDER BY Wochentag, Stunde "

                tmp = HandleFormattedHistoryValueQuery(ID, CommandStringWeekday, Modus)
                For Each item In tmp
                    item.Weekday = 0
                    history.Add(item)
                Next

                'Sonntage
                CommandStringWeekday = CommandString
                CommandStringWeekday += "SELECT SUM(Wert) as Wertsumme, EXTRACT(HOUR FROM Datum) AS Stunde, EXTRACT(WEEKDAY FROM Datum) AS Wochentag "
                CommandStringWeekday += "FROM TDataWerteNumeric "
                CommandStringWeekday += "WHERE refID=@ID "
                CommandStringWeekday += "AND EXTRACT(WEEKDAY FROM Datum) = 6 "
                CommandStringWeekday += "AND (Datum BETWEEN '" & vonText & "' AND '" & bisText & "') "
                CommandStringWeekday += "GROUP BY Wochentag, Stunde "
                CommandStringWeekday += "ORDER BY Wochentag, Stunde "

                tmp = HandleFormattedHistoryValueQuery(ID, CommandStringWeekday, Modus)
                For Each item In tmp
                    item.Weekday = -1
                    history.Add(item)
                Next

                'Werktage
                Dim tmpWertsumme As String
                Dim tmpStunde As String
                Dim tmpResult As New ConcurrentDictionary(Of String, LastgangHistoryValue)

                CommandStringWeekday = CommandString

                CommandStringWeekday += "SELECT SUM(Wert) as Wertsumme, EXTRACT(HOUR FROM Datum) AS Stunde, EXTRACT(WEEKDAY FROM Datum) AS Wochentag "
                CommandStringWeekday += "FROM TDataWerteNumeric "
                CommandStringWeekday += "WHERE refID=@ID "
                CommandStringWeekday += "AND (EXTRACT(WEEKDAY FROM Datum) = 1 or EXTRACT(WEEKDAY FROM Datum) = 2 or EXTRACT(WEEKDAY FROM Datum) = 3 or EXTRACT(WEEKDAY FROM Datum) = 4 or EXTRACT(WEEKDAY FROM Datum) = 5) "
                CommandStringWeekday += "AND (Datum BETWEEN '" & vonText & "' AND '" & bisText & "') "
                CommandStringWeekday += "GROUP BY Wochentag, Stunde "
                CommandStringWeekday += "ORDER BY Wochentag, Stunde "

                tmp = HandleFormattedHistoryValueQuery(ID, CommandStringWeekday, Modus)
                For Each item In tmp
                    tmpWertsumme = item.Value
                    tmpStunde = item.Hour
                    If tmpResult.ContainsKey(tmpStunde) Then
                        tmpResult(tmpStunde).Value += tmpWertsumme
                    Else
                        Dim _NewItem As New LastgangHistoryValue With {.Value = tmpWertsumme, .Weekday = -1, .Hour = tmpStunde}
                        tmpResult.TryAdd(tmpStunde, _NewItem)
                    End If
                Next

                For i = 0 To 23
                    If tmpResult.ContainsKey(i) Then
                        tmpResult(i).Value = tmpResult(i).Value / 5
                        history.Add(tmpResult(i))
                    End If
                Next

            ElseIf Modus = clsLastgang.CalculationMode.OneDay24HoursPerWeek Then

                ' Every day in the range is folded into one sum per hour, giving at most 24 rows,
                ' all tagged Weekday 0.
                Dim tmp As New List(Of LastgangHistoryValue)

                'Alle Tage
                CommandString += "Select  SUM(Wert) As Wertsumme, EXTRACT(HOUR FROM Datum) As Stunde "
                CommandString += "From TDataWerteNumeric "
                CommandString += "WHERE refID=@ID "
                CommandString += "AND (Datum BETWEEN '" & vonText & "' AND '" & bisText & "') "
                CommandString += "Group By Stunde "
                CommandString += "Order By Stunde "

                tmp = HandleFormattedHistoryValueQuery(ID, CommandString, Modus)
                For Each item In tmp
                    item.Weekday = 0
                    history.Add(item)
                Next

            Else
                ' Any other mode raises an exception, which the Catch below logs, so the caller
                ' receives the still empty history.
                Throw New Exception(String.Format("Mode {0} not supported", Modus))
            End If

        Catch ex As Exception

            LogError(ex, True, False)

        End Try

        ' If one of the three-group queries fails, the groups added before the failure are still
        ' returned.
        Return history

    End Function

    ''' <summary>
    ''' Deletes the older rows of one refID so that only the newest valuesToKeep rows by DATUM stay.
    ''' The subquery skips valuesToKeep dates in descending order and takes the next one; every row
    ''' at or before that date is removed. Example: with dates D1 &lt; … &lt; D5 and valuesToKeep =
    ''' 3, it skips D5, D4 and D3, picks D2, and deletes D1 and D2. With no more than valuesToKeep
    ''' rows, the subquery is empty and nothing is deleted.
    ''' </summary>
    Public Overrides Function DeleteHistoryValuesForDBCleaner(ID As Long, valueTable As String, valuesToKeep As Long) As Integer

        Dim mReturnwert As Integer = 0
        Dim cmd As New FbCommand

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.History, True, "")
            ' valueTable becomes part of the SQL text as a table name, so it must name a table
            ' that has DATUM and refid columns.
            cmd.CommandText &= "DELETE FROM " & valueTable & " WHERE DATUM <= ( SELECT FIRST 1 SKIP @valuesToKeep DATUM FROM " & valueTable & " WHERE refid=@ID ORDER BY DATUM DESC ) AND refid=@ID"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", ID)
            cmd.Parameters.AddWithValue("@valuesToKeep", valuesToKeep)
            ' Returns the number of deleted rows; the result stays 0 when the statement fails.
            mReturnwert = cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

        With cmd
            ReleaseFBObjects(.Connection, cmd, Nothing)
        End With

        Return mReturnwert

    End Function

    ''' <summary>
    ''' Builds the list of numeric and integer data configurations, then overwrites their slot 1
    ''' values with the values stored at exactly _datum. Configurations with no row at that
    ''' timestamp keep what LoadDataKonfig gave them.
    ''' </summary>
    Public Overrides Function LoadDataKonfigByDatum(_datum As Date) As BlockingCollection(Of clsDataKonfig)

        Dim _dataKonfigs As New BlockingCollection(Of clsDataKonfig)
        Dim cmd As New FbCommand

        Dim reader As FbDataReader = Nothing

        Try

            ' Passing Nothing loads the configuration set without a filter from this call; only
            ' numeric and integer types are copied into the result.
            Dim DataKonfigs As ConcurrentDictionary(Of String, clsDataKonfig) = LoadDataKonfig(Nothing)

            For Each item In DataKonfigs.Values.Where(Function(x) x.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric Or
                                                                 x.valuetyp = clsDataKonfig.DataKonfigTyp._Integer)
                _dataKonfigs.Add(item)
            Next

            cmd.Connection = GetNewFBConnection(DBConnectionType.History, True, "")
            ' Datum must equal _datum exactly, so a value stamped even a fraction of a second
            ' apart is not picked up.
            cmd.CommandText = "SELECT * FROM TDATAWERTENUMERIC WHERE Datum=@Datum"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Datum", _datum)
            reader = cmd.ExecuteReader

            While reader.Read

                ' Rows with a NULL value are skipped and leave the configuration's update time
                ' untouched.
                If Not IsDBNull(reader("Wert")) Then
                    ' Each row is matched against the list by a linear search on ID. Rows whose
                    ' refID belongs to no numeric or integer configuration are ignored.
                    Dim _DataKonfigTMP = _dataKonfigs.FirstOrDefault(Function(x) x.ID = reader("refID"))
                    If _DataKonfigTMP IsNot Nothing Then
                        _DataKonfigTMP.lastvaluenumeric(True, 1) = Convert.ToDouble(reader("Wert"))
                        _DataKonfigTMP.lastvalueupdate(True, 1) = _datum
                    End If
                End If

            End While

            ' Reuses the command with @Datum still bound. Int values go into the int slot, the
            ' one an int item takes initial data through. If a refID has rows in both tables,
            ' the int row wins because it is read last.
            reader.Close()
            cmd.CommandText = "SELECT * FROM TDataWerteInt WHERE Datum=@Datum"
            reader = cmd.ExecuteReader

            While reader.Read

                If Not IsDBNull(reader("Wert")) Then
                    Dim _DataKonfigTMP = _dataKonfigs.FirstOrDefault(Function(x) x.ID = reader("refID"))
                    If _DataKonfigTMP IsNot Nothing Then
                        _DataKonfigTMP.lastvalueint(True, 1) = Convert.ToInt64(reader("Wert"))
                        _DataKonfigTMP.lastvalueupdate(True, 1) = _datum
                    End If
                End If

            End While

        Catch ex As Exception

            LogError(ex, True, False)

        End Try

        With cmd
            ReleaseFBObjects(.Connection, cmd, reader)
        End With

        ' On a failure the list still holds every configuration, including those whose values were
        ' filled before the error.
        Return _dataKonfigs

    End Function

    ''' <summary>
    ''' UPDATE OR INSERT … MATCHING (id) updates the row that has the same id or inserts a new one.
    ''' Saving the same ID twice therefore never creates duplicates. Returns the affected row count,
    ''' or -1 after a logged failure.
    ''' </summary>
    Public Overrides Function schreibeConfigApiClass(Config As clsConfigApiClass) As Integer

        Dim mReturnwert As Integer
        Dim cmd As New FbCommand

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            cmd.CommandText = "UPDATE Or INSERT INTO TCONFIGAPICLASS (id, sname, class_body) VALUES (@id,@sname,@class_body) MATCHING (id)"

            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@id", Config.ID)
            cmd.Parameters.AddWithValue("@class_body", Config.ClassBody)
            cmd.Parameters.AddWithValue("@sname", Config.ClassName)

            mReturnwert = cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            mReturnwert = -1
        Finally
            With cmd
                ReleaseFBObjects(.Connection, cmd, Nothing)
            End With
        End Try

        Return mReturnwert

    End Function

    ''' <summary>
    ''' Same upsert by id as for classes, also storing the return type, the active flag and the
    ''' minimum and maximum version. Returns -1 on failure.
    ''' </summary>
    Public Overrides Function schreibeConfigApiMethod(Config As clsConfigApiMethod) As Integer

        Dim mReturnwert As Integer
        Dim cmd As New FbCommand

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            cmd.CommandText = "UPDATE Or INSERT INTO TCONFIGAPIMETHOD (id, sname, method_body, returnvaluetype, is_active, minversion, maxversion) VALUES (@id, @sname, @method_body, @returnvaluetype, @is_active, @minversion, @maxversion) MATCHING (id)"

            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@id", Config.ID)
            cmd.Parameters.AddWithValue("@method_body", Config.MethodBody)
            cmd.Parameters.AddWithValue("@returnvaluetype", Config.ReturnValueType)
            cmd.Parameters.AddWithValue("@is_active", Config.IsActive)
            cmd.Parameters.AddWithValue("@sname", Config.MethodName)
            cmd.Parameters.AddWithValue("@minversion", Config.MinVersion)
            cmd.Parameters.AddWithValue("@maxversion", Config.MaxVersion)

            mReturnwert = cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            mReturnwert = -1
        Finally
            With cmd
                ReleaseFBObjects(.Connection, cmd, Nothing)
            End With
        End Try

        Return mReturnwert

    End Function

    ''' <summary>
    ''' Reads every stored API class into new objects. A NULL column leaves that property at the
    ''' default of a fresh clsConfigApiClass, and after a failure the rows read so far are returned.
    ''' </summary>
    Public Overrides Function readConfigApiClassFromDB() As ObservableCollection(Of clsConfigApiClass)
        Dim mReturnWert As New ObservableCollection(Of clsConfigApiClass)
        Dim cmd As New FbCommand
        Dim reader As FbDataReader = Nothing

        Try

            cmd.CommandText = "SELECT * FROM TConfigApiClass"
            cmd.Parameters.Clear()
            Dim _result As clsConfigApiClass

            cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            reader = cmd.ExecuteReader

            While reader.Read
                _result = New clsConfigApiClass

                If Not IsDBNull(reader("id")) Then _result.ID = reader("id")
                If Not IsDBNull(reader("sname")) Then _result.ClassName = reader("sname").ToString
                If Not IsDBNull(reader("class_body")) Then _result.ClassBody = reader("class_body").ToString

                mReturnWert.Add(_result)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            With cmd
                ReleaseFBObjects(.Connection, cmd, reader)
            End With
        End Try

        Return mReturnWert

    End Function

    ''' <summary>
    ''' Reads every API method row. As with classes, NULL columns keep the defaults of a new
    ''' clsConfigApiMethod, and a failure returns the partial list.
    ''' </summary>
    Public Overrides Function readConfigApiMethodFromDB() As ObservableCollection(Of clsConfigApiMethod)
        Dim mReturnWert As New ObservableCollection(Of clsConfigApiMethod)
        Dim cmd As New FbCommand
        Dim reader As FbDataReader = Nothing

        Try

            cmd.CommandText = "SELECT * FROM TConfigApiMethod"
            cmd.Parameters.Clear()
            Dim _result As clsConfigApiMethod

            cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            reader = cmd.ExecuteReader

            While reader.Read
                _result = New clsConfigApiMethod

                If Not IsDBNull(reader("id")) Then _result.ID = reader("id")
                If Not IsDBNull(reader("sname")) Then _result.MethodName = reader("sname").ToString
                If Not IsDBNull(reader("method_body")) Then _result.MethodBody = reader("method_body").ToString
                If Not IsDBNull(reader("returnvaluetype")) Then _result.ReturnValueType = reader("returnvaluetype").ToString
                If Not IsDBNull(reader("is_active")) Then _result.IsActive = reader("is_active")
                If Not IsDBNull(reader("minversion")) Then _result.MinVersion = reader("minversion")
                If Not IsDBNull(reader("maxversion")) Then _result.MaxVersion = reader("maxversion")

                mReturnWert.Add(_result)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            With cmd
                ReleaseFBObjects(.Connection, cmd, reader)
            End With
        End Try

        Return mReturnWert

    End Function

    ''' <summary>
    ''' Deletes by ID only and returns the number of removed rows. The result is 0 when no row has
    ''' that ID and -1 after a logged failure.
    ''' </summary>
    Public Overrides Function DeleteSingleApiClassFromDB(ApiClass As clsConfigApiClass) As Integer

        Dim mReturnwert As Integer
        Dim cmd As New FbCommand

        Try
            cmd.CommandText = "DELETE FROM TCONFIGAPICLASS WHERE ID = @id"
            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@id", ApiClass.ID)

            cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            mReturnwert = cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            mReturnwert = -1
        Finally
            With cmd
                ReleaseFBObjects(.Connection, cmd, Nothing)
            End With
        End Try

        Return mReturnwert

    End Function

    ''' <summary>
    ''' Deletes one method row by ID, with the same 0 and -1 results as the class delete.
    ''' </summary>
    Public Overrides Function DeleteSingleApiMethodFromDB(ApiMethod As clsConfigApiMethod) As Integer

        Dim mReturnwert As Integer
        Dim cmd As New FbCommand

        Try
            cmd.CommandText = "DELETE FROM TCONFIGAPIMETHOD WHERE ID = @id"
            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@id", ApiMethod.ID)

            cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            mReturnwert = cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            mReturnwert = -1
        Finally
            With cmd
                ReleaseFBObjects(.Connection, cmd, Nothing)
            End With
        End Try

        Return mReturnwert

    End Function

    ''' <summary>
    ''' Reads all registered API keys from the database and returns them.
    ''' </summary>
    ''' <returns>ObservableCollection(Of clsApiKey) with registered API keys.</returns>
    Public Overrides Function ReadApiKeys() As ObservableCollection(Of clsApiKey)

        ' The command carries only the query text. ReadKeysFromCommand runs it, and its sequence
        ' is copied into a new ObservableCollection.
        Dim cmd As New FbCommand
        cmd.CommandText = String.Format("SELECT * FROM {0}", "TAPIKEYS")
        Dim registeredKeys As IEnumerable(Of clsApiKey) = ReadKeysFromCommand(cmd)

        Return New ObservableCollection(Of clsApiKey)(registeredKeys)

    End Function

    ''' <summary>
    ''' Checks whether the given key is a known and valid API Key for accessing the host's API.
    ''' </summary>
    ''' <param name="keyValue">Key to check.</param>
    ''' <returns>True if key is known and valid. False otherwise.</returns>
    Public Overrides Function CheckApiKeyValid(keyValue As Guid, ByRef key As clsApiKey) As Boolean

        'Get registered keys from DB
        Dim cmd As New FbCommand
        cmd.CommandText = String.Format("SELECT * FROM {0} WHERE apikey=@apikey", "TAPIKEYS")
        cmd.Parameters.Clear()
        ' The Guid is bound in its default string form, so a stored apikey matches only if it is
        ' written the same way, with lowercase hex and hyphens.
        cmd.Parameters.AddWithValue("@apikey", keyValue.ToString)
        Dim registeredKeys As List(Of clsApiKey) = ReadKeysFromCommand(cmd).ToList

        'If any result is found, unpack the key
        If registeredKeys.Count < 1 Then
            Return False
        Else
            ' Only the first matching row is used, even if several rows share this key value.
            key = registeredKeys(0)
        End If

        'Check if key is within valid timeframe
        Return key.IsValid

    End Function


End Class
