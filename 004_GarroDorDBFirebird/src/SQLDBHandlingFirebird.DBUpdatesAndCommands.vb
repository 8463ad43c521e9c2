' Firebird side of the database handler: numbered schema upgrade steps, and the command helpers
' those steps and the rest of the class run on. Each upgrade step acts only when DBType carries
' the Config flag and reports through the ByRef output, which starts at a fixed value and has the
' results of the schema statements added to it. The execution helpers open a new Firebird
' connection per call through GetNewFBConnection and pass errors to LogError. They return a
' fallback value instead of throwing, and hand connection, command and reader to ReleaseFBObjects
' in Finally. The reader helper is the exception: it keeps them for the caller. Type mapping,
' history-value reading, column lookup and a column rename complete the provider-specific
' overrides.
Imports System.Data.Common
Imports FirebirdSql.Data.FirebirdClient
Imports SiMon_Classes

Partial Public Class SQLDBHandlingFirebird
    Inherits SIMON.SQLDBHandlingBase


#Region "Datenbank Update"

#Region "Create Tables"


#End Region

#Region "Update Tables"


    ''' <summary>
    ''' Adds a FAKTOR column to nine read/write address tables and fills it with a power of ten
    ''' derived from the decimals configured in TDATAKONFIG. output starts at 9 and gets the return
    ''' of each ALTER only, so one failing ALTER adds the -999 from DoExecuteNonQuery and pulls
    ''' output far below zero.
    ''' </summary>
    Protected Overrides Sub DBUpdate1019_1020(ByRef output As Integer, ByVal DBType As DBConnectionType)

        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                ' Column type text shared by all nine ALTERs, so every FAKTOR column gets the same
                ' numeric type and default of 1.
                Dim dec As String = String.Format("{0} default 1", _Numeric18_6Function)
                output = 9
                output += DoExecuteNonQuery(String.Format("ALTER TABLE TCONFIGNMODBUSMASTERREADADDR ADD FAKTOR {0}", dec), DBConnectionType.Config)
                ' The UPDATE after each ALTER writes 1 into rows that already exist, so every row
                ' has a value before the recalculation loop. Its return value is not added to
                ' output.
                DoExecuteNonQuery("UPDATE TCONFIGNMODBUSMASTERREADADDR SET FAKTOR=1", DBConnectionType.Config)

                output += DoExecuteNonQuery(String.Format("ALTER TABLE TCONFIGNMODBUSMASTERWRITEADDR ADD FAKTOR {0}", dec), DBConnectionType.Config)
                DoExecuteNonQuery("UPDATE TCONFIGNMODBUSMASTERWRITEADDR SET FAKTOR=1", DBConnectionType.Config)

                output += DoExecuteNonQuery(String.Format("ALTER TABLE TCONFIGNMODBUSSLAVEDKADDR ADD FAKTOR {0}", dec), DBConnectionType.Config)
                DoExecuteNonQuery("UPDATE TCONFIGNMODBUSSLAVEDKADDR SET FAKTOR=1", DBConnectionType.Config)

                output += DoExecuteNonQuery(String.Format("ALTER TABLE TCONFIGUDPCMIREAD ADD FAKTOR {0}", dec), DBConnectionType.Config)
                DoExecuteNonQuery("UPDATE TCONFIGUDPCMIREAD SET FAKTOR=1", DBConnectionType.Config)

                output += DoExecuteNonQuery(String.Format("ALTER TABLE TCONFIGUDPCMIWRITE ADD FAKTOR {0}", dec), DBConnectionType.Config)
                DoExecuteNonQuery("UPDATE TCONFIGUDPCMIWRITE SET FAKTOR=1", DBConnectionType.Config)

                output += DoExecuteNonQuery(String.Format("ALTER TABLE TCONFIGOPCCLIENTREADADD ADD FAKTOR {0}", dec), DBConnectionType.Config)
                DoExecuteNonQuery("UPDATE TCONFIGOPCCLIENTREADADD SET FAKTOR=1", DBConnectionType.Config)

                output += DoExecuteNonQuery(String.Format("ALTER TABLE TCONFIGOPCCLIENTWRITEADD ADD FAKTOR {0}", dec), DBConnectionType.Config)
                DoExecuteNonQuery("UPDATE TCONFIGOPCCLIENTWRITEADD SET FAKTOR=1", DBConnectionType.Config)

                output += DoExecuteNonQuery(String.Format("ALTER TABLE TCONFIGSNMPREADADDR ADD FAKTOR {0}", dec), DBConnectionType.Config)
                DoExecuteNonQuery("UPDATE TCONFIGSNMPREADADDR SET FAKTOR=1", DBConnectionType.Config)

                output += DoExecuteNonQuery(String.Format("ALTER TABLE TCONFIGSNMPWRITEADDR ADD FAKTOR {0}", dec), DBConnectionType.Config)
                DoExecuteNonQuery("UPDATE TCONFIGSNMPWRITEADDR SET FAKTOR=1", DBConnectionType.Config)

                ' {0} receives the DEZIMALEN subquery. Read tables get 10^-DEZIMALEN and write
                ' tables 10^+DEZIMALEN, so DEZIMALEN=2 gives FAKTOR 0.01 on a read table and 100
                ' on a write table.
                Dim Sql10T As String = "POWER(10, ({0}*-1))"
                Dim Sql10F As String = "POWER(10, ({0}*1))"
                ' Each entry names the table, the column matched against TDATAKONFIG.SNAME, and
                ' the read or write expression. The Modbus tables match on DK, the others on
                ' REFSNAME.
                Dim ConfList As New List(Of (Table As String, Join As String, Expression As String)) _
                        From {("TCONFIGNMODBUSMASTERREADADDR", "DK", Sql10T), ("TCONFIGNMODBUSMASTERWRITEADDR", "DK", Sql10F), ("TCONFIGNMODBUSSLAVEDKADDR", "DK", Sql10T),
                              ("TCONFIGUDPCMIREAD", "REFSNAME", Sql10T), ("TCONFIGUDPCMIWRITE", "REFSNAME", Sql10F), ("TCONFIGOPCCLIENTREADADD", "REFSNAME", Sql10T),
                              ("TCONFIGOPCCLIENTWRITEADD", "REFSNAME", Sql10F), ("TCONFIGSNMPREADADDR", "REFSNAME", Sql10T), ("TCONFIGSNMPWRITEADDR", "REFSNAME", Sql10F)}
                For Each conf In ConfList
                    ' Join is a column name, not a value, so the subquery correlates with each row
                    ' being updated. A row with no match in TDATAKONFIG gets POWER(10, NULL),
                    ' which COALESCE turns back into the 1 written above.
                    Dim SubQuery As String = String.Format("(SELECT DEZIMALEN FROM TDATAKONFIG WHERE SNAME={0})", conf.Join)
                    Dim sqle As String = String.Format(conf.Expression, SubQuery)
                    ' Traced for TCONFIGSNMPWRITEADDR this becomes UPDATE TCONFIGSNMPWRITEADDR SET
                    ' FAKTOR=COALESCE((POWER(10, ((SELECT DEZIMALEN FROM TDATAKONFIG WHERE
                    ' SNAME=REFSNAME)*1))),1).
                    Dim sqlf As String = String.Format("UPDATE {0} SET FAKTOR=COALESCE(({1}),1)", conf.Table, sqle)
                    ' Results are discarded, so a failing recalculation leaves that table at the
                    ' FAKTOR of 1 set above without changing output.
                    DoExecuteNonQuery(sqlf, DBConnectionType.Config)
                Next
            Catch ex As Exception
                ' DoExecuteNonQuery catches its own errors, so this only sees failures outside
                ' those calls. output keeps whatever was summed before the failure.
                LogError(ex, True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds an integer isconfig column to TDATAKONFIG. output is 1 plus the ALTER's return, so a
    ''' failed ALTER yields 1 + -999 = -998.
    ''' </summary>
    Protected Overrides Sub DBUpdate1020_1021(ByRef output As Integer, ByVal DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try

                output = 1
                output += DoExecuteNonQuery("ALTER TABLE TDATAKONFIG ADD isconfig int", DBConnectionType.Config)

            Catch ex As Exception
                LogError(ex, True, False)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Sets output even when DBType lacks the Config flag, unlike the other steps, which leave it
    ''' untouched in that case.
    ''' </summary>
    Protected Overrides Sub DBUpdate1021_1022(ByRef output As Integer, ByVal DBType As DBConnectionType)
        'Firebird braucht kein Update
        output = 0
    End Sub
    Protected Overrides Sub DBUpdate1022_1023(ByRef output As Integer, ByVal DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = 1
                output += DoExecuteNonQuery("ALTER TABLE TCONFIGBACNETTRANSPORT ADD BBMD varchar(50)", DBConnectionType.Config)
                ' Caps output at zero: any positive sum becomes 0, while a failure such as 1 +
                ' -999 = -998 stays negative.
                output = Math.Min(output, 0)
            Catch ex As Exception
                LogError(ex, True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Creates the MQTT broker, read and write tables. The broker port defaults to 1883 and tls to
    ''' 0. output starts at 3 and gets the return of each CREATE TABLE.
    ''' </summary>
    Protected Overrides Sub DBUpdate1023_1024(ByRef output As Integer, ByVal DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = 3
                output += DoExecuteNonQuery(String.Format("CREATE TABLE TConfigMQTTBroker (sname {0},bez {1},ip {2},port integer default 1883,username {3},pass {4},tls integer default 0)",
                                                _Varchar255Function, _Varchar255Function, _Varchar255Function, _Varchar255Function, _Varchar255Function), DBConnectionType.Config)
                output += DoExecuteNonQuery(String.Format("CREATE TABLE TConfigMQTTRead (refsname {0},dk {1},Topic {2})", _Varchar255Function, _Varchar255Function, _Varchar255Function), DBConnectionType.Config)
                output += DoExecuteNonQuery(String.Format("CREATE TABLE TConfigMQTTWrite (refsname {0},dk {1},Topic {2})", _Varchar255Function, _Varchar255Function, _Varchar255Function), DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Creates TAPIKEYS through CreateTable with ID as the key column named in its third argument.
    ''' name is declared not null unique, so two keys cannot share a name. output starts at -1 plus
    ''' the helper's return.
    ''' </summary>
    Protected Overrides Sub DBUpdate1024_1025(ByRef output As Integer, ByVal DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = -1
                output += CreateTable("TAPIKEYS", String.Format("ID int not null, name {0} not null unique, description {1}, validfrom timestamp, validto timestamp, isactive int default 0, apikey {2}, access int default 0", _Varchar255Function, _Varchar255Function, _Varchar255Function), "ID", DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores the system setting router_connection_is_secure with text value 1 through
    ''' schreibeXNSystem. output is -1 plus that call's return.
    ''' </summary>
    Protected Overrides Sub DBUpdate1025_1026(ByRef output As Integer, ByVal DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = -1
                output += schreibeXNSystem(New clsXNSystem With {.BEZ = "router_connection_is_secure", .WERTTEXT = "1"}, DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds a BACnetOrder column defaulting to 999999, then writes 999999 into the existing rows
    ''' too. Only the ALTER's return is added to the starting value of 1.
    ''' </summary>
    Protected Overrides Sub DBUpdate1026_1027(ByRef output As Integer, ByVal DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = 1
                output += DoExecuteNonQuery("ALTER TABLE TCONFIGBACNETSERVERPROP ADD BACnetOrder int default 999999", DBConnectionType.Config)
                DoExecuteNonQuery("UPDATE TCONFIGBACNETSERVERPROP SET BACNETORDER=999999", DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False)
            End Try
        End If
    End Sub

#End Region
#End Region
    ''' <summary>
    ''' Lets provider-neutral base code build parameters without referring to FirebirdClient types.
    ''' </summary>
    Public Overrides Function GetDBParameter(ByVal name As String, ByVal value As Object) As DbParameter
        Dim p As DbParameter = New FbParameter(name, value)
        Return p
    End Function

    ''' <summary>
    ''' Returns Nothing after logging if the command cannot be created, so callers must check before
    ''' use.
    ''' </summary>
    Public Overrides Function GetDBCommand() As DbCommand
        Try
            Return New FbCommand()
        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The table name is concatenated into the statement, not bound as a parameter. A -999 failure
    ''' from DoExecuteNonQuery is discarded here.
    ''' </summary>
    Public Overrides Sub DeleteAllFromTable(ByVal tablename As String, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config)
        Try
            DoExecuteNonQuery("DELETE FROM " & tablename, ConnType)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to the Firebird version. The command passed ByRef comes back holding whatever
    ''' command and connection were created inside.
    ''' </summary>
    Public Overrides Function DoExecuteReader(ByVal _statement As String, ByRef commandobj As DbCommand, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As DbDataReader
        Return DoFBExecuteReader(_statement, commandobj, ConnType)
    End Function

    ''' <summary>
    ''' _statement is used only when commandobj is Nothing. A supplied command runs with its own
    ''' CommandText, and a connection is opened only if the command has none. Returns Nothing after
    ''' logging on failure.
    ''' </summary>
    Public Function DoFBExecuteReader(ByVal _statement As String, ByRef commandobj As FbCommand, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As FbDataReader
        Dim Resp As FbDataReader = Nothing
        Dim conn As FbConnection = Nothing
        Try


            If commandobj Is Nothing Then
                commandobj = New FbCommand() With {.CommandText = _statement}
            End If

            If commandobj.Connection Is Nothing Then
                conn = GetNewFBConnection(ConnType, True, "")
                commandobj.Connection = conn
            End If

            Resp = commandobj.ExecuteReader
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' Only Nothing is handed to ReleaseFBObjects, so the connection and command stay with
            ' the caller through commandobj. The returned reader still depends on them.
            ReleaseFBObjects(Nothing, Nothing, Nothing)
        End Try

        Return Resp
    End Function

    ''' <summary>
    ''' Each call opens its own connection. Parameters are added in list order, and a Nothing list
    ''' runs the statement unparameterised. Returns the driver's affected-row count, or -999 after
    ''' logging on any error.
    ''' </summary>
    Public Overrides Function DoExecuteNonQuery(ByVal _statement As String, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer
        Dim conn As FbConnection = Nothing
        Dim cmd As FbCommand = Nothing
        Try
            conn = GetNewFBConnection(ConnType, True, "")
            cmd = New FbCommand(_statement, conn)
            If Not IsNothing(SQLParameters) Then
                For Each para In SQLParameters
                    cmd.Parameters.Add(para)
                Next
            End If
            Return cmd.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex, True, False)
            Return -999
        Finally
            ReleaseFBObjects(conn, cmd, Nothing)
        End Try
    End Function
    Public Overrides Function DoExecuteNonQuery(ByRef commandobj As DbCommand, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Return DoFBExecuteNonQuery(commandobj, ConnType)
    End Function

    ''' <summary>
    ''' A Nothing command passes the ?. test, then fails on the Connection assignment; that error is
    ''' logged and 0 returned. A command that already has a connection keeps it.
    ''' </summary>
    Public Function DoFBExecuteNonQuery(ByRef commandobj As DbCommand, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Dim conn As FbConnection = Nothing
        Try
            If commandobj?.Connection Is Nothing Then
                conn = GetNewFBConnection(ConnType, True, "")
                commandobj.Connection = conn
            End If

            Return commandobj.ExecuteNonQuery

        Catch ex As Exception
            LogError(ex, True, False)
            ' 0 on error is the same value as a statement that touched no rows.
            Return 0
        Finally

            ' The caller's command is always passed for release. conn is Nothing when the command
            ' brought its own connection.
            ReleaseFBObjects(conn, CType(commandobj, FbCommand), Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Same connection and parameter handling as DoExecuteNonQuery, but the first column of the
    ''' first row is converted to Integer, and errors return 0.
    ''' </summary>
    Public Overrides Function DoExecuteScalar(ByVal _statement As String, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer
        Dim conn As FbConnection = Nothing
        Dim cmd As FbCommand = Nothing
        Try
            conn = GetNewFBConnection(ConnType, True, "")
            cmd = New FbCommand(_statement, conn)
            If Not IsNothing(SQLParameters) Then
                For Each para In SQLParameters
                    cmd.Parameters.Add(para)
                Next
            End If
            ' Convert.ToInt32 rounds half to even, so a scalar of 2.5 gives 2 and 7.5 gives 8. A
            ' DBNull result throws and ends in the 0 fallback.
            Dim res As Integer = Convert.ToInt32(cmd.ExecuteScalar)
            Return res
        Catch ex As Exception
            LogError(ex, True, False)
            Return 0
        Finally
            ReleaseFBObjects(conn, cmd, Nothing)
        End Try
    End Function

    Public Overrides Function DoExecuteScalar(ByRef commandobj As DbCommand, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Return DoFBExecuteScalar(commandobj, ConnType)
    End Function

    ''' <summary>
    ''' Mirrors DoFBExecuteNonQuery: a connection is created only when the command lacks one, errors
    ''' give 0, and the command is released afterwards.
    ''' </summary>
    Public Function DoFBExecuteScalar(ByRef commandobj As DbCommand, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Dim conn As FbConnection = Nothing
        Try
            If commandobj?.Connection Is Nothing Then
                conn = GetNewFBConnection(ConnType, True, "")
                commandobj.Connection = conn
            End If
            Dim res As Integer = Convert.ToInt32(commandobj.ExecuteScalar)
            Return res
        Catch ex As Exception
            LogError(ex, True, False)
            Return 0
        Finally
            ReleaseFBObjects(conn, CType(commandobj, FbCommand), Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Maps a data-config type to the Firebird column type text used in DDL. _nix and any unlisted
    ''' value give an empty string, meaning no column type.
    ''' </summary>
    Public Overrides Function GetDKKonfigTableValueType(myType As clsDataKonfig.DataKonfigTyp) As String
        Select Case myType
            Case clsDataKonfig.DataKonfigTyp._nix
                Return ""
            Case clsDataKonfig.DataKonfigTyp._Integer
                Return "Integer"
            Case clsDataKonfig.DataKonfigTyp._Integer
                Return "smallint"
            Case clsDataKonfig.DataKonfigTyp._Numeric
                Return _Numeric18_6Function
            Case clsDataKonfig.DataKonfigTyp._String
                Return _VarcharMaxFunction
            Case clsDataKonfig.DataKonfigTyp._String
                Return "BLOB SUB_TYPE TEXT"
            Case clsDataKonfig.DataKonfigTyp._DateTime
                Return "timestamp"
            Case Else
                Return ""
        End Select
    End Function

    Public Overrides Function HandleFormattedHistoryValueQuery(ID As Long, query As String, mode As clsLastgang.CalculationMode) As List(Of LastgangHistoryValue)
        Dim result As New List(Of LastgangHistoryValue)
        Dim objCommand As New FbCommand()
        Dim reader As FbDataReader = Nothing
        Try
            objCommand.Connection = GetNewFBConnection(DBConnectionType.History, True, "")
            objCommand.CommandText &= query
            objCommand.Parameters.Clear()

            objCommand.Parameters.AddWithValue("@ID", ID)
            reader = objCommand.ExecuteReader
            While reader.Read
                Dim historyvalue As New LastgangHistoryValue
                If Not IsDBNull(reader("Wertsumme")) Then
                    historyvalue.Value = Convert.ToDouble(reader("Wertsumme"))
                End If
                If Not IsDBNull(reader("Stunde")) Then
                    historyvalue.Hour = Convert.ToInt32(reader("Stunde"))
                End If
                ' Wochentag is read only in the seven-day mode, so queries for other modes need
                ' not return that column.
                If mode = clsLastgang.CalculationMode.SevenDays24HoursPerWeek Then
                    If Not IsDBNull(reader("Wochentag")) Then
                        historyvalue.Weekday = Convert.ToInt32(reader("Wochentag"))
                    End If
                End If
                result.Add(historyvalue)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' Runs even when ExecuteReader failed, in which case reader is still Nothing.
            ReleaseFBObjects(objCommand.Connection, objCommand, reader)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Uses the base value when it is present, and falls back to 2.5 only when it is blank or
    ''' whitespace.
    ''' </summary>
    Public Overrides Function GetDBSubVersion() As String
        Dim res As String = MyBase.GetDBSubVersion
        If String.IsNullOrWhiteSpace(res) Then
            Return "2.5"
        Else
            Return res
        End If

    End Function

    ''' <summary>
    ''' Reads column names from Firebird's rdb$relation_fields. tableName must match
    ''' rdb$relation_name as stored, which is upper case for unquoted identifiers. A blank name
    ''' returns an empty list without a query.
    ''' </summary>
    Public Overrides Function GetColumnNamesForTable(tableName As String, connectionType As DBConnectionType) As List(Of String)
        If String.IsNullOrWhiteSpace(tableName) Then
            Return New List(Of String)
        End If
        Dim result As New List(Of String)
        Dim objCommand As New FbCommand()
        Dim reader As FbDataReader = Nothing
        Try
            objCommand.Connection = GetNewFBConnection(connectionType, True, "")
            objCommand.CommandText &= "Select rdb$field_name from rdb$relation_fields where rdb$relation_name=@tablename"
            objCommand.Parameters.Clear()

            objCommand.Parameters.AddWithValue("@tablename", tableName)
            reader = objCommand.ExecuteReader
            While reader.Read
                Dim collumnName As String = ""
                If Not IsDBNull(reader("rdb$field_name")) Then
                    collumnName = CType(reader("rdb$field_name"), String)
                End If
                ' Skips NULL or blank names. The rest are trimmed because the system column pads
                ' names with spaces.
                If String.IsNullOrWhiteSpace(collumnName) Then Continue While

                result.Add(collumnName.Trim())
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(objCommand.Connection, objCommand, reader)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns -99 when no binary column is found or the rename throws, and -1 when the column is
    ''' already binarydata (compared case-insensitively). Otherwise it returns RenameColumn's result
    ''' for TBILDER, with the column typed BLOB default NULL.
    ''' </summary>
    Protected Overrides Function RenameBilderBinaryColumn() As Integer
        Dim columnName As String = MyBase.GetBinaryColumnForBilderTable()
        If String.IsNullOrWhiteSpace(columnName) Then
            Return -99
        ElseIf String.Equals(columnName, "binarydata", StringComparison.CurrentCultureIgnoreCase) Then
            Return -1
        Else
            Try

                Return RenameColumn("TBILDER", columnName, "binarydata", "BLOB default NULL", DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False)
                Return -99
            End Try
        End If

    End Function
End Class
