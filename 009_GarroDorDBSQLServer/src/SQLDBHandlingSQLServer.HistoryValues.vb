' Reads history and configuration data from SQL Server for the shared base class and converts the
' rows into application objects or text. Each value type is kept in its own table (TDataWerteInt,
' Bool, Numeric, Text, DateTime), and getValueTypDataKonfigFromID picks the table for an ID. The
' loaders build their SQL from that type, fill parameters, read each row into a new object, and
' collect the results. Exceptions are logged through modLogWrapperDB and are not rethrown, so
' callers get whatever rows were read before a failure, or an empty result. The SQL objects are
' then passed to ReleaseSQLObjects.
Imports SiMon_Classes
Imports SiMon_Classes.clsDataKonfig
Imports System.Data.SqlClient
Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent

Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase

#Region "Member Properties"
#End Region

    Public Overrides Function HandleFormattedHistoryValueQuery(ID As Long, query As String, mode As clsLastgang.CalculationMode) As List(Of LastgangHistoryValue)
        Dim result As New List(Of LastgangHistoryValue)
        ' This class should implement specific database operations for SQL Server.
        Dim cmd As New SqlCommand()
        Dim dr As SqlDataReader = Nothing
        Dim h As LastgangHistoryValue
        Try

            cmd.Connection = GetNewSqlConnection(DBConnectionType.History, True, "")
            ' CommandText starts empty on a new SqlCommand, so appending here leaves exactly the
            ' caller's query.
            cmd.CommandText &= query
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", ID)

            dr = cmd.ExecuteReader()

            Do While dr.Read()
                ' Process the query results here
                h = New LastgangHistoryValue
                ' NULL columns leave the matching property of LastgangHistoryValue at its default
                ' instead of failing the conversion.
                If Not IsDBNull(dr("Wertsumme")) Then h.Value = Convert.ToDouble(dr("Wertsumme"))
                If Not IsDBNull(dr("Stunde")) Then h.Hour = Convert.ToInt32(dr("Stunde"))
                ' Wochentag is read only in SevenDays24HoursPerWeek mode, so queries for other modes need
                ' not return that column.
                If mode = clsLastgang.CalculationMode.SevenDays24HoursPerWeek Then
                    If Not IsDBNull(dr("Wochentag")) Then h.Weekday = Convert.ToInt32(dr("Wochentag"))
                End If
                result.Add(h)
            Loop

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ' Because this is in Finally, the connection, command and reader are handed over even
            ' when the query or a conversion throws.
            ReleaseSQLObjects(cmd.Connection, cmd, dr)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Lists a table's column names through INFORMATION_SCHEMA on the chosen connection. The filter
    ''' is on TABLE_NAME only, so names from every schema that has a table with this name come back
    ''' together. On error the list holds what was read before the failure.
    ''' </summary>
    Public Overrides Function GetColumnNamesForTable(tableName As String, connectionType As DBConnectionType) As List(Of String)
        Dim result As New List(Of String)
        ' This class should implement specific database operations for SQL Server.
        Dim cmd As New SqlCommand()
        Dim dr As SqlDataReader = Nothing
        Dim colName As String
        Dim strName As String
        Try

            cmd.Connection = GetNewSqlConnection(connectionType, True, "")
            cmd.CommandText &= "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @tablename"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@tablename", tableName)

            dr = cmd.ExecuteReader()

            Do While dr.Read()
                ' Process the query results here
                colName = ""
                If Not IsDBNull(dr("COLUMN_NAME")) Then colName = dr("COLUMN_NAME")
                ' NULL and blank names are skipped, so the list never contains empty entries.
                If String.IsNullOrWhiteSpace(colName) Then Continue Do
                ' Process the column name as needed
                strName = colName.Trim()
                result.Add(strName)

            Loop

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, dr)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns -99 when no binary column is found or the rename throws. It returns -1 when the
    ''' column is already called binarydata, in any letter case. Otherwise it returns the value from
    ''' RenameColumn.
    ''' </summary>
    Protected Overrides Function RenameBilderBinaryColumn() As Integer
        Dim result As Integer = -99
        Dim s As String = GetBinaryColumnForBilderTable()
        If String.IsNullOrWhiteSpace(s) Then Return result
        If String.Equals(s, "binarydata", StringComparison.CurrentCultureIgnoreCase) Then result = -1 : Return result
        Try
            ' Renames the binary column of TBILDER in the Config database to binarydata. The
            ' column type is rebuilt from BlobFunction with a NULL default.
            result = RenameColumn("TBILDER", s, "binarydata", $"{BlobFunction} default NULL", DBConnectionType.Config)
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True)
            result = -99
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Loads every stored value for one configuration ID from the table that matches its type. With
    ''' TOP greater than 0, at most that many rows are returned. The query has no ORDER BY, so which
    ''' rows TOP keeps is up to the server.
    ''' </summary>
    Public Overrides Function LoadAllWerteByDataKonfig(ID As Long, Optional Upload As Boolean = False, Optional TOP As Long = 0) As ObservableCollection(Of clsValueDate)
        Dim result As New ObservableCollection(Of clsValueDate)
        ' This class should implement specific database operations for SQL Server.
        Dim cmd As New SqlCommand()
        Dim dr As SqlDataReader = Nothing
        Try

            cmd.Connection = GetNewSqlConnection(DBConnectionType.History, True, "")
            cmd.CommandText = "SELECT"
            ' The row limit is passed as a parameter, not written into the text. The @TOPN
            ' parameter is added below only when this clause is present.
            If TOP > 0 Then cmd.CommandText &= " TOP(@TOPN)"
            ' The value type decides the source table. All of these tables are read with the
            ' columns refID, Datum and Wert.
            Select Case getValueTypDataKonfigFromID(ID)
                Case DataKonfigTyp._Integer
                    cmd.CommandText &= " * FROM TDataWerteInt"
                Case DataKonfigTyp._Bool
                    cmd.CommandText &= " * FROM TDataWerteBool"
                Case DataKonfigTyp._Numeric
                    cmd.CommandText &= " * FROM TDataWerteNumeric"
                Case DataKonfigTyp._String
                    cmd.CommandText &= " * FROM TDataWerteText"
                Case DataKonfigTyp._DateTime
                    cmd.CommandText &= " * FROM TDataWerteDateTime"
            End Select
            cmd.CommandText &= " WHERE refID=@ID"

            cmd.Parameters.Clear()
            If (TOP > 0) Then cmd.Parameters.AddWithValue("@TOPN", TOP)
            cmd.Parameters.AddWithValue("@ID", ID)
            dr = cmd.ExecuteReader()
            Dim Wert As New clsValueDate
            Do While dr.Read()
                ' Process the query results here
                Wert = New clsValueDate
                If Not IsDBNull(dr("refID")) Then Wert.refID = Convert.ToInt32(dr("refID"))
                If Not IsDBNull(dr("Datum")) Then Wert.Datum = Convert.ToDateTime(dr("Datum"))
                ' Convert.ToString turns a NULL Wert into an empty string, so WertAsString is set
                ' for every row.
                Wert.WertAsString = Convert.ToString(dr("Wert"))
                ' The type is looked up again for each row. Only the one Wert* property that
                ' matches the type is filled; the others keep their defaults.
                Select Case getValueTypDataKonfigFromID(ID)
                    Case DataKonfigTyp._Integer
                        If Not IsDBNull(dr("Wert")) Then Wert.WertInt = Convert.ToInt32(dr("Wert"))
                    Case DataKonfigTyp._Bool
                        ' Bool values are stored as integers here, so WertBool gets the converted
                        ' integer.
                        If Not IsDBNull(dr("Wert")) Then Wert.WertBool = Convert.ToInt32(dr("Wert"))
                    Case DataKonfigTyp._Numeric
                        If Not IsDBNull(dr("Wert")) Then Wert.WertNumeric = Convert.ToDouble(dr("Wert"))
                    Case DataKonfigTyp._String
                        If Not IsDBNull(dr("Wert")) Then Wert.WertText = Convert.ToString(dr("Wert"))
                    Case DataKonfigTyp._DateTime
                        If Not IsDBNull(dr("Wert")) Then Wert.WertDateTime = Convert.ToDateTime(dr("Wert"))
                End Select
                result.Add(Wert)
            Loop


        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        End Try
        ' This runs after the Try block, and also after a caught exception, because the Catch does
        ' not rethrow.
        ReleaseSQLObjects(cmd.Connection, cmd, dr)
        If Not IsNothing(cmd) Then
            cmd.Dispose()
            cmd = Nothing
        End If
        If Not IsNothing(dr) Then
            dr.Close()
            dr.Dispose()
            dr = Nothing
        End If
        Return result
    End Function

    ''' <summary>
    ''' Loads the values for one ID whose Datum lies between Von and Bis, both ends included by
    ''' BETWEEN, in ascending time order. Each row gets WertNumeric set where possible, so every
    ''' type can be handled as a number. An unknown type returns an empty list before any query is
    ''' run.
    ''' </summary>
    Public Overrides Function LoadAllWerteByDataKonfigAndREALTime(ID As Long, Von As System.DateTime, Bis As System.DateTime) As List(Of clsValueDate)
        Dim result As New List(Of clsValueDate)
        ' This class should implement specific database operations for SQL Server.
        Dim cmd As New SqlCommand()
        Dim dr As SqlDataReader = Nothing
        Dim spcColums As String
        Dim wT As DataKonfigTyp
        Dim wert As clsValueDate
        Dim tmpDate As Date
        Try
            cmd.CommandText = "SELECT"
            'refID,Datum,Wert as Wert2 is used instead of * to cast the columns into the right data type
            spcColums = "refID,Datum"
            Select Case getValueTypDataKonfigFromID(ID)
                Case DataKonfigTyp._Integer
                    ' Integer values are divided by 10 raised to getDez(ID) on the server.
                    ' Example: with Wert 12345 and getDez 2, Wert2 is 123.450000.
                    cmd.CommandText &= " " & spcColums & ",CAST(Wert / POWER(CAST(10 as numeric(18,6)), " & getDez(ID) & ") as numeric(18,6)) AS Wert2 FROM TDataWerteInt"
                Case DataKonfigTyp._Bool
                    cmd.CommandText &= " " & spcColums & ",CAST(Wert as numeric(18,6)) AS Wert2 FROM TDataWerteBool"
                Case DataKonfigTyp._Numeric
                    cmd.CommandText &= " " & spcColums & ",Wert as Wert2 FROM TDataWerteNumeric"
                Case DataKonfigTyp._String
                    cmd.CommandText &= " " & spcColums & ",Wert as Wert2 FROM TDataWerteText"
                Case DataKonfigTyp._DateTime
                    cmd.CommandText &= " " & spcColums & ",Wert as Wert2 FROM TDataWerteDateTime"
                Case Else
                    Return result
            End Select
            cmd.CommandText &= " WHERE refID=@ID"
            ' ORDER BY DATUM ASC gives the caller a time-ordered series.
            cmd.CommandText &= " AND (Datum BETWEEN @VONDATE AND @BISDATE) ORDER BY DATUM ASC"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", ID)
            cmd.Parameters.AddWithValue("@VONDATE", Von)
            cmd.Parameters.AddWithValue("@BISDATE", Bis)
            ' DoSQLExecuteReader gets the command text, the parameterised command and the History
            ' connection type. No connection is assigned to cmd in this method.
            dr = DoSQLExecuteReader(cmd.CommandText, cmd, DBConnectionType.History)
            wT = getValueTypDataKonfigFromID(ID)

            wert = New clsValueDate
            Do While dr.Read()
                ' Process the query results here
                wert = New clsValueDate
                If Not IsDBNull(dr("refID")) Then wert.refID = Convert.ToInt32(dr("refID"))
                If Not IsDBNull(dr("Datum")) Then wert.Datum = Convert.ToDateTime(dr("Datum"))
                Select Case wT
                    Case DataKonfigTyp._Integer
                        If Not IsDBNull(dr("Wert2")) Then
                            ' WertInt is the scaled value rounded by Convert.ToInt32, which rounds
                            ' halves to the even number. For example, 123.45 becomes 123 and 2.5
                            ' becomes 2.
                            wert.WertNumeric = Convert.ToDouble(dr("Wert2"))
                            wert.WertInt = Convert.ToInt32(dr("Wert2"))
                        End If
                    Case DataKonfigTyp._Bool
                        If Not IsDBNull(dr("Wert2")) Then
                            wert.WertNumeric = Convert.ToDouble(dr("Wert2"))
                            wert.WertBool = If(dr("Wert2").ToString = "1", 1, 0)
                        End If
                    Case DataKonfigTyp._Numeric
                        If Not IsDBNull(dr("Wert2")) Then wert.WertNumeric = Convert.ToDouble(dr("Wert2"))
                    Case DataKonfigTyp._String
                        If Not IsDBNull(dr("Wert2")) Then
                            ' Numeric text is parsed with the current culture. On failure TryParse
                            ' sets WertNumeric to 0, while WertText still keeps the raw text.
                            Double.TryParse(dr("Wert2").ToString, wert.WertNumeric)
                            wert.WertText = dr("Wert2").ToString
                        End If
                    Case DataKonfigTyp._DateTime
                        If Not IsDBNull(dr("Wert2")) Then
                            If Date.TryParse(dr("Wert2").ToString, tmpDate) Then
                                ' The date's tick count serves as its numeric value, so later
                                ' dates always give larger numbers.
                                wert.WertNumeric = CDbl(tmpDate.Ticks)
                                wert.WertDateTime = tmpDate
                            End If
                        End If
                End Select
                result.Add(wert)
            Loop

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        End Try
        ReleaseSQLObjects(cmd.Connection, cmd, dr)
        If Not IsNothing(dr) Then
            dr.Close()
            dr.Dispose()
            dr = Nothing
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the values between Von and Bis as semicolon-separated text. The first line is the
    ''' header refID;Datum;Wert, followed by one line per row, all built on the server. If the query
    ''' fails, the text read so far is returned.
    ''' </summary>
    Public Overrides Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(ID As Long, Von As System.DateTime, Bis As System.DateTime) As String
        Dim result As String = ""
        ' This class should implement specific database operations for SQL Server.
        Dim cmd As New SqlCommand()
        Dim dr As SqlDataReader = Nothing

        Try
            cmd.CommandText = "SELECT"
            ' SQL Server joins text with +, so refID and DATUM are turned into text first.
            Dim spcColums As String = "CAST(refID AS VARCHAR(20))+';'+CONVERT(VARCHAR(23),DATUM,121)+';'+"
            ' Each row becomes one string: refID, then DATUM in style 121 (yyyy-mm-dd
            ' hh:mi:ss.mmm), then the value, joined by ';'.
            Select Case getValueTypDataKonfigFromID(ID)
                Case DataKonfigTyp._Integer
                    ' Scales like the list loader, then swaps the decimal point for a comma.
                    ' Example: ID 7, Wert 12345, getDez 2 gives 7;<timestamp>;123,450000.
                    cmd.CommandText &= " " & spcColums & "(REPLACE(CAST(Wert / POWER(CAST(10 as numeric(18,6)), " & getDez(ID) & ") as numeric(18,6)),'.',',')) as Txt" & " FROM TDataWerteInt"
                Case DataKonfigTyp._Bool
                    cmd.CommandText &= " " & spcColums & "(REPLACE(CAST(Wert as numeric(18,6)),'.',',')) as Txt " & " FROM TDataWerteBool"
                Case DataKonfigTyp._Numeric
                    cmd.CommandText &= " " & spcColums & "REPLACE(Wert,'.',',') as Txt " & " FROM TDataWerteNumeric"
                Case DataKonfigTyp._String
                    cmd.CommandText &= " " & spcColums & "Wert as Txt" & " FROM TDataWerteText"
                Case DataKonfigTyp._DateTime
                    cmd.CommandText &= " " & spcColums & "CONVERT(VARCHAR(23),Wert,121) as Txt" & " FROM TDataWerteDateTime"
            End Select
            cmd.CommandText &= " WHERE refID=@ID"
            cmd.CommandText &= " AND (Datum BETWEEN @VONDATE AND @BISDATE) ORDER BY DATUM ASC"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", ID)
            cmd.Parameters.AddWithValue("@VONDATE", Von)
            cmd.Parameters.AddWithValue("@BISDATE", Bis)
            ' The header is set only after the query is fully built. If building it fails, the
            ' result stays empty instead of holding just the header.
            result = "refID;Datum;Wert"
            dr = DoSQLExecuteReader(cmd.CommandText, cmd, DBConnectionType.History)
            Do While dr.Read()
                ' If any part of the joined expression is NULL, the whole Txt is NULL, so that row
                ' is left out.
                If Not IsDBNull(dr("Txt")) Then result &= Environment.NewLine & Convert.ToString(dr("Txt"))
            Loop

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        End Try
        ReleaseSQLObjects(cmd.Connection, cmd, dr)
        If Not IsNothing(dr) Then
            dr.Close()
            dr.Dispose()
            dr = Nothing
        End If
        Return result
    End Function

    ''' <summary>
    ''' Loads the newest values for one ID, at most TOP of them when TOP is greater than 0, into
    ''' clsWertMig objects. Each object holds Datum and the value converted to the type's .NET type.
    ''' </summary>
    Public Overrides Function LoadWerteByDataKonfigAndTop(ID As Long, Optional TOP As Long = 0) As ObservableCollection(Of clsWertMig)
        ' This class should implement specific database operations for SQL Server.
        Dim result As New ObservableCollection(Of clsWertMig)
        Dim cmd As New SqlCommand()
        Dim dr As SqlDataReader = Nothing
        Dim wT As DataKonfigTyp
        Dim Wert As clsWertMig
        Try
            wT = getValueTypDataKonfigFromID(ID)

            cmd.Connection = GetNewSqlConnection(DBConnectionType.History, True, "")
            cmd.CommandText = "SELECT"
            ' Combined with ORDER BY Datum desc below, the limit keeps the most recent TOP rows.
            If TOP > 0 Then cmd.CommandText &= " TOP(@TOPN)"
            Select Case wT
                Case DataKonfigTyp._Integer
                    cmd.CommandText &= " * FROM TDataWerteInt"
                Case DataKonfigTyp._Bool
                    cmd.CommandText &= " * FROM TDataWerteBool"
                Case DataKonfigTyp._Numeric
                    cmd.CommandText &= " * FROM TDataWerteNumeric"
                Case DataKonfigTyp._String
                    cmd.CommandText &= " * FROM TDataWerteText"
                Case DataKonfigTyp._DateTime
                    cmd.CommandText &= " * FROM TDataWerteDateTime"
            End Select
            cmd.CommandText &= " WHERE refID=@ID"
            cmd.CommandText &= " ORDER BY Datum desc"

            cmd.Parameters.Clear()
            If (TOP > 0) Then cmd.Parameters.AddWithValue("@TOPN", TOP)
            cmd.Parameters.AddWithValue("@ID", ID)
            dr = cmd.ExecuteReader()
            Wert = New clsWertMig
            Do While dr.Read()
                ' Process the query results here
                Wert = New clsWertMig
                If Not IsDBNull(dr("Datum")) Then Wert.Datum = Convert.ToDateTime(dr("Datum"))
                Select Case wT
                    Case DataKonfigTyp._Integer
                        ' Wert.Wert receives an Integer, Double, String or Date depending on the
                        ' value type. Bool values arrive as integers.
                        If Not IsDBNull(dr("Wert")) Then Wert.Wert = Convert.ToInt32(dr("Wert"))
                    Case DataKonfigTyp._Bool
                        If Not IsDBNull(dr("Wert")) Then Wert.Wert = Convert.ToInt32(dr("Wert"))
                    Case DataKonfigTyp._Numeric
                        If Not IsDBNull(dr("Wert")) Then Wert.Wert = Convert.ToDouble(dr("Wert"))
                    Case DataKonfigTyp._String
                        If Not IsDBNull(dr("Wert")) Then Wert.Wert = Convert.ToString(dr("Wert"))
                    Case DataKonfigTyp._DateTime
                        If Not IsDBNull(dr("Wert")) Then Wert.Wert = Convert.ToDateTime(dr("Wert"))
                End Select
                result.Add(Wert)
            Loop


        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        End Try
        ' This call comes after the Try block, so it also runs when an exception was caught and
        ' logged.
        ReleaseSQLObjects(cmd.Connection, cmd, dr)
        Return result
    End Function
End Class
