' Reads and writes history values and API configuration rows in SQL Server for
' SQLDBHandlingSQLServer. The history methods open a History connection through
' GetNewSqlConnection, build SQL text from the requested IDs, value types or calculation mode, and
' then read, aggregate or delete rows in the per-type value tables. The configuration methods work
' the same way on a Config connection against TCONFIGAPICLASS and TCONFIGAPIMETHOD. Every method
' catches its own exceptions and hands them to LogError, returning what it had built so far, an
' empty result, 0 or -1 instead of throwing. Methods that open a connection release it with
' ReleaseSQLObjects when they finish.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Reflection
Imports CryptoLib
Imports SIMON
Imports SiMon_Classes
Imports SiMon_Classes.Logging

Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase
    ''' <summary>
    ''' Builds one semicolon-separated text table for several data configurations over Von..Bis. The
    ''' first line holds "Datum" and the configuration names. Each following line holds a timestamp
    ''' and one value per ID. The rows come from a single SQL statement that full-outer-joins one
    ''' subquery per ID on Datum, so a timestamp present in any series yields a line.
    ''' </summary>
    Public Overrides Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(IDs() As Long, Von As Date, Bis As Date) As String
        Dim tmpString As String = ""
        Dim mySqlCommand As SqlCommand = New SqlCommand
        Dim mySqlDataReader As SqlDataReader = Nothing
        Try
            mySqlCommand.Connection = GetNewSqlConnection(DBConnectionType.History, True, "")
            mySqlCommand.CommandText = ""

            ' sTmpSQL builds the outer SELECT that assembles each line's text, sTmpSQL2 the inner
            ' SELECT of DatumN/WertN columns, and sTmpSQLFrom2 the joined per-ID subqueries.
            Dim sTmpSQL As String = "SELECT "
            Dim sTmpSQL2 As String = "SELECT "
            Dim sTmpSQLFrom2 As String = ""
            Dim sTmpSQLTaskErgebnis As String = ""
            Dim cnt As Integer = -1
            Dim sTmpCOALESCE As String = ""
            ' The first pass only builds the date expression. For IDs {10, 20} it yields
            ' "COALESCE(Datum0,Datum1,' ')", so a line takes its date from the first series that
            ' has a row at that time.
            For Each item In IDs
                cnt += 1
                If sTmpCOALESCE = "" Then
                    sTmpCOALESCE = "COALESCE(Datum" & cnt.ToString & ""
                Else
                    sTmpCOALESCE &= ",Datum" & cnt.ToString & ""
                End If
            Next
            sTmpCOALESCE &= ",' ')"

            cnt = -1
            For Each currDKID As Long In IDs
                cnt += 1

                Dim sTableName As String = ""
                ' The value table is picked from the configuration's value type, so each ID can
                ' read from a different table within the same statement.
                Select Case getValueTypDataKonfigFromID(currDKID)
                    Case clsDataKonfig.DataKonfigTyp._Integer
                        sTableName = "TDATAWERTEINT"
                    Case clsDataKonfig.DataKonfigTyp._Bool
                        sTableName = "TDATAWERTEBOOL"
                    Case clsDataKonfig.DataKonfigTyp._Numeric
                        sTableName = "TDATAWERTENUMERIC"
                    Case clsDataKonfig.DataKonfigTyp._String
                        sTableName = "TDATAWERTETEXT"
                    Case clsDataKonfig.DataKonfigTyp._DateTime
                        sTableName = "TDATAWERTEDATETIME"
                End Select


                ' Each ID after the first adds ";" and its value to the line text. A NULL value
                ' becomes a blank, and '.' is replaced by ',' in the value text, so 12.5 is
                ' written as 12,5.
                If cnt <> 0 Then
                    sTmpSQL &= "+';'+REPLACE(COALESCE(CAST(Wert" & cnt & " AS VARCHAR(4000)),' '),'.',',')"

                    sTmpSQL2 &= ", T" & cnt.ToString & ".Datum as Datum" & cnt & ", T" & cnt.ToString & ".Wert as Wert" & cnt & ""

                    ' Later series join on T0.Datum only. A timestamp that exists in T1 and T2 but
                    ' not in T0 can therefore produce separate lines rather than one merged line.
                    sTmpSQLFrom2 &= " FULL OUTER JOIN (SELECT TOP 100 PERCENT * FROM " & sTableName & " WHERE refID=" & currDKID & " AND (Datum BETWEEN @Von AND @Bis) ORDER BY Datum asc) " & "T" & cnt.ToString & ""

                    ' The ON clause follows its own join, since SQL Server binds ON clauses listed
                    ' after all joins to the inner joins, where T0 is not in scope.
                    sTmpSQLFrom2 &= " ON T0.Datum=T" & cnt.ToString & ".Datum"

                    ' The header gains one name per ID, in the order of IDs. An ID missing from
                    ' _newDataConfigCache makes First throw, which the Catch logs, and the text
                    ' built up to that point is returned.
                    tmpString &= ";" & _newDataConfigCache.Values.First(Function(x) x.ID = currDKID).sName & ""
                Else
                    ' SQL Server joins text with +, so the date and each value are turned into
                    ' text first; the date as yyyy-mm-dd hh:mi:ss.mmm (style 121).
                    sTmpSQL &= "CONVERT(VARCHAR(23)," & sTmpCOALESCE & ",121)+';'+REPLACE(COALESCE(CAST(Wert" & cnt & " AS VARCHAR(4000)),' '),'.',',')"

                    sTmpSQL2 &= "T" & cnt.ToString & ".Datum as Datum" & cnt.ToString & ", T" & cnt.ToString & ".Wert as Wert" & cnt & ""

                    sTmpSQLFrom2 &= "(SELECT TOP 100 PERCENT * FROM " & sTableName & " WHERE refID=" & currDKID & " AND (Datum BETWEEN @Von AND @Bis) ORDER BY Datum asc) " & "T" & cnt.ToString & ""

                    ' The first ID starts the header afresh with the date column, which overwrites
                    ' any earlier text in tmpString.
                    tmpString = "Datum" & ";" & _newDataConfigCache.Values.First(Function(x) x.ID = currDKID).sName & ""
                End If

            Next

            ' With two IDs the finished statement reads: SELECT <line text> as Txt FROM (SELECT
            ' T0.Datum as Datum0, T0.Wert as Wert0, T1.Datum as Datum1, T1.Wert as Wert1 FROM
            ' (...) T0 FULL OUTER JOIN (...) T1 ON T0.Datum=T1.Datum) Ergebnis.
            sTmpSQL &= " as Txt FROM ("
            sTmpSQL2 &= " FROM "
            sTmpSQLTaskErgebnis &= ") Ergebnis"

            mySqlCommand.CommandText = sTmpSQL & sTmpSQL2 & sTmpSQLFrom2 & sTmpSQLTaskErgebnis
            mySqlCommand.Parameters.AddWithValue("@Von", Von)
            mySqlCommand.Parameters.AddWithValue("@Bis", Bis)

            mySqlDataReader = mySqlCommand.ExecuteReader()

            ' Lines whose Txt is NULL are skipped, and every other line is appended after a line
            ' break beneath the header.
            While mySqlDataReader.Read
                If IsDBNull(mySqlDataReader.Item("Txt")) = False Then
                    tmpString &= Environment.NewLine & Convert.ToString(mySqlDataReader.Item("Txt"))
                End If
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        ' This call sits after the Try block, so the objects are released whether or not the query
        ' failed.
        ReleaseSQLObjects(mySqlCommand.Connection, mySqlCommand, mySqlDataReader)
        Return tmpString
    End Function

    ''' <summary>
    ''' Returns hourly sums of a numeric configuration's values between Von and Bis, grouped
    ''' according to Modus. Other value types return an empty list. Each query goes to
    ''' HandleFormattedHistoryValueQuery, and the Weekday of each returned row is overwritten with
    ''' the mode's own day group.
    ''' </summary>
    Public Overrides Function LoadFormattedHistoryByDKIDWithinTimeframe(ID As Long, Modus As clsLastgang.CalculationMode, Von As Date, Bis As Date) As List(Of LastgangHistoryValue)
        Dim result As New List(Of LastgangHistoryValue)
        Dim sWhereConditionList As List(Of String) = New List(Of String)
        ' Von and Bis go into the queries as invariant date literals.
        Dim vonText As String = Von.ToString("yyyy-MM-ddTHH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
        Dim bisText As String = Bis.ToString("yyyy-MM-ddTHH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
        'Limit: At the moment only valid for num-values
        Dim myDBConnection As SqlConnection = Nothing
        Try
            ' Only TDataWerteNumeric is queried, so a configuration of any other type ends here
            ' with an empty list.
            Dim typ = getValueTypDataKonfigFromID(ID)
            If typ <> clsDataKonfig.DataKonfigTyp._Numeric Then
                Return result
            End If

            ' The name mySqlCommand here holds only SQL text. @ID is not bound in this method, and
            ' the ID is passed to HandleFormattedHistoryValueQuery together with the text.
            Dim mySqlCommand = ""
            ' In this mode a single query returns one sum per weekday and hour, and its list is
            ' returned as is, without renumbering Weekday.
            If Modus = clsLastgang.CalculationMode.SevenDays24HoursPerWeek Then

                mySqlCommand &= "SELECT SUM(Wert) as Wertsumme, EXTRACT(HOUR FROM Datum) AS Stunde, EXTRACT(WEEKDAY FROM Datum) AS Wochentag "
                mySqlCommand &= "FROM TDataWerteNumeric "
                mySqlCommand &= "WHERE refID=@ID "
                mySqlCommand &= $"AND (Datum BETWEEN '{vonText}' AND '{bisText}') "
                mySqlCommand &= "GROUP BY Wochentag, Stunde "
                mySqlCommand &= "ORDER BY Wochentag, Stunde "

                Return HandleFormattedHistoryValueQuery(ID, mySqlCommand, Modus)
            ElseIf Modus = clsLastgang.CalculationMode.ThreeDays24HoursPerWeek Then
                ' This mode splits the week into three groups, queried one after another and
                ' appended in order: weekday 0 as group 0, weekdays 1 to 5 as group 1, and weekday
                ' 6 as group 2.
                Dim tmpList As New List(Of LastgangHistoryValue)

                mySqlCommand &= "SELECT SUM(Wert) as Wertsumme, EXTRACT(HOUR FROM Datum) AS Stunde, EXTRACT(WEEKDAY FROM Datum) AS Wochentag "
                mySqlCommand &= "FROM TDataWerteNumeric "
                mySqlCommand &= "WHERE refID=@ID "
                mySqlCommand &= "AND EXTRACT(WEEKDAY FROM Datum) = 0 "
                mySqlCommand &= $"AND (Datum BETWEEN '{vonText}' AND '{bisText}') "
                mySqlCommand &= "GROUP BY Wochentag, Stunde "
                mySqlCommand &= "ORDER BY Wochentag, Stunde "

                tmpList = HandleFormattedHistoryValueQuery(ID, mySqlCommand, Modus)
                For Each element In tmpList
                    ' The query rows are relabelled with the group number, so callers see 0, 1 and
                    ' 2 rather than the database's weekday numbers.
                    element.Weekday = 0
                    result.Add(element)
                Next

                mySqlCommand = ""
                ' The inner query sums each weekday and hour of weekdays 1 to 5, and the outer
                ' query adds those sums per hour. For example, hour 9 with 5 on weekday 1 and 3 on
                ' weekday 2 gives one row with Wertsumme 8 and Stunde 9.
                mySqlCommand &= "SELECT SUM(TmpWertsumme) AS Wertsumme, Stunde "
                mySqlCommand &= "FROM ( "
                mySqlCommand &= "  SELECT SUM(Wert) as TmpWertsumme, EXTRACT(HOUR FROM Datum) AS Stunde, EXTRACT(WEEKDAY FROM Datum) AS Wochentag "
                mySqlCommand &= "  FROM TDataWerteNumeric "
                mySqlCommand &= "	WHERE refID=@ID "
                mySqlCommand &= "	AND ("
                mySqlCommand &= "	    EXTRACT(WEEKDAY FROM datum) = 1 "
                mySqlCommand &= "	        OR EXTRACT(WEEKDAY FROM datum) = 2 "
                mySqlCommand &= "	        OR EXTRACT(WEEKDAY FROM datum) = 3 "
                mySqlCommand &= "	        OR EXTRACT(WEEKDAY FROM datum) = 4 "
                mySqlCommand &= "	        OR EXTRACT(WEEKDAY FROM datum) = 5 "
                mySqlCommand &= "	) "
                mySqlCommand &= $"	AND (Datum BETWEEN '{vonText}' AND '{bisText}') "
                mySqlCommand &= "  GROUP BY Wochentag, Stunde "
                mySqlCommand &= "  ORDER BY Wochentag, Stunde "
                mySqlCommand &= ") "
                mySqlCommand &= "GROUP BY Stunde "
                mySqlCommand &= "ORDER BY Stunde "

                tmpList = HandleFormattedHistoryValueQuery(ID, mySqlCommand, Modus)
                For Each element In tmpList
                    element.Weekday = 1
                    result.Add(element)
                Next

                mySqlCommand = ""
                mySqlCommand &= "SELECT SUM(Wert) as Wertsumme, EXTRACT(HOUR FROM Datum) AS Stunde, EXTRACT(WEEKDAY FROM Datum) AS Wochentag "
                mySqlCommand &= "FROM TDataWerteNumeric "
                mySqlCommand &= "WHERE refID=@ID "
                ' The third group covers only weekday 6 and is labelled 2.
                mySqlCommand &= "AND EXTRACT(WEEKDAY FROM Datum) = 6 "
                mySqlCommand &= $"AND (Datum BETWEEN '{vonText}' AND '{bisText}') "
                mySqlCommand &= "GROUP BY Wochentag, Stunde "
                mySqlCommand &= "ORDER BY Wochentag, Stunde "

                tmpList = HandleFormattedHistoryValueQuery(ID, mySqlCommand, Modus)
                For Each element In tmpList
                    element.Weekday = 2
                    result.Add(element)
                Next
            ElseIf Modus = clsLastgang.CalculationMode.OneDay24HoursPerWeek Then
                Dim tmpList As New List(Of LastgangHistoryValue)

                ' This mode ignores the weekday entirely and returns one sum per hour of the day
                ' across the whole range, all labelled weekday 0.
                mySqlCommand &= "Select  SUM(Wert) As Wertsumme, EXTRACT(HOUR FROM Datum) As Stunde "
                mySqlCommand &= "From TDataWerteNumeric "
                mySqlCommand &= "WHERE refID=@ID "
                mySqlCommand &= $"AND (Datum BETWEEN '{vonText}' AND '{bisText}') "
                mySqlCommand &= "Group By Stunde "
                mySqlCommand &= "Order By Stunde "

                tmpList = HandleFormattedHistoryValueQuery(ID, mySqlCommand, Modus)
                For Each element In tmpList
                    element.Weekday = 0
                    result.Add(element)
                Next
            Else
                ' An unknown mode is thrown into the Catch below, so the caller receives an empty
                ' list and a log entry, not an exception.
                Throw New NotSupportedException($"Mode {Modus} not supported")
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return result
    End Function

#Disable Warning
    ''' <summary>
    ''' Deletes the older history rows of one ID from valueTable and keeps the newest valuesToKeep,
    ''' returning the number of deleted rows, or 0 after an error. valueTable is inserted into the
    ''' SQL text as given, so the caller decides which table is cleaned.
    ''' </summary>
    Public Overrides Function DeleteHistoryValuesForDBCleaner(ID As Long, valueTable As String, valuesToKeep As Long) As Integer
        Dim anz As Integer = 0
        Dim mySqlCommand As SqlCommand = New SqlCommand
        Dim mySqlDataReader As SqlDataReader = Nothing
        Try
            mySqlCommand.Connection = GetNewSqlConnection(DBConnectionType.History, True, "")

            With mySqlCommand
                ' The subquery takes the Datum at offset valuesToKeep in newest-first order. With
                ' valuesToKeep = 3 and dates d1<d2<d3<d4<d5, that is d2, so d1 and d2 are deleted
                ' and d3..d5 stay. With too few rows the subquery yields NULL, no row matches, and
                ' nothing is deleted.
                .CommandText &= $"DELETE FROM {valueTable} WHERE DATUM <= ( SELECT DATUM FROM {valueTable} WHERE refid=@ID ORDER BY DATUM DESC OFFSET @valuesToKeep ROWS FETCH NEXT 1 ROWS ONLY ) AND refid=@ID"
            End With

            With mySqlCommand.Parameters
                .Clear()
                .AddWithValue("@ID", ID)
                .AddWithValue("@valuesToKeep", valuesToKeep)
            End With
            ' Every row of the ID dated on or before the cut-off date is deleted, including
            ' several rows that share that date.
            anz = mySqlCommand.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        ReleaseSQLObjects(mySqlCommand.Connection, mySqlCommand, mySqlDataReader)

        Return anz
    End Function


#Enable Warning
    ''' <summary>
    ''' Loads the Integer and Numeric configurations and fills their last value and update time from
    ''' the history rows stored at exactly _datum. The numeric table is read first and the integer
    ''' table second, so an ID found in both ends with the integer value.
    ''' </summary>
    <Obsolete("Try not to use this method")>
    Public Overrides Function LoadDataKonfigByDatum(_datum As Date) As System.Collections.Concurrent.BlockingCollection(Of clsDataKonfig)
        Dim mySqlDataReader As SqlDataReader = Nothing
        Dim tmpList As New BlockingCollection(Of clsDataKonfig)
        Dim mySqlCommand As SqlCommand = New SqlCommand
        Try
            tmpList = LoadDataKonfig(Nothing).Values.Where(Function(x) x.valuetyp = clsDataKonfig.DataKonfigTyp._Integer OrElse x.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric)

            mySqlCommand.Connection = GetNewSqlConnection(DBConnectionType.History, True, "")
            ' Only rows whose Datum equals _datum exactly are read, so no neighbouring time is
            ' used as a fallback.
            mySqlCommand.CommandText = "SELECT * FROM TDATAWERTENUMERIC WHERE Datum=@Datum AND refid in @IDS"

            mySqlCommand.Parameters.Clear()
            mySqlCommand.Parameters.AddWithValue("@Datum", _datum)
            Dim p1 As New SqlParameter
            p1.Value = tmpList.Select(Function(x) x.ID).ToArray
            p1.ParameterName = "@IDS"
            mySqlCommand.Parameters.Add(p1)

            mySqlDataReader = mySqlCommand.ExecuteReader()
            While mySqlDataReader.Read
                ' value von wert num
                If IsDBNull(mySqlDataReader.Item("Wert")) = False Then

                    ' Each row is matched to its configuration through refID, and Wert is stored
                    ' as a Double in the same slots for both tables.
                    Dim pre As clsDataKonfig = tmpList.FirstOrDefault(Function(x) x.ID = mySqlDataReader.Item("refID").ToString)
                    pre.lastvaluenumeric(True, 1) = Convert.ToDouble(mySqlDataReader.Item("Wert"))
                    pre.lastvalueupdate(True, 1) = _datum
                End If
            End While

            ' The first reader is closed before the command runs again on the same connection. The
            ' @Datum and @IDS parameters stay in place and are reused for the second query.
            mySqlDataReader.Close()
            mySqlCommand.CommandText = "SELECT * FROM TDataWerteInt WHERE Datum=@Datum AND refid in @IDS"
            mySqlDataReader = mySqlCommand.ExecuteReader()
            While mySqlDataReader.Read
                ' value von wert int
                If IsDBNull(mySqlDataReader.Item("Wert")) = False Then

                    Dim pre As clsDataKonfig = tmpList.FirstOrDefault(Function(x) x.ID = mySqlDataReader.Item("refID").ToString)
                    pre.lastvaluenumeric(True, 1) = Convert.ToDouble(mySqlDataReader.Item("Wert"))
                    pre.lastvalueupdate(True, 1) = _datum
                End If
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        ReleaseSQLObjects(mySqlCommand.Connection, mySqlCommand, mySqlDataReader)
        Return tmpList
    End Function

    ''' <summary>
    ''' Writes a class configuration as an upsert. It first updates the row with Config.ID, and it
    ''' inserts a new row only when no row was updated. It returns the affected row count, or -1
    ''' after an error.
    ''' </summary>
    Public Overrides Function schreibeConfigApiClass(Config As clsConfigApiClass) As Integer
        Dim mySqlCommand As New SqlCommand
        Try
            mySqlCommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            mySqlCommand.CommandText = $"UPDATE TCONFIGAPICLASS set sname=@sname, class_body=@class_body where id=@id"

            mySqlCommand.Parameters.Clear()
            mySqlCommand.Parameters.AddWithValue("@id", Config.ID)
            mySqlCommand.Parameters.AddWithValue("@class_body", Config.ClassBody)
            mySqlCommand.Parameters.AddWithValue("@sname", Config.ClassName)

            Dim rowsAffected As Integer = mySqlCommand.ExecuteNonQuery

            ' An ID that matches no row, such as a class not yet stored, falls through to an
            ' INSERT without id. That INSERT reuses the same parameters and leaves @id unused.
            If rowsAffected = 0 Then
                mySqlCommand.CommandText = $"INSERT INTO TCONFIGAPICLASS (sname, class_body) VALUES (@sname,@class_body)"
                rowsAffected = mySqlCommand.ExecuteNonQuery
            End If

            Return rowsAffected
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ' Finally also runs after the Return statements above, so the connection is released
            ' on success and on error alike.
            ReleaseSQLObjects(mySqlCommand.Connection, mySqlCommand, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Upserts a method configuration in the same way as schreibeConfigApiClass: it updates by
    ''' Config.ID, inserts when no row matched, and returns the affected row count or -1.
    ''' </summary>
    Public Overrides Function schreibeConfigApiMethod(Config As clsConfigApiMethod) As Integer
        Dim mySqlCommand As New SqlCommand
        Try
            mySqlCommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            mySqlCommand.CommandText = $"UPDATE TCONFIGAPIMETHOD set sname=@sname, method_body=@method_body, returnvaluetype=@returnvaluetype, is_active=@is_active, minversion=@minversion, maxversion=@maxversion where id=@id"

            mySqlCommand.Parameters.Clear()
            mySqlCommand.Parameters.AddWithValue("@id", Config.ID)
            mySqlCommand.Parameters.AddWithValue("@method_body", Config.MethodBody)
            mySqlCommand.Parameters.AddWithValue("@returnvaluetype", Config.ReturnValueType)
            mySqlCommand.Parameters.AddWithValue("@is_active", Config.IsActive)
            mySqlCommand.Parameters.AddWithValue("@sname", Config.MethodName)
            mySqlCommand.Parameters.AddWithValue("@minversion", Config.MinVersion)
            mySqlCommand.Parameters.AddWithValue("@maxversion", Config.MaxVersion)

            Dim rowsAffected As Integer = mySqlCommand.ExecuteNonQuery

            ' The INSERT leaves out id and reuses all parameters already bound for the UPDATE.
            If rowsAffected = 0 Then
                mySqlCommand.CommandText = $"INSERT INTO TCONFIGAPIMETHOD (sname, method_body, returnvaluetype, is_active, minversion, maxversion) VALUES (@sname, @method_body, @returnvaluetype, @is_active, @minversion, @maxversion)"
                rowsAffected = mySqlCommand.ExecuteNonQuery
            End If

            Return rowsAffected
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(mySqlCommand.Connection, mySqlCommand, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Reads every row of TConfigApiClass into new clsConfigApiClass objects in reader order. If an
    ''' error occurs partway, the objects read so far are still returned.
    ''' </summary>
    Public Overrides Function readConfigApiClassFromDB() As ObservableCollection(Of clsConfigApiClass)
        Dim result As New ObservableCollection(Of clsConfigApiClass)
        Dim mySqlCommand As New SqlCommand
        Dim mySqlDataReader As SqlDataReader = Nothing
        Try
            Dim sql As String = "SELECT * FROM TConfigApiClass"
            With mySqlCommand
                .CommandText = sql
                .Parameters.Clear()
                .Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

                mySqlDataReader = .ExecuteReader()

                Dim tmpConfigApiClass As clsConfigApiClass

                While mySqlDataReader.Read

                    ' A NULL column leaves the matching property at the value a new
                    ' clsConfigApiClass gives it.
                    tmpConfigApiClass = New clsConfigApiClass
                    If IsDBNull(mySqlDataReader.Item("id")) = False Then
                        tmpConfigApiClass.ID = mySqlDataReader.Item("id")
                    End If
                    If IsDBNull(mySqlDataReader.Item("sname")) = False Then
                        tmpConfigApiClass.ClassName = mySqlDataReader.Item("sname").ToString
                    End If
                    If IsDBNull(mySqlDataReader.Item("class_body")) = False Then
                        tmpConfigApiClass.ClassBody = mySqlDataReader.Item("class_body").ToString
                    End If

                    result.Add(tmpConfigApiClass)
                End While
            End With
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(mySqlCommand.Connection, mySqlCommand, mySqlDataReader)
        End Try

        Return result
    End Function

End Class
