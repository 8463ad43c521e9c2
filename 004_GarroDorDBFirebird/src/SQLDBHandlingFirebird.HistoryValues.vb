' Reads stored history values for data configurations out of one of five Firebird tables
' (TDataWerteInt, TDataWerteBool, TDataWerteNumeric, TDataWerteText, TDataWerteDateTime), picking
' the table from getValueTypDataKonfigFromID. Results come back either as typed objects
' (clsValueDate, clsWertMig) or as semicolon-separated text with a comma as the decimal separator.
' Some methods open their own History connection through GetNewFBConnection and call
' ExecuteReader; others pass the command to DoFBExecuteReader with DBConnectionType.History. Every
' method logs exceptions through LogError and returns what was read up to the error. After the Try
' block it hands connection, command and reader to ReleaseFBObjects.
Imports System.Collections.ObjectModel
Imports SiMon_Classes
Imports GarroDor.DB

Partial Public Class SQLDBHandlingFirebird
    Inherits SIMON.SQLDBHandlingBase


#Region "Tabelle DataWerte"

    ''' <summary>
    ''' Abrufen aller Datenwerte welche zu der DatenKonfig mit gehören 
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function LoadAllWerteByDataKonfig(ByVal ID As Long, Optional Upload As Boolean = False, Optional TOP As Long = 0) As System.Collections.ObjectModel.ObservableCollection(Of SiMon_Classes.clsValueDate)
        ' Returns the rows stored for config ID. When TOP > 0, only the first TOP rows are
        ' returned, and the query has no ORDER BY, so their order is whatever Firebird returns.
        ' Each row becomes a new clsValueDate whose typed field matches the value type.
        Dim _myList As New ObservableCollection(Of clsValueDate)
        Dim _myFBCommand As New FirebirdSql.Data.FirebirdClient.FbCommand
        Dim _myFBDataReader As FirebirdSql.Data.FirebirdClient.FbDataReader = Nothing
        Try
            ' The connection is created here for this call only and is handed back through
            ' ReleaseFBObjects after the Try block.
            _myFBCommand.Connection = GetNewFBConnection(DBConnectionType.History, True, "")
            _myFBCommand.CommandText = "SELECT"
            If TOP > 0 Then
                ' FIRST is Firebird's row limit. The @TOPN parameter is added further down only
                ' under the same TOP > 0 test, so the placeholder and the parameter are always
                ' present together.
                _myFBCommand.CommandText &= " FIRST @TOPN"
            End If
            ' Each of the five tables is read by the same column names below (refID, Datum, Wert),
            ' so only the table name varies with the type.
            Select Case getValueTypDataKonfigFromID(ID)
                Case clsDataKonfig.DataKonfigTyp._Integer
                    _myFBCommand.CommandText &= " * FROM TDataWerteInt"
                Case clsDataKonfig.DataKonfigTyp._Bool
                    _myFBCommand.CommandText &= " * FROM TDataWerteBool"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    _myFBCommand.CommandText &= " * FROM TDataWerteNumeric"
                Case clsDataKonfig.DataKonfigTyp._String
                    _myFBCommand.CommandText &= " * FROM TDataWerteText"
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    _myFBCommand.CommandText &= " * FROM TDataWerteDateTime"
            End Select
            _myFBCommand.CommandText &= " WHERE refID=@ID"
            _myFBCommand.Parameters.Clear()
            If TOP > 0 Then
                _myFBCommand.Parameters.AddWithValue("@TOPN", TOP)
            End If
            _myFBCommand.Parameters.AddWithValue("@ID", ID)
            _myFBDataReader = _myFBCommand.ExecuteReader
            Dim _DataWerte As New clsValueDate
            While _myFBDataReader.Read
                _DataWerte = New clsValueDate
                If Not IsDBNull(_myFBDataReader("refID")) Then
                    _DataWerte.refID = Convert.ToInt32(_myFBDataReader("refID"))
                End If
                If Not IsDBNull(_myFBDataReader("Datum")) Then
                    _DataWerte.Datum = Convert.ToDateTime(_myFBDataReader("Datum"))
                End If
                ' This runs before the type switch and without a DBNull check. Convert.ToString of
                ' DBNull.Value yields String.Empty, so a NULL Wert still gives WertAsString a
                ' value.
                _DataWerte.WertAsString = Convert.ToString(_myFBDataReader("Wert"))

                ' The type is looked up again for every row. It selects the same branch as the
                ' table choice above, so the typed field always matches the table that was read.
                Select Case getValueTypDataKonfigFromID(ID)
                    Case clsDataKonfig.DataKonfigTyp._Integer
                        If Not IsDBNull(_myFBDataReader("Wert")) Then
                            _DataWerte.WertInt = Convert.ToInt32(_myFBDataReader("Wert"))
                        End If
                    Case clsDataKonfig.DataKonfigTyp._Bool
                        If Not IsDBNull(_myFBDataReader("Wert")) Then
                            _DataWerte.WertBool = Convert.ToInt32(_myFBDataReader("Wert"))
                        End If
                    Case clsDataKonfig.DataKonfigTyp._Numeric
                        If Not IsDBNull(_myFBDataReader("Wert")) Then
                            _DataWerte.WertNumeric = Convert.ToDouble(_myFBDataReader("Wert"))
                        End If
                    Case clsDataKonfig.DataKonfigTyp._String
                        If Not IsDBNull(_myFBDataReader("Wert")) Then
                            _DataWerte.WertText = Convert.ToString(_myFBDataReader("Wert"))
                        End If
                    Case clsDataKonfig.DataKonfigTyp._DateTime
                        If Not IsDBNull(_myFBDataReader("Wert")) Then
                            ' DateTime values land in WertText, not in a DateTime field. VB's
                            ' Date-to-String conversion formats them, so the text follows the
                            ' current culture.
                            _DataWerte.WertText = CType(Convert.ToDateTime(_myFBDataReader("Wert")), String)
                        End If
                End Select

                _myList.Add(_DataWerte)
            End While
        Catch ex As Exception
            ' Connection, SQL and conversion errors all end here. The list keeps the rows added
            ' before the failure, so the caller may get a partial or empty collection.
            LogError(ex, True, False)
        End Try
        ' This runs after the Try block, so cleanup happens on both the success and the error
        ' path. The command and the reader are also disposed directly below.
        ReleaseFBObjects(_myFBCommand.Connection, _myFBCommand, _myFBDataReader)
        If IsNothing(_myFBCommand) = False Then
            _myFBCommand.Dispose()
            _myFBCommand = Nothing
        End If
        If IsNothing(_myFBDataReader) = False Then
            _myFBDataReader.Close()
            _myFBDataReader.Dispose()
            _myFBDataReader = Nothing
        End If
        Return _myList
    End Function


    ''' <summary>
    ''' Abrufen aller Datenwerte mit aktuellsten TimeStamp.   ' welche zu der DatenKonfig mit gehören 
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <param name="Von"></param>
    Public Overrides Function LoadAllWerteByDataKonfigAndREALTime(ByVal ID As Long, Von As DateTime, Bis As DateTime) As System.Collections.Generic.List(Of SiMon_Classes.clsValueDate)
        ' Returns the rows of config ID whose Datum lies in the closed range Von..Bis (BETWEEN
        ' includes both ends), oldest first. Every type is also mapped into WertNumeric, so
        ' callers can treat any series as numbers. No connection is set on the command;
        ' DoFBExecuteReader receives the text and the command together with the History connection
        ' type.
        Dim _myList As New List(Of clsValueDate)
        Dim _myFBCommand As New FirebirdSql.Data.FirebirdClient.FbCommand
        Dim _myFBDataReader As FirebirdSql.Data.FirebirdClient.FbDataReader = Nothing
        Try
            _myFBCommand.CommandText = "SELECT"
            Dim _sField As String = "refID,Datum"
            Select Case getValueTypDataKonfigFromID(ID)
                Case clsDataKonfig.DataKonfigTyp._Integer
                    ' Integer values are stored scaled and are divided in SQL by 10^getDez(ID).
                    ' For example, Wert 12345 with getDez = 2 gives 123.450000. The exponent is
                    ' inserted into the text, not passed as a parameter.
                    _myFBCommand.CommandText &= " " & _sField & ",CAST(Wert / POWER(10, " & getDez(ID) & ") as numeric(18,6)) AS Wert2 FROM TDataWerteInt"
                Case clsDataKonfig.DataKonfigTyp._Bool
                    _myFBCommand.CommandText &= " " & _sField & ",CAST(Wert as numeric(18,6)) AS Wert2 FROM TDataWerteBool"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    _myFBCommand.CommandText &= " " & _sField & ",Wert as Wert2 FROM TDataWerteNumeric"
                Case clsDataKonfig.DataKonfigTyp._String
                    _myFBCommand.CommandText &= " " & _sField & ",Wert as Wert2 FROM TDataWerteText"
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    _myFBCommand.CommandText &= " " & _sField & ",Wert as Wert2 FROM TDataWerteDateTime"
                ' An unknown type returns the empty list before any query is built or run.
                Case Else
                    Return _myList
            End Select
            _myFBCommand.CommandText &= " WHERE refID=@ID"
            _myFBCommand.CommandText &= " AND (Datum BETWEEN @VONDATE AND @BISDATE) ORDER BY DATUM ASC"
            _myFBCommand.Parameters.Clear()
            _myFBCommand.Parameters.AddWithValue("@ID", ID)
            _myFBCommand.Parameters.AddWithValue("@VONDATE", Von)
            _myFBCommand.Parameters.AddWithValue("@BISDATE", Bis)
            _myFBDataReader = DoFBExecuteReader(_myFBCommand.CommandText, _myFBCommand, DBConnectionType.History)
            ' The type is read once before the loop and reused for every row, unlike the per-row
            ' lookup in LoadAllWerteByDataKonfig.
            Dim _WertTyp As clsDataKonfig.DataKonfigTyp = getValueTypDataKonfigFromID(ID)
            Dim _DataWerte As New clsValueDate
            While _myFBDataReader.Read
                _DataWerte = New clsValueDate
                If Not IsDBNull(_myFBDataReader("refID")) Then
                    _DataWerte.refID = Convert.ToInt32(_myFBDataReader("refID"))
                End If
                If Not IsDBNull(_myFBDataReader("Datum")) Then
                    _DataWerte.Datum = Convert.ToDateTime(_myFBDataReader("Datum"))
                End If
                Select Case _WertTyp
                    Case clsDataKonfig.DataKonfigTyp._Integer
                        If Not IsDBNull(_myFBDataReader("Wert2")) Then
                            _DataWerte.WertNumeric = Convert.ToDouble(_myFBDataReader("Wert2"))
                            ' WertInt is derived from the already scaled value, and
                            ' Convert.ToInt32 rounds to the nearest integer with ties to even. So
                            ' 123.45 gives 123 and 2.5 gives 2, while WertNumeric keeps the
                            ' fraction.
                            _DataWerte.WertInt = Convert.ToInt32(_myFBDataReader("Wert2"))
                        End If
                    Case clsDataKonfig.DataKonfigTyp._Bool
                        If Not IsDBNull(_myFBDataReader("Wert2")) Then
                            _DataWerte.WertNumeric = Convert.ToDouble(_myFBDataReader("Wert2"))
                            ' WertBool is 1 only when the text form of Wert2 equals "1"; any other
                            ' text gives 0.
                            _DataWerte.WertBool = If(_myFBDataReader("Wert2").ToString = "1", 1, 0)
                        End If
                    Case clsDataKonfig.DataKonfigTyp._Numeric
                        If Not IsDBNull(_myFBDataReader("Wert2")) Then
                            _DataWerte.WertNumeric = Convert.ToDouble(_myFBDataReader("Wert2"))
                        End If
                    Case clsDataKonfig.DataKonfigTyp._String
                        If Not IsDBNull(_myFBDataReader("Wert2")) Then
                            ' Double.TryParse writes 0 when the text is not a number. The original
                            ' text is still kept in WertText.
                            Double.TryParse(_myFBDataReader("Wert2").ToString, _DataWerte.WertNumeric)
                            _DataWerte.WertText = _myFBDataReader("Wert2").ToString
                        End If
                    Case clsDataKonfig.DataKonfigTyp._DateTime
                        Dim dDateVal As DateTime
                        If Not IsDBNull(_myFBDataReader("Wert2")) Then
                            If DateTime.TryParse(_myFBDataReader("Wert2").ToString, dDateVal) Then
                                ' Ticks turn the timestamp into a number for WertNumeric. One day
                                ' is 864,000,000,000 ticks, so later dates always give larger
                                ' values.
                                _DataWerte.WertNumeric = CType(dDateVal.Ticks, Double)
                                _DataWerte.WertDateTime = dDateVal
                            End If
                        End If
                End Select
                ' A row with a NULL value is still added, carrying only refID and Datum.
                _myList.Add(_DataWerte)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        ReleaseFBObjects(_myFBCommand.Connection, _myFBCommand, _myFBDataReader)
        If IsNothing(_myFBDataReader) = False Then
            _myFBDataReader.Close()
            _myFBDataReader.Dispose()
            _myFBDataReader = Nothing
        End If
        Return _myList
    End Function

    ''' <summary>
    ''' Abrufen aller Datenwerte mit aktuellsten TimeStamp.   ' welche zu der DatenKonfig mit gehören 
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <param name="Von"></param>
    Public Overrides Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(ByVal ID As Long, Von As Date, Bis As Date) As String
        ' Builds a text table: the header "refID;Datum;Wert" followed by one line per row, oldest
        ' first. Each line is assembled inside SQL as refID;DATUM;value with '.' replaced by ','.
        Dim _myDT As String = ""
        Dim _myFBCommand As New FirebirdSql.Data.FirebirdClient.FbCommand
        Dim _myFBDataReader As FirebirdSql.Data.FirebirdClient.FbDataReader = Nothing
        Try
            _myFBCommand.CommandText = "SELECT"
            ' With ||, a NULL in refID, DATUM or the value makes the whole Txt NULL, and that row
            ' is then dropped by the check in the read loop.
            Dim _sField As String = "refID||';'||DATUM||';'||"
            Select Case getValueTypDataKonfigFromID(ID)
                Case clsDataKonfig.DataKonfigTyp._Integer
                    ' Example: Wert 12345 with getDez = 2 is cast to 123.450000 and written as
                    ' "123,450000".
                    _myFBCommand.CommandText &= " " & _sField & "(REPLACE(CAST(Wert / POWER(10, " & getDez(ID) & ") as numeric(18,6)),'.',',')) as Txt FROM TDataWerteInt"
                Case clsDataKonfig.DataKonfigTyp._Bool
                    _myFBCommand.CommandText &= " " & _sField & "(REPLACE(CAST(Wert as numeric(18,6)),'.',',')) as Txt  FROM TDataWerteBool"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    ' REPLACE works on Wert converted to text, so the stored numeric gets a comma
                    ' as its decimal separator.
                    _myFBCommand.CommandText &= " " & _sField & "REPLACE(Wert,'.',',') as Txt  FROM TDataWerteNumeric"
                Case clsDataKonfig.DataKonfigTyp._String
                    _myFBCommand.CommandText &= " " & _sField & "Wert as Txt FROM TDataWerteText"
            End Select
            _myFBCommand.CommandText &= " WHERE refID=@ID"
            _myFBCommand.CommandText &= " AND (Datum BETWEEN @VONDATE AND @BISDATE) ORDER BY DATUM ASC"
            _myFBCommand.Parameters.Clear()
            _myFBCommand.Parameters.AddWithValue("@ID", ID)
            _myFBCommand.Parameters.AddWithValue("@VONDATE", Von)
            _myFBCommand.Parameters.AddWithValue("@BISDATE", Bis)
            ' The header is written only once the command text is complete. An error thrown before
            ' this point returns the empty initial string instead.
            _myDT = "refID;Datum;Wert"
            _myFBDataReader = DoFBExecuteReader(_myFBCommand.CommandText, _myFBCommand, DBConnectionType.History)
            While _myFBDataReader.Read
                If Not IsDBNull(_myFBDataReader("Txt")) Then
                    _myDT &= Environment.NewLine & Convert.ToString(_myFBDataReader("Txt"))
                End If
            End While
        Catch ex As Exception
            ' The text built so far (the header plus the lines already read) is still returned.
            LogError(ex, True, False)
        End Try
        ReleaseFBObjects(_myFBCommand.Connection, _myFBCommand, _myFBDataReader)
        If IsNothing(_myFBDataReader) = False Then
            _myFBDataReader.Close()
            _myFBDataReader.Dispose()
            _myFBDataReader = Nothing
        End If
        Return _myDT
    End Function


    ''' <summary>
    ''' Abrufen aller Datenwerte welche zu der DatenKonfig mit gehören 
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function LoadWerteByDataKonfigAndTop(ByVal ID As Long, Optional TOP As Long = 0) As System.Collections.ObjectModel.ObservableCollection(Of SiMon_Classes.clsWertMig)
        ' Returns the newest values of config ID first. With TOP > 0, FIRST limits the result to
        ' the TOP most recent rows. Each row becomes a clsWertMig holding Datum and a single Wert.
        Dim _myList As New ObservableCollection(Of clsWertMig)
        Dim _myFBCommand As New FirebirdSql.Data.FirebirdClient.FbCommand
        Dim _myFBDataReader As FirebirdSql.Data.FirebirdClient.FbDataReader = Nothing
        Try
            ' The type is fetched once and drives both the table choice and the conversion of
            ' Wert.
            Dim _WertTyp As clsDataKonfig.DataKonfigTyp = getValueTypDataKonfigFromID(ID)
            _myFBCommand.Connection = GetNewFBConnection(DBConnectionType.History, True, "")
            _myFBCommand.CommandText = "SELECT"
            If TOP > 0 Then
                _myFBCommand.CommandText &= " FIRST @TOPN"
            End If
            Select Case _WertTyp
                Case clsDataKonfig.DataKonfigTyp._Integer
                    _myFBCommand.CommandText &= " * FROM TDataWerteInt"
                Case clsDataKonfig.DataKonfigTyp._Bool
                    _myFBCommand.CommandText &= " * FROM TDataWerteBool"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    _myFBCommand.CommandText &= " * FROM TDataWerteNumeric"
                Case clsDataKonfig.DataKonfigTyp._String
                    _myFBCommand.CommandText &= " * FROM TDataWerteText"
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    _myFBCommand.CommandText &= " * FROM TDataWerteDateTime"
            End Select
            _myFBCommand.CommandText &= " WHERE refID=@ID"
            ' The descending order is what makes FIRST pick the latest rows rather than arbitrary
            ' ones.
            _myFBCommand.CommandText &= " ORDER BY Datum desc"
            _myFBCommand.Parameters.Clear()
            If TOP > 0 Then
                _myFBCommand.Parameters.AddWithValue("@TOPN", TOP)
            End If
            _myFBCommand.Parameters.AddWithValue("@ID", ID)
            _myFBDataReader = _myFBCommand.ExecuteReader
            Dim _DataWerte As New clsWertMig
            While _myFBDataReader.Read
                _DataWerte = New clsWertMig
                If Not IsDBNull(_myFBDataReader("Datum")) Then
                    _DataWerte.Datum = Convert.ToDateTime(_myFBDataReader("Datum"))
                End If
                Select Case _WertTyp
                    Case clsDataKonfig.DataKonfigTyp._Integer
                        If Not IsDBNull(_myFBDataReader("Wert")) Then
                            ' Wert receives an Int32, a Double or a String depending on the type,
                            ' so its runtime type follows the source table.
                            _DataWerte.Wert = Convert.ToInt32(_myFBDataReader("Wert"))
                        End If
                    Case clsDataKonfig.DataKonfigTyp._Bool
                        If Not IsDBNull(_myFBDataReader("Wert")) Then
                            _DataWerte.Wert = Convert.ToInt32(_myFBDataReader("Wert"))
                        End If
                    Case clsDataKonfig.DataKonfigTyp._Numeric
                        If Not IsDBNull(_myFBDataReader("Wert")) Then
                            _DataWerte.Wert = Convert.ToDouble(_myFBDataReader("Wert"))
                        End If
                    Case clsDataKonfig.DataKonfigTyp._String
                        If Not IsDBNull(_myFBDataReader("Wert")) Then
                            _DataWerte.Wert = Convert.ToString(_myFBDataReader("Wert"))
                        End If
                End Select
                _myList.Add(_DataWerte)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        ' Only ReleaseFBObjects handles cleanup here; there is no separate Dispose call.
        ReleaseFBObjects(_myFBCommand.Connection, _myFBCommand, _myFBDataReader)
        Return _myList
    End Function

    ''' <summary>
    ''' Builds one text table for several configs. The first column holds a timestamp, and there is
    ''' one value column per ID, headed by that ID's sName from _newDataConfigCache. The first ID's
    ''' rows are the base, and every later ID is FULL OUTER JOINed onto them by Datum. If IDs is
    ''' empty, no columns are produced, execution fails, the error is logged, and the header stays
    ''' empty.
    ''' </summary>
    Public Overrides Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(ByVal IDs() As Long, Von As Date, Bis As Date) As String
        Dim _myDT As String = ""
        Dim _myFBCommand As New FirebirdSql.Data.FirebirdClient.FbCommand
        Dim _myFBDataReader As FirebirdSql.Data.FirebirdClient.FbDataReader = Nothing
        Try
            _myFBCommand.Connection = GetNewFBConnection(DBConnectionType.History, True, "")
            _myFBCommand.CommandText = ""

            Dim _SQLTEXT As String = "SELECT "
            Dim _SQLCOLUMNS As String = "SELECT "
            Dim _SQLACTIONS As String = ""
            Dim _SQLENDE As String = ""

            ' _JoinCount is the position of the ID in IDs, starting at 0. It names the alias Tn,
            ' the columns Datumn and Wertn, and the parameter suffix.
            Dim _JoinCount As Integer = -1
            Dim _DatumMatch As String = ""
            ' For three IDs this builds COALESCE(Datum0,Datum1,Datum2,' '). A line that only
            ' exists in a later table therefore still shows that table's date, and ' ' is used
            ' when every date is NULL.
            For Each _ID As Long In IDs
                _JoinCount += 1
                If _DatumMatch = "" Then
                    _DatumMatch = "COALESCE(Datum" & _JoinCount & ""
                Else
                    _DatumMatch &= ",Datum" & _JoinCount & ""
                End If
            Next
            _DatumMatch &= ",' ')"

            _JoinCount = -1
            For Each _ID As Long In IDs
                _JoinCount += 1
                Dim _Sel As String = ""
                ' The table is chosen per ID, so one export can mix value types.
                Select Case getValueTypDataKonfigFromID(_ID)
                    Case clsDataKonfig.DataKonfigTyp._Integer
                        _Sel = "TDATAWERTEINT"
                    Case clsDataKonfig.DataKonfigTyp._Bool
                        _Sel = "TDATAWERTEBOOL"
                    Case clsDataKonfig.DataKonfigTyp._Numeric
                        _Sel = "TDATAWERTENUMERIC"
                    Case clsDataKonfig.DataKonfigTyp._String
                        _Sel = "TDATAWERTETEXT"
                    Case clsDataKonfig.DataKonfigTyp._DateTime
                        _Sel = "TDATAWERTEDATETIME"
                End Select
                If _JoinCount <> 0 Then
                    ' COALESCE(Wertn,' ') keeps the concatenated line non-NULL when an ID has no
                    ' value at that timestamp. The REPLACE turns '.' into ','.
                    _SQLTEXT &= "||';'||REPLACE(COALESCE(Wert" & _JoinCount & ",' '),'.',',')"
                    _SQLCOLUMNS &= ", T" & _JoinCount & ".Datum as Datum" & _JoinCount & ", T" & _JoinCount & ".Wert as Wert" & _JoinCount & ""
                    ' Each later ID is added as a FULL OUTER JOIN with its own ON clause right
                    ' after it, so T0 is in scope for every join. Every ON compares with
                    ' T0.Datum, so rows line up across columns only on timestamps of the
                    ' first ID.
                    _SQLACTIONS &= " FULL OUTER JOIN (SELECT * FROM " & _Sel & " WHERE refID=@ID" & _JoinCount & " AND (Datum BETWEEN @VONDATE" & _JoinCount & " AND @BISDATE" & _JoinCount & ") ORDER BY Datum asc) T" & _JoinCount & ""
                    _SQLACTIONS &= " ON T0.Datum=T" & _JoinCount & ".Datum"
                    ' First throws InvalidOperationException when the ID is not in
                    ' _newDataConfigCache. That exception is caught and logged below, and the
                    ' method returns the header built so far.
                    _myDT &= ";" & _newDataConfigCache.Values.First(Function(x) x.ID = _ID).sName & ""
                Else
                    _SQLTEXT &= _DatumMatch & "||';'||REPLACE(COALESCE(Wert" & _JoinCount & ",' '),'.',',')"
                    _SQLCOLUMNS &= "T" & _JoinCount & ".Datum as Datum" & _JoinCount & ", T" & _JoinCount & ".Wert as Wert" & _JoinCount & ""
                    _SQLACTIONS &= "(SELECT * FROM " & _Sel & " WHERE refID=@ID" & _JoinCount & " AND (Datum BETWEEN @VONDATE" & _JoinCount & " AND @BISDATE" & _JoinCount & ") ORDER BY Datum asc) T" & _JoinCount & ""
                    ' The first ID resets the header with "=" and puts the "Datum" column in front
                    ' of its name.
                    _myDT = "Datum;" & _newDataConfigCache.Values.First(Function(x) x.ID = _ID).sName & ""
                End If
                ' Each subquery has its own placeholders, so each needs its own named parameter.
                ' All of them receive the same Von and Bis.
                _myFBCommand.Parameters.AddWithValue("@ID" & _JoinCount, _ID)
                _myFBCommand.Parameters.AddWithValue("@VONDATE" & _JoinCount, Von)
                _myFBCommand.Parameters.AddWithValue("@BISDATE" & _JoinCount, Bis)
            Next
            _SQLTEXT &= " as Txt FROM ("
            _SQLCOLUMNS &= " FROM "
            _SQLENDE &= ")"
            ' For two IDs the final statement reads: SELECT <date>||';'||<Wert0>||';'||<Wert1> as
            ' Txt FROM (SELECT T0.Datum as Datum0, T0.Wert as Wert0, T1.Datum as Datum1, T1.Wert
            ' as Wert1 FROM (...) T0 FULL OUTER JOIN (...) T1 ON T0.Datum=T1.Datum).
            _myFBCommand.CommandText = _SQLTEXT & _SQLCOLUMNS & _SQLACTIONS & _SQLENDE

            ' This runs on the connection opened at the start of the method rather than through
            ' DoFBExecuteReader, because it needs the numbered parameters added above.
            _myFBDataReader = _myFBCommand.ExecuteReader
            While _myFBDataReader.Read
                If Not IsDBNull(_myFBDataReader("Txt")) Then
                    _myDT &= Environment.NewLine & Convert.ToString(_myFBDataReader("Txt"))
                End If
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        ReleaseFBObjects(_myFBCommand.Connection, _myFBCommand, _myFBDataReader)
        ' The return value is the header line followed by one line per joined row, in the order
        ' the reader delivers them.
        Return _myDT
    End Function

#End Region


End Class
