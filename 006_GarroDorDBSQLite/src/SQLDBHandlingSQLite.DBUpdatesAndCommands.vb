' Holds the SQLite side of a database handler: a chain of schema migrations for the configuration
' database, plus the helpers that run commands, scalars and readers against it. Every migration
' returns at once unless DBType includes Config. Each one seeds the ByRef output and adds the
' results of its schema helper calls to it, and logs any exception instead of rethrowing. The
' execution helpers open a new connection through GetNewSqliteConnection whenever the command has
' none, then hand connection and command to ReleaseSqliteObjects in Finally. On failure they
' return different values: -999 for a statement non-query, 0 for a command non-query, -1 for a
' scalar and Nothing for a reader.
#Region "Imports"

Imports System.Data.Common
Imports SiMon_Classes
Imports SiMon_Classes.PortingFromFramework
Imports Microsoft.Data.Sqlite
Imports GarroDor.DB
Imports CryptoLib

#End Region ' Imports

Partial Public Class SQLDBHandlingSQLite
    Inherits SIMON.SQLDBHandlingBase

#Region "Public Methods"
    ''' <summary>
    ''' Updates the database to v 20
    ''' </summary>
    Protected Overrides Sub DBUpdate1019_1020(ByRef output As Integer, DBType As DBConnectionType)
        ' For any other connection type the method returns before touching output, so the caller's
        ' value stays as it was.
        If Not DBType.HasFlag(DBConnectionType.Config) Then Return

        Try
            '### Überarbeitung vom Faktor. /10000 soll getrennt implementiert sein


            Dim datentyp As String = $"{NumericDatatype} default 1"
            ' The start of -9 offsets the nine AddColumn calls that follow, so output ends at 0
            ' when each call returns 1.
            output = -9
            output += AddColumn("TCONFIGNMODBUSMASTERREADADDR", "FAKTOR", datentyp, DBConnectionType.Config)
            ' This UPDATE runs whether or not AddColumn succeeded, so a FAKTOR column that already
            ' existed is reset to 1 as well.
            DoExecuteNonQuery("UPDATE TCONFIGNMODBUSMASTERREADADDR SET FAKTOR=1")
            output += AddColumn("TCONFIGNMODBUSMASTERWRITEADDR", "FAKTOR", datentyp, DBConnectionType.Config)
            DoExecuteNonQuery("UPDATE TCONFIGNMODBUSMASTERWRITEADDR SET FAKTOR=1")
            output += AddColumn("TCONFIGNMODBUSSLAVEDKADDR", "FAKTOR", datentyp, DBConnectionType.Config)
            DoExecuteNonQuery("UPDATE TCONFIGNMODBUSSLAVEDKADDR SET FAKTOR=1")
            output += AddColumn("TCONFIGUDPCMIREAD", "FAKTOR", datentyp, DBConnectionType.Config)
            DoExecuteNonQuery("UPDATE TCONFIGUDPCMIREAD SET FAKTOR=1")
            output += AddColumn("TCONFIGUDPCMIWRITE", "FAKTOR", datentyp, DBConnectionType.Config)
            DoExecuteNonQuery("UPDATE TCONFIGUDPCMIWRITE SET FAKTOR=1")
            output += AddColumn("TCONFIGOPCCLIENTREADADD", "FAKTOR", datentyp, DBConnectionType.Config)
            DoExecuteNonQuery("UPDATE TCONFIGOPCCLIENTREADADD SET FAKTOR=1")
            output += AddColumn("TCONFIGOPCCLIENTWRITEADD", "FAKTOR", datentyp, DBConnectionType.Config)
            DoExecuteNonQuery("UPDATE TCONFIGOPCCLIENTWRITEADD SET FAKTOR=1")
            output += AddColumn("TCONFIGSNMPREADADDR", "FAKTOR", datentyp, DBConnectionType.Config)
            DoExecuteNonQuery("UPDATE TCONFIGSNMPREADADDR SET FAKTOR=1")
            output += AddColumn("TCONFIGSNMPWRITEADDR", "FAKTOR", datentyp, DBConnectionType.Config)
            DoExecuteNonQuery("UPDATE TCONFIGSNMPWRITEADDR SET FAKTOR=1")

            ' potenzFormel yields 10^(-DEZIMALEN) and potenzFormelFormat yields 10^DEZIMALEN. For
            ' example, DEZIMALEN=2 gives 0.01 for read tables and 100 for write tables. The CAST
            ' makes the base use NumericDatatype rather than an integer literal.
            Dim potenzFormel As String = "POWER(CAST(10 as " & NumericDatatype & "), ({0}*-1))"
            Dim potenzFormelFormat As String = "POWER(CAST(10 as " & NumericDatatype & "), ({0}*1))"

            ' This is a list of (table, key column, formula) tuples, not a dictionary. The nine
            ' tables match the nine AddColumn calls above. Read-side tables get the negative
            ' exponent and write-side tables the positive one.
            Dim dictionary As New List(Of (String, String, String)) From {
                ("TCONFIGNMODBUSMASTERREADADDR", "DK", potenzFormel),
                ("TCONFIGNMODBUSMASTERWRITEADDR", "DK", potenzFormelFormat),
                ("TCONFIGNMODBUSSLAVEDKADDR", "DK", potenzFormel),
                ("TCONFIGUDPCMIREAD", "REFSNAME", potenzFormel),
                ("TCONFIGUDPCMIWRITE", "REFSNAME", potenzFormelFormat),
                ("TCONFIGOPCCLIENTREADADD", "REFSNAME", potenzFormel),
                ("TCONFIGOPCCLIENTWRITEADD", "REFSNAME", potenzFormelFormat),
                ("TCONFIGSNMPREADADDR", "REFSNAME", potenzFormel),
                ("TCONFIGSNMPWRITEADDR", "REFSNAME", potenzFormelFormat)
            }

            For Each tuple In dictionary
                ' Item2 is a column of the outer table, so this is a correlated subselect
                ' matching each row's DK or REFSNAME against TDATAKONFIG.SNAME. A row with no
                ' match gets NULL from the subselect, which COALESCE turns back into the 1 set
                ' above.
                Dim SNameSubSelect As String = $"(SELECT DEZIMALEN FROM TDATAKONFIG WHERE SNAME={tuple.Item2})"
                ' String.Format puts the subselect into {0}. For the Modbus read table this gives
                ' POWER(CAST(10 as ...), ((SELECT DEZIMALEN FROM TDATAKONFIG WHERE SNAME=DK)*-1)).
                Dim formel As String = String.Format(tuple.Item3, SNameSubSelect)
                ' The UPDATE has no WHERE clause, so every row of the table is recalculated.
                Dim sqlCommand = $"UPDATE {tuple.Item1} SET FAKTOR=COALESCE(({formel}),1)"
                DoExecuteNonQuery(sqlCommand)
            Next

        Catch ex As Exception
            ' After an exception, the remaining statements are skipped. output keeps whatever
            ' partial sum it had reached, and the caller is not told through an exception.
            LogError(ex, True, False)
        End Try

    End Sub


    ''' <summary>
    ''' Update the database to version 21
    ''' </summary>
    Protected Overrides Sub DBUpdate1020_1021(ByRef output As Integer, DBType As DBConnectionType)
        If Not DBType.HasFlag(DBConnectionType.Config) Then Return

        Try
            ' The -1 offsets the single AddColumn result, so output is 0 when it returns 1.
            output = -1
            output += AddColumn("TDATAKONFIG", "isconfig", IntegerDatatype, DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub


    ''' <summary>
    ''' Update to v22
    ''' </summary>
    Protected Overrides Sub DBUpdate1021_1022(ByRef output As Integer, DBType As DBConnectionType)
        If Not DBType.HasFlag(DBConnectionType.Config) Then Return

        Try
            '### Korrektur Faktor Spalte /1000

            Dim datentyp As String = $"{NumericDatatype} default 1"
            ' output starts at 2 and has 2 added before each of the other eight pairs, so it ends
            ' as 18 plus the sum of the 18 RenameColumn results. For example, it is 0 when each
            ' call returns -1.
            output = 2
            ' Each pair renames FAKTOR to FAKTORfix and back, both times with datentyp. The name
            ' ends where it started, but the column passes through RenameColumn twice with that
            ' type and default. The second call depends on the first having produced FAKTORfix.
            output += RenameColumn("TCONFIGNMODBUSMASTERREADADDR", "FAKTOR", "FAKTORfix", datentyp, DBConnectionType.Config)
            output += RenameColumn("TCONFIGNMODBUSMASTERREADADDR", "FAKTORfix", "FAKTOR", datentyp, DBConnectionType.Config)
            output += 2
            output += RenameColumn("TCONFIGNMODBUSMASTERWRITEADDR", "FAKTOR", "FAKTORfix", datentyp, DBConnectionType.Config)
            output += RenameColumn("TCONFIGNMODBUSMASTERWRITEADDR", "FAKTORfix", "FAKTOR", datentyp, DBConnectionType.Config)
            output += 2
            output += RenameColumn("TCONFIGNMODBUSSLAVEDKADDR", "FAKTOR", "FAKTORfix", datentyp, DBConnectionType.Config)
            output += RenameColumn("TCONFIGNMODBUSSLAVEDKADDR", "FAKTORfix", "FAKTOR", datentyp, DBConnectionType.Config)
            output += 2
            output += RenameColumn("TCONFIGUDPCMIREAD", "FAKTOR", "FAKTORfix", datentyp, DBConnectionType.Config)
            output += RenameColumn("TCONFIGUDPCMIREAD", "FAKTORfix", "FAKTOR", datentyp, DBConnectionType.Config)
            output += 2
            output += RenameColumn("TCONFIGUDPCMIWRITE", "FAKTOR", "FAKTORfix", datentyp, DBConnectionType.Config)
            output += RenameColumn("TCONFIGUDPCMIWRITE", "FAKTORfix", "FAKTOR", datentyp, DBConnectionType.Config)
            output += 2
            output += RenameColumn("TCONFIGOPCCLIENTREADADD", "FAKTOR", "FAKTORfix", datentyp, DBConnectionType.Config)
            output += RenameColumn("TCONFIGOPCCLIENTREADADD", "FAKTORfix", "FAKTOR", datentyp, DBConnectionType.Config)
            output += 2
            output += RenameColumn("TCONFIGOPCCLIENTWRITEADD", "FAKTOR", "FAKTORfix", datentyp, DBConnectionType.Config)
            output += RenameColumn("TCONFIGOPCCLIENTWRITEADD", "FAKTORfix", "FAKTOR", datentyp, DBConnectionType.Config)
            output += 2
            output += RenameColumn("TCONFIGSNMPREADADDR", "FAKTOR", "FAKTORfix", datentyp, DBConnectionType.Config)
            output += RenameColumn("TCONFIGSNMPREADADDR", "FAKTORfix", "FAKTOR", datentyp, DBConnectionType.Config)
            output += 2
            output += RenameColumn("TCONFIGSNMPWRITEADDR", "FAKTOR", "FAKTORfix", datentyp, DBConnectionType.Config)
            output += RenameColumn("TCONFIGSNMPWRITEADDR", "FAKTORfix", "FAKTOR", datentyp, DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

    End Sub


    ''' <summary>
    ''' Update database to v 23
    ''' </summary>
    Protected Overrides Sub DBUpdate1022_1023(ByRef output As Integer, DBType As DBConnectionType)
        If Not DBType.HasFlag(DBConnectionType.Config) Then Return

        Try
            ' The -1 offsets the one AddColumn result.
            output = -1
            output += AddColumn("TCONFIGBACNETTRANSPORT", "BBMD", TextDatatype, DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub


    ''' <summary>
    ''' Update database to v 24
    ''' </summary>
    Protected Overrides Sub DBUpdate1023_1024(ByRef output As Integer, DBType As DBConnectionType)
        If Not DBType.HasFlag(DBConnectionType.Config) Then Return

        Try
            '### Neue Tabellen für MQTT

            output = -3
            ' The -3 offsets the three CreateTable results. The broker port defaults to 1883, the
            ' standard unencrypted MQTT port, and tls defaults to 0.
            output += CreateTable("TConfigMQTTBroker", $"sname {TextDatatype},bez {TextDatatype},ip {TextDatatype},port {IntegerDatatype} default 1883,username {TextDatatype},pass {TextDatatype},tls {IntegerDatatype} default 0", DBConnectionType.Config)
            output += CreateTable("TConfigMQTTRead", $"refsname {TextDatatype},dk {TextDatatype},Topic {TextDatatype}", DBConnectionType.Config)
            output += CreateTable("TConfigMQTTWrite", $"refsname {TextDatatype},dk {TextDatatype},Topic {TextDatatype}", DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub


    ''' <summary>
    ''' Update to db version 25
    ''' creates Table TAPIKEYS
    ''' </summary>
    Protected Overrides Sub DBUpdate1024_1025(ByRef output As Integer, DBType As DBConnectionType)
        If Not DBType.HasFlag(DBConnectionType.Config) Then Return

        Try
            '### Neue Tabelle für API keys

            output = -1
            ' The unique constraint on name makes SQLite reject a second key with the same name.
            ' The -1 offsets this one CreateTable result.
            output += CreateTable("TAPIKEYS", $"id {AutoIncText}, name {TextDatatype} not null unique,description {TextDatatype}, validfrom {DateTimeDatatype}, validto {DateTimeDatatype}, isactive {IntegerDatatype} default 0, apikey {TextDatatype}, access {IntegerDatatype}", DBConnectionType.Config)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

    End Sub


    ''' <summary>
    ''' Update to db version 26
    ''' Setting router_connection_is_secure to true
    ''' </summary>
    Protected Overrides Sub DBUpdate1025_1026(ByRef output As Integer, DBType As DBConnectionType)
        If Not DBType.HasFlag(DBConnectionType.Config) Then Return

        Try
            ' output is -1 plus the result of schreibeXNSystem, in the same pattern as the schema
            ' helpers.
            output = -1
            output += Me.schreibeXNSystem(New clsXNSystem With {.BEZ = "router_connection_is_secure", .WERTTEXT = "1"}, DBConnectionType.Config) 'setzen von router_connection_is_secure (bis v0.7.0 ist kein Benutzer vorhanden und ein Account kann nicht erstellt werden)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

    End Sub

    Protected Overrides Sub DBUpdate1026_1027(ByRef output As Integer, DBType As DBConnectionType)
        If Not DBType.HasFlag(DBConnectionType.Config) Then Return

        Try
            output = -1
            ' SQLite compares identifiers case-insensitively, so BACNETORDER in the UPDATE below
            ' names this BACnetOrder column. The UPDATE also overwrites values in a column that
            ' already existed, putting every row at 999999.
            output += AddColumn("TCONFIGBACNETSERVERPROP", "BACnetOrder", $"{IntegerDatatype} default 999999", DBConnectionType.Config)
            DoExecuteNonQuery("UPDATE TCONFIGBACNETSERVERPROP SET BACNETORDER=999999")
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

    End Sub


#End Region ' Public Methods
    ''' <summary>
    ''' Returns a Parameter That must be used for SQLite Commands to ensure special characters are properly allowed
    ''' </summary>
    ''' <param name="name">The Name of the parameter</param>
    ''' <param name="value">The Value that shall be defined</param>
    ''' <returns></returns>
    Public Overrides Function GetDBParameter(name As String, value As Object) As DbParameter
        ' The value goes in as an Object, and no DbType or size is set here. Parameters built this
        ' way are SqliteParameter instances that the DoExecute helpers can add to a SqliteCommand.
        Return New SqliteParameter(name, value)
    End Function

    ''' <summary>
    ''' Returns a command with no connection or text. The DoExecute command overloads attach a new
    ''' connection when none is set. On a construction failure the result is Nothing.
    ''' </summary>
    Public Overrides Function GetDBCommand() As DbCommand
        Dim result As SqliteCommand
        Try
            result = New SqliteCommand
        Catch ex As Exception
            LogError(ex, True, False)
            result = Nothing
        End Try
        Return result
    End Function


    Public Overrides Sub DeleteAllFromTable(tablename As String, Optional ConnType As DBConnectionType = DBConnectionType.Config)
        Try
            ' The table name is concatenated into the statement, since SQLite cannot bind
            ' identifiers as parameters. With no WHERE clause, every row is removed.
            Dim SqliteCommand As String = "DELETE FROM " & tablename
            ' DoExecuteNonQuery logs its own failures and returns -999, so this Catch only sees
            ' errors raised outside that call.
            DoExecuteNonQuery(SqliteCommand, ConnType)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

    End Sub

    Public Overrides Function DoExecuteReader(_statement As String, ByRef commandobj As DbCommand, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As DbDataReader
        ' Because commandobj is passed on ByRef, a command created inside DoSQLExecuteReader is
        ' handed back to the caller.
        Return DoSQLExecuteReader(_statement, commandobj, ConnType)
    End Function


    Public Function DoSQLExecuteReader(_statement As String, ByRef commandobj As SqliteCommand, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As SqliteDataReader
        Dim result As SqliteDataReader = Nothing
        Dim mySqliteConnection As SqliteConnection = Nothing

        Try
            ' _statement is used only when no command is given. A supplied command must already
            ' carry its CommandText.
            If commandobj Is Nothing Then
                commandobj = New SqliteCommand With {
                    .CommandText = _statement
                }
            End If

            ' The connection is opened only if the command lacks one. It must stay open while the
            ' returned reader is read.
            If commandobj.Connection Is Nothing Then
                mySqliteConnection = GetNewSqliteConnection(ConnType, True, "")
                commandobj.Connection = mySqliteConnection
            End If

            result = commandobj.ExecuteReader
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' ReleaseSqliteObjects receives Nothing for all three arguments here. The connection
            ' created above therefore stays attached to commandobj for the caller to release along
            ' with the reader.
            ReleaseSqliteObjects(Nothing, Nothing, Nothing)
        End Try

        ' Returns Nothing when creating the connection or executing the command failed.
        Return result
    End Function


    Public Overrides Function DoExecuteNonQuery(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.Config, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer
        Dim result As Integer
        Dim mySqliteConnection As SqliteConnection = Nothing
        Dim myCmd As SqliteCommand = Nothing

        Try
            ' Each call gets its own connection, which Finally hands back through
            ' ReleaseSqliteObjects.
            mySqliteConnection = GetNewSqliteConnection(ConnType, True, "")
            myCmd = New SqliteCommand(_statement, mySqliteConnection)

            ' Parameters are added exactly as given. Building them with GetDBParameter makes them
            ' SqliteParameter objects that match this command.
            If SQLParameters IsNot Nothing Then
                For Each Parameter In SQLParameters
                    myCmd.Parameters.Add(Parameter)
                Next
            End If

            ' For INSERT, UPDATE and DELETE this is the number of rows affected.
            result = myCmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            ' -999 keeps a failure apart from a real count of 0. The command overload below
            ' returns 0 on failure instead.
            result = -999
        Finally
            ReleaseSqliteObjects(mySqliteConnection, myCmd, Nothing)
        End Try
        Return result
    End Function


    Public Overrides Function DoExecuteNonQuery(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Return DoSQLExecuteNonQuery(commandobj, ConnType)
    End Function


    Public Function DoSQLExecuteNonQuery(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Dim result As Integer
        Dim mySqliteConnection As SqliteConnection = Nothing

        Try
            ' With a Nothing command, the null-conditional makes this test true. The assignment
            ' below then throws, which ends in the Catch with a result of 0.
            If commandobj?.Connection Is Nothing Then
                mySqliteConnection = GetNewSqliteConnection(ConnType, True, "")
                commandobj.Connection = mySqliteConnection
            End If

            result = commandobj.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            ' A failure returns 0, the same value as a statement that affected no rows.
            result = 0
        Finally
            ' The caller's command goes to ReleaseSqliteObjects as well, even when it came with
            ' its own connection. In that case mySqliteConnection is Nothing.
            ReleaseSqliteObjects(mySqliteConnection, DirectCast(commandobj, SqliteCommand), Nothing)
        End Try

        Return result
    End Function


    Public Overrides Function DoExecuteScalar(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.Config, Optional SqliteParameters As List(Of DbParameter) = Nothing) As Integer
        Dim mySqliteConnection As SqliteConnection = Nothing
        Dim myCmd As SqliteCommand = Nothing
        Try
            mySqliteConnection = GetNewSqliteConnection(ConnType, True, "")
            myCmd = New SqliteCommand(_statement, mySqliteConnection)

            If Not IsNothing(SqliteParameters) Then
                For Each Parameter In SqliteParameters
                    myCmd.Parameters.Add(Parameter)
                Next
            End If

            ' Convert.ToInt32 maps a missing result (no rows, Nothing) to 0. A NULL value (DBNull)
            ' or a value beyond Int32 throws and ends at -1. A fractional value is rounded, so 2.5
            ' becomes 2 and 3.5 becomes 4.
            Dim result As Integer = Convert.ToInt32(myCmd.ExecuteScalar())
            Return result
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(mySqliteConnection, myCmd, Nothing)
        End Try

        ' This line is reached only after the Catch, because a successful run returns inside Try,
        ' once Finally has run.
        Return -1
    End Function


    Public Overrides Function DoExecuteScalar(ByRef commandobj As DbCommand, Optional ByVal ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Return DoSQLExecuteScalar(commandobj, ConnType)
    End Function


    Public Function DoSQLExecuteScalar(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Dim mySqliteConnection As SqliteConnection = Nothing

        Try
            ' As in DoSQLExecuteNonQuery, a Nothing command passes this test and then fails on the
            ' assignment, ending at -1.
            If commandobj?.Connection Is Nothing Then
                mySqliteConnection = GetNewSqliteConnection(ConnType, True, "")
                commandobj.Connection = mySqliteConnection
            End If

            Dim result As Integer = Convert.ToInt32(commandobj.ExecuteScalar())
            Return result
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(mySqliteConnection, DirectCast(commandobj, SqliteCommand), Nothing)
        End Try

        Return -1
    End Function

    ''' <summary>
    ''' Returns the Db type string defined in the Konfig Table depending on the ValueType of the DataKonfig
    ''' </summary>
    ''' <param name="myType">The DataKonfigTyp that shall be handled</param>
    ''' <returns></returns>
    Public Overrides Function GetDKKonfigTableValueType(myType As clsDataKonfig.DataKonfigTyp) As String
        ' Maps each DataKonfigTyp to the matching SQLite column type string from the base class.
        ' _XAML is stored as a blob.
        Select Case myType
            ' DataKonfigTyp._nix and any value not listed here return an empty string.
            Case clsDataKonfig.DataKonfigTyp._nix : Return ""
            Case clsDataKonfig.DataKonfigTyp._Integer : Return IntegerDatatype
            Case clsDataKonfig.DataKonfigTyp._Bool : Return BooleanDatatype
            Case clsDataKonfig.DataKonfigTyp._Numeric : Return NumericDatatype
            Case clsDataKonfig.DataKonfigTyp._String : Return TextDatatype
            Case clsDataKonfig.DataKonfigTyp._XAML : Return BlobDatatype
            Case clsDataKonfig.DataKonfigTyp._DateTime : Return DateTimeDatatype
        End Select

        Return ""
    End Function

    Public Overrides Function HandleFormattedHistoryValueQuery(ID As Long, query As String, mode As clsLastgang.CalculationMode) As List(Of LastgangHistoryValue)
        Dim resultList = New List(Of LastgangHistoryValue)
        Dim myCmd As New SqliteCommand
        Dim myReader As SqliteDataReader = Nothing
        Try
            ' This reads from the History database, not the Config database used by the other
            ' helpers.
            myCmd.Connection = GetNewSqliteConnection(DBConnectionType.History, True, "")
            myCmd.CommandText = query
            myCmd.Parameters.Clear()
            myCmd.Parameters.AddWithValue("@ID", ID)
            myReader = myCmd.ExecuteReader
            Dim LastgangValue As LastgangHistoryValue

            While myReader.Read()
                LastgangValue = New LastgangHistoryValue
                ' A column missing from the query throws here. The rows read so far are kept, and
                ' the list is returned after logging.
                If Not IsDBNull(myReader("Wertsumme")) Then LastgangValue.Value = Convert.ToDouble(myReader("Wertsumme"))
                If Not IsDBNull(myReader("Stunde")) Then LastgangValue.Hour = Convert.ToInt32(myReader("Stunde"))

                If mode = clsLastgang.CalculationMode.SevenDays24HoursPerWeek Then
                    If Not IsDBNull(myReader("Wochentag")) Then LastgangValue.Weekday = Convert.ToInt32(myReader("Wochentag"))
                End If

                resultList.Add(LastgangValue)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' Connection, command and reader are released together. If the connection could not be
            ' created, myCmd.Connection is Nothing here.
            ReleaseSqliteObjects(myCmd.Connection, myCmd, myReader)
        End Try

        ' On error, the list holds only the rows read before the failure, and may be empty.
        Return resultList
    End Function

End Class
