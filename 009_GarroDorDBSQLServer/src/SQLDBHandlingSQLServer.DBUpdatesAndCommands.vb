' Supplies the SQL Server side of the shared database handler: versioned schema-upgrade steps for
' the configuration database, plus the helpers that build parameters and commands and run
' statements. Each upgrade step acts only when DBType includes the Config flag and runs its SQL
' through DoExecuteNonQuery. It reports through the ByRef output, which starts at the number of
' DDL calls so that each one returning -1 brings the total back to 0; a failure result of -999
' leaves it negative. The execution helpers open a connection per call with GetNewSqlConnection
' and pass it to ReleaseSQLObjects afterwards. Errors are logged with LogError instead of
' rethrown, so callers see sentinel results.
Imports CBase
Imports CryptoLib.Base64
Imports CryptoLib.DecryptString
Imports SiMon_Classes
Imports SiMon_Classes.PortingFromFramework

Imports System.Security.Cryptography
Imports System.Data.Common
Imports GarroDor.DB

Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase

#Region "Data Update Versions"
    ''' <summary>
    ''' Adds a FAKTOR column to nine read/write address tables, sets it to 1, then derives each
    ''' row's factor from the DEZIMALEN of the matching TDATAKONFIG entry. Output starts at 9, one
    ''' per ALTER, so nine ALTERs returning -1 each leave it at 0.
    ''' </summary>
    Protected Overrides Sub DBUpdate1019_1020(ByRef output As Integer, ByVal DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                ' The default of 1 only covers rows inserted later; existing rows stay NULL after
                ' ADD, which is why each ALTER is followed by an explicit UPDATE.
                Dim numericstring As String = $"{numeric18_6Function} default 1"
                output = 9
                output += DoExecuteNonQuery($"ALTER TABLE TCONFIGNMODBUSMASTERREADADDR ADD FAKTOR {numericstring}")
                ' The UPDATE results are not added to output because they are row counts, which
                ' would push the running total away from 0.
                DoExecuteNonQuery($"UPDATE TCONFIGNMODBUSMASTERREADADDR SET FAKTOR=1")
                output += DoExecuteNonQuery($"ALTER TABLE TCONFIGNMODBUSMASTERWRITEADDR ADD FAKTOR {numericstring}")
                DoExecuteNonQuery($"UPDATE TCONFIGNMODBUSMASTERWRITEADDR SET FAKTOR=1")
                output += DoExecuteNonQuery($"ALTER TABLE TCONFIGNMODBUSSLAVEDKADDR ADD FAKTOR {numericstring}")
                DoExecuteNonQuery($"UPDATE TCONFIGNMODBUSSLAVEDKADDR SET FAKTOR=1")
                output += DoExecuteNonQuery($"ALTER TABLE TCONFIGUDPCMIREAD ADD FAKTOR {numericstring}")
                DoExecuteNonQuery($"UPDATE TCONFIGUDPCMIREAD SET FAKTOR=1")
                output += DoExecuteNonQuery($"ALTER TABLE TCONFIGUDPCMIWRITE ADD FAKTOR {numericstring}")
                DoExecuteNonQuery($"UPDATE TCONFIGUDPCMIWRITE SET FAKTOR=1")
                output += DoExecuteNonQuery($"ALTER TABLE TCONFIGOPCCLIENTREADADD ADD FAKTOR {numericstring}")
                DoExecuteNonQuery($"UPDATE TCONFIGOPCCLIENTREADADD SET FAKTOR=1")
                output += DoExecuteNonQuery($"ALTER TABLE TCONFIGOPCCLIENTWRITEADD ADD FAKTOR {numericstring}")
                DoExecuteNonQuery($"UPDATE TCONFIGOPCCLIENTWRITEADD SET FAKTOR=1")
                output += DoExecuteNonQuery($"ALTER TABLE TCONFIGSNMPREADADDR ADD FAKTOR {numericstring}")
                DoExecuteNonQuery($"UPDATE TCONFIGSNMPREADADDR SET FAKTOR=1")
                output += DoExecuteNonQuery($"ALTER TABLE TCONFIGSNMPWRITEADDR ADD FAKTOR {numericstring}")
                DoExecuteNonQuery($"UPDATE TCONFIGSNMPWRITEADDR SET FAKTOR=1")


                ' {0} is later filled with a DEZIMALEN subquery. Read tables get 10 to the
                ' negative power and write tables get 10 to the positive power, so DEZIMALEN 2
                ' gives 0.01 for reads and 100 for writes.
                Dim dkfaktorReadFunc = "POWER(CAST(10 as " & numeric18_6Function & "), ({0}*-1))"
                Dim dkfaktorWriteFunc = "POWER(CAST(10 as " & numeric18_6Function & "), ({0}*1))"
                ' Each tuple is (table, column holding the TDATAKONFIG SNAME, factor formula).
                ' Modbus tables link through DK; the others link through REFSNAME.
                Dim clist = New List(Of (String, String, String))
                clist.Add(("TCONFIGNMODBUSMASTERREADADDR", "DK", dkfaktorReadFunc))
                clist.Add(("TCONFIGNMODBUSMASTERWRITEADDR", "DK", dkfaktorWriteFunc))
                clist.Add(("TCONFIGNMODBUSSLAVEDKADDR", "DK", dkfaktorReadFunc))
                clist.Add(("TCONFIGUDPCMIREAD", "REFSNAME", dkfaktorReadFunc))
                clist.Add(("TCONFIGUDPCMIWRITE", "REFSNAME", dkfaktorWriteFunc))
                clist.Add(("TCONFIGOPCCLIENTREADADD", "REFSNAME", dkfaktorReadFunc))
                clist.Add(("TCONFIGOPCCLIENTWRITEADD", "REFSNAME", dkfaktorWriteFunc))
                clist.Add(("TCONFIGSNMPREADADDR", "REFSNAME", dkfaktorReadFunc))
                clist.Add(("TCONFIGSNMPWRITEADDR", "REFSNAME", dkfaktorWriteFunc))

                For Each cfgitem In clist
                    ' The column name goes in unquoted, so the subquery matches each row's own DK
                    ' or REFSNAME value against TDATAKONFIG.SNAME. A row with no match keeps 1
                    ' as its factor. More than one match raises an error, which ends the loop and
                    ' leaves the remaining tables at factor 1.
                    Dim selquery = String.Format("(SELECT DEZIMALEN FROM TDATAKONFIG WHERE SNAME={0})", cfgitem.Item2)
                    ' For a Modbus read row this yields POWER(CAST(10 as ...), ((SELECT DEZIMALEN
                    ' FROM TDATAKONFIG WHERE SNAME=DK)*-1)).
                    Dim newquery = String.Format(cfgitem.Item3, selquery)
                    ' This has no WHERE clause, so it overwrites every row's FAKTOR; a NULL result
                    ' falls back to the 1 written above.
                    Dim updquery = String.Format("UPDATE {0} SET FAKTOR=ISNULL(({1}),1)", cfgitem.Item1, newquery)
                    ' DoExecuteNonQuery logs its own failures and returns -999 instead of
                    ' throwing; that result is discarded here.
                    DoExecuteNonQuery(updquery)
                Next

            Catch ex As Exception
                LogError(ex, True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds the nullable isconfig column to TDATAKONFIG; output reaches 0 when the ALTER returns
    ''' -1.
    ''' </summary>
    Protected Overrides Sub DBUpdate1020_1021(ByRef output As Integer, ByVal DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = 1
                output += DoExecuteNonQuery($"ALTER TABLE TDATAKONFIG ADD isconfig int")
            Catch ex As Exception
                LogError(ex, True, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Renames FAKTOR to FAKTORfix and back on all nine tables, passing the numeric18_6 default-1
    ''' definition with each rename. The 2 added before each pair is offset when both RenameColumn
    ''' calls return -1, so a clean run ends at 0.
    ''' </summary>
    Protected Overrides Sub DBUpdate1021_1022(ByRef output As Integer, ByVal DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                Dim numericstring As String = $"{numeric18_6Function} default 1"
                output = 2
                output += RenameColumn("TCONFIGNMODBUSMASTERREADADDR", "FAKTOR", "FAKTORfix", numericstring, DBConnectionType.Config)
                output += RenameColumn("TCONFIGNMODBUSMASTERREADADDR", "FAKTORfix", "FAKTOR", numericstring, DBConnectionType.Config)
                output += 2
                output += RenameColumn("TCONFIGNMODBUSMASTERWRITEADDR", "FAKTOR", "FAKTORfix", numericstring, DBConnectionType.Config)
                output += RenameColumn("TCONFIGNMODBUSMASTERWRITEADDR", "FAKTORfix", "FAKTOR", numericstring, DBConnectionType.Config)
                output += 2
                output += RenameColumn("TCONFIGNMODBUSSLAVEDKADDR", "FAKTOR", "FAKTORfix", numericstring, DBConnectionType.Config)
                output += RenameColumn("TCONFIGNMODBUSSLAVEDKADDR", "FAKTORfix", "FAKTOR", numericstring, DBConnectionType.Config)
                output += 2
                output += RenameColumn("TCONFIGUDPCMIREAD", "FAKTOR", "FAKTORfix", numericstring, DBConnectionType.Config)
                output += RenameColumn("TCONFIGUDPCMIREAD", "FAKTORfix", "FAKTOR", numericstring, DBConnectionType.Config)
                output += 2
                output += RenameColumn("TCONFIGUDPCMIWRITE", "FAKTOR", "FAKTORfix", numericstring, DBConnectionType.Config)
                output += RenameColumn("TCONFIGUDPCMIWRITE", "FAKTORfix", "FAKTOR", numericstring, DBConnectionType.Config)
                output += 2
                output += RenameColumn("TCONFIGOPCCLIENTREADADD", "FAKTOR", "FAKTORfix", numericstring, DBConnectionType.Config)
                output += RenameColumn("TCONFIGOPCCLIENTREADADD", "FAKTORfix", "FAKTOR", numericstring, DBConnectionType.Config)
                output += 2
                output += RenameColumn("TCONFIGOPCCLIENTWRITEADD", "FAKTOR", "FAKTORfix", numericstring, DBConnectionType.Config)
                output += RenameColumn("TCONFIGOPCCLIENTWRITEADD", "FAKTORfix", "FAKTOR", numericstring, DBConnectionType.Config)
                output += 2
                output += RenameColumn("TCONFIGSNMPREADADDR", "FAKTOR", "FAKTORfix", numericstring, DBConnectionType.Config)
                output += RenameColumn("TCONFIGSNMPREADADDR", "FAKTORfix", "FAKTOR", numericstring, DBConnectionType.Config)
                output += 2
                output += RenameColumn("TCONFIGSNMPWRITEADDR", "FAKTOR", "FAKTORfix", numericstring, DBConnectionType.Config)
                output += RenameColumn("TCONFIGSNMPWRITEADDR", "FAKTORfix", "FAKTOR", numericstring, DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False)
            End Try
        End If
    End Sub

    Protected Overrides Sub DBUpdate1022_1023(ByRef output As Integer, ByVal DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                output = 1
                output += DoExecuteNonQuery($"ALTER TABLE TCONFIGBACNETTRANSPORT ADD BBMD varchar(50)")
                ' Clamps the result to 0 or below: -1 from the ALTER gives 0, while -999 from a
                ' failure gives -998.
                output = Math.Min(output, 0)
            Catch ex As Exception
                LogError(ex, True, False)
            End Try
        End If
    End Sub

    Protected Overrides Sub DBUpdate1023_1024(ByRef output As Integer, ByVal DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                ' Three CREATE TABLE statements, each returning -1 on success, bring output from 3
                ' to 0. The broker table defaults port to 1883 and tls to 0.
                output = 3
                output += DoExecuteNonQuery($"CREATE TABLE TConfigMQTTBroker (sname {varchar255Function},bez {varchar255Function},ip {varchar255Function},port integer default 1883,username {varchar255Function},pass {varchar255Function},tls integer default 0)")
                output += DoExecuteNonQuery($"CREATE TABLE TConfigMQTTRead (refsname {varchar255Function},dk {varchar255Function},Topic {varchar255Function})")
                output += DoExecuteNonQuery($"CREATE TABLE TConfigMQTTWrite (refsname {varchar255Function},dk {varchar255Function},Topic {varchar255Function})")

            Catch ex As Exception
                LogError(ex, True, False)
            End Try
        End If
    End Sub

    Protected Overrides Sub DBUpdate1024_1025(ByRef output As Integer, ByVal DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                ' Starting at -1 makes output 0 when CreateTable returns 1. The name column is NOT
                ' NULL and UNIQUE, so a second key with the same name is rejected.
                output = -1
                output += CreateTable("TAPIKEYS", $"ID {autoincText}, name {varchar255Function} not null unique, description {varchar255Function}, validfrom {timestampFunction}, validto {timestampFunction}, isactive int default 0, apikey {varchar255Function}, access int default 0", DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False)
            End Try
        End If
    End Sub

    Protected Overrides Sub DBUpdate1025_1026(ByRef output As Integer, ByVal DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                ' Stores one system setting in the config database. Output becomes 0 when
                ' schreibeXNSystem returns 1.
                output = -1
                output += schreibeXNSystem(New clsXNSystem() With {.BEZ = "router_connection_is_secure", .WERTTEXT = "1"}, DBConnectionType.Config)
            Catch ex As Exception
                LogError(ex, True, False)
            End Try
        End If
    End Sub

    Protected Overrides Sub DBUpdate1026_1027(ByRef output As Integer, ByVal DBType As DBConnectionType)
        If DBType.HasFlag(DBConnectionType.Config) Then
            Try
                ' The default fills new rows only, so the UPDATE sets every existing BACnet
                ' property to 999999 as well.
                output = 1
                output += DoExecuteNonQuery($"ALTER TABLE TCONFIGBACNETSERVERPROP ADD BACnetOrder int default 999999")
                DoExecuteNonQuery($"UPDATE TCONFIGBACNETSERVERPROP SET BACnetOrder=999999")
            Catch ex As Exception
                LogError(ex, True, False)
            End Try
        End If
    End Sub
#End Region

#Region "DBQueries"
#Region "Parameters"
    ''' <summary>
    ''' SqlParameter infers the SQL type from the runtime type of value, since no explicit type is
    ''' given here.
    ''' </summary>
    Public Overrides Function GetDBParameter(name As String, value As Object) As DbParameter
        Return New SqlClient.SqlParameter(name, value)
    End Function
#End Region

#Region "Commands"
    ''' <summary>
    ''' Returns Nothing only if construction throws. The command has no text or connection yet, and
    ''' the Do…Execute helpers attach a connection when none is set.
    ''' </summary>
    Public Overrides Function GetDBCommand() As Common.DbCommand
        Try
            Return New SqlClient.SqlCommand()
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' Löscht alle Einträge von einer Tabelle in der DB
    ''' </summary>
    ''' <param name="tablename"></param>
    ''' <param name="ConnType"></param>
    Public Overrides Sub DeleteAllFromTable(tablename As String, Optional ConnType As DBConnectionType = DBConnectionType.Config)
        ' tablename is interpolated into the SQL as is, so it must be a bare table name. Failures
        ' inside DoExecuteNonQuery are logged there and do not reach this Catch.
        Try
            DoExecuteNonQuery($"DELETE FROM {tablename}", ConnType)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

    End Sub

#Region "Execute"
    ''' <summary>
    ''' Delegates to the SqlClient overload so the base class can work with the provider-neutral
    ''' DbCommand type.
    ''' </summary>
    Public Overrides Function DoExecuteReader(_statement As String, ByRef commandobj As Common.DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Common.DbDataReader
        Return DoSQLExecuteReader(_statement, commandobj, ConnType)
    End Function

    ''' <summary>
    ''' Accepts either a ready command or only SQL text. With a Nothing command it builds one from
    ''' _statement; otherwise _statement is ignored and the command's own text runs. On failure it
    ''' logs and returns Nothing.
    ''' </summary>
    Public Function DoSQLExecuteReader(_statement As String, ByRef commandobj As SqlClient.SqlCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As SqlClient.SqlDataReader
        Dim rdr As SqlClient.SqlDataReader = Nothing
        Dim myDBConn As SqlClient.SqlConnection = Nothing
        Try
            If commandobj Is Nothing Then
                commandobj = New SqlClient.SqlCommand With {
                        .CommandText = _statement
                    }
            End If

            ' A connection is only created when the command has none, so a caller-supplied
            ' connection and its state are reused as they are.
            If commandobj?.Connection Is Nothing Then
                myDBConn = GetNewSqlConnection(ConnType, True, "")
                commandobj.Connection = myDBConn
            End If
            rdr = commandobj.ExecuteReader
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' Passes Nothing for all three objects, so the connection attached above is not handed
            ' to ReleaseSQLObjects here and stays with the returned reader and with the command
            ' that goes back to the caller by reference.
            ReleaseSQLObjects(Nothing, Nothing, Nothing)
        End Try
        Return rdr
    End Function

    ''' <summary>
    ''' Opens a fresh connection, appends any parameters, and returns ExecuteNonQuery's count: rows
    ''' affected for INSERT, UPDATE and DELETE, and -1 for DDL. Any exception is logged and yields
    ''' -999, the value the upgrade steps rely on to leave output nonzero.
    ''' </summary>
    Public Overrides Function DoExecuteNonQuery(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.Config, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer
        Dim anz As Integer = 0
        Dim myDBConn As SqlClient.SqlConnection = Nothing
        Dim mySQLCmd As SqlClient.SqlCommand = Nothing
        Dim myRdr As SqlClient.SqlDataReader = Nothing
        Try
            myDBConn = GetNewSqlConnection(ConnType, True, "")
            mySQLCmd = New SqlClient.SqlCommand(_statement, myDBConn)
            If Not PortingFromFramework.IsNothing(SQLParameters) Then
                For Each _curParam In SQLParameters
                    ' Parameter objects are added as they are, so a list whose parameters already
                    ' belong to another command will fail to add and land in the Catch.
                    mySQLCmd.Parameters.Add(_curParam)
                Next
            End If
            anz = mySQLCmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            anz = -999
        Finally
            ReleaseSQLObjects(myDBConn, mySQLCmd, myRdr)
        End Try

        Return anz
    End Function

    ''' <summary>
    ''' Provider-neutral entry point that forwards to DoSQLExecuteNonQuery.
    ''' </summary>
    Public Overrides Function DoExecuteNonQuery(ByRef commandobj As Common.DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Return DoSQLExecuteNonQuery(commandobj, ConnType)
    End Function

    ''' <summary>
    ''' Runs a caller-built command and attaches a new connection only if it has none. Unlike the
    ''' string overload, failures return 0. A Nothing command passes the null-conditional check and
    ''' then throws on the Connection assignment, so it also ends at 0 after logging.
    ''' </summary>
    Public Function DoSQLExecuteNonQuery(ByRef commandobj As Common.DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Dim anz As Integer = 0
        Dim myDBConn As SqlClient.SqlConnection = Nothing
        Try
            If commandobj?.Connection Is Nothing Then
                myDBConn = GetNewSqlConnection(ConnType, True, "")
                commandobj.Connection = myDBConn
            End If
            anz = commandobj.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            anz = 0
        Finally
            ' The command must be a SqlCommand for this cast. Both the command and any connection
            ' created here go to ReleaseSQLObjects once the call finishes.
            ReleaseSQLObjects(myDBConn, DirectCast(commandobj, SqlClient.SqlCommand), Nothing)
        End Try
        Return anz
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as Integer. The Return inside Try still runs the
    ''' Finally release first. A NULL result becomes 0 through Convert.ToInt32, a DBNull or
    ''' non-numeric value throws and gives -1, and any other failure also returns -1.
    ''' </summary>
    Public Overrides Function DoExecuteScalar(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.Config, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer
        Dim ret As Integer
        Dim myDBConn As SqlClient.SqlConnection = Nothing
        Dim mySQLCmd As SqlClient.SqlCommand = Nothing
        Dim myRdr As SqlClient.SqlDataReader = Nothing

        Try
            myDBConn = GetNewSqlConnection(ConnType, True, "")
            mySQLCmd = New SqlClient.SqlCommand(_statement, myDBConn)
            If Not PortingFromFramework.IsNothing(SQLParameters) Then
                For Each _curParam In SQLParameters
                    mySQLCmd.Parameters.Add(_curParam)
                Next
            End If
            ret = Convert.ToInt32(mySQLCmd.ExecuteScalar)
            Return ret
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(myDBConn, mySQLCmd, myRdr)
        End Try
        Return -1
    End Function

    Public Overrides Function DoExecuteScalar(ByRef commandobj As Common.DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Return DoSQLExecuteScalar(commandobj, ConnType)
    End Function

    ''' <summary>
    ''' Same flow as DoSQLExecuteNonQuery, but the first column of the first row is converted to
    ''' Integer, and failures return -1 rather than 0.
    ''' </summary>
    Public Function DoSQLExecuteScalar(ByRef commandobj As Common.DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Dim ret As Integer
        Dim myDBConn As SqlClient.SqlConnection = Nothing
        Try
            If commandobj?.Connection Is Nothing Then
                myDBConn = GetNewSqlConnection(ConnType, True, "")
                commandobj.Connection = myDBConn
            End If
            ret = Convert.ToInt32(commandobj.ExecuteScalar)
            Return ret
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(myDBConn, DirectCast(commandobj, SqlClient.SqlCommand), Nothing)
        End Try
        Return -1
    End Function

#End Region
#End Region

#Region "DBConversionHelper"
#End Region

    ''' <summary>
    ''' Maps a data-config value type to the SQL column type text. _Integer gives int, _String the
    ''' varchar-max type, _XAML ntext, and _DateTime the timestamp type. _Bool and any type without
    ''' its own case give an empty string.
    ''' </summary>
    Public Overrides Function GetDKKonfigTableValueType(myType As clsDataKonfig.DataKonfigTyp) As String
        Select Case myType
            Case clsDataKonfig.DataKonfigTyp._Bool
                Return ""
            Case clsDataKonfig.DataKonfigTyp._Integer
                Return "int"
            Case clsDataKonfig.DataKonfigTyp._Integer
                Return "smallint"
            Case clsDataKonfig.DataKonfigTyp._Integer
                Return numeric18_6Function
            Case clsDataKonfig.DataKonfigTyp._String
                Return varcharMaxFunction
            Case clsDataKonfig.DataKonfigTyp._XAML
                Return "ntext"
            Case clsDataKonfig.DataKonfigTyp._DateTime
                Return timestampFunction
            Case Else
                Return ""
        End Select
    End Function

End Class
