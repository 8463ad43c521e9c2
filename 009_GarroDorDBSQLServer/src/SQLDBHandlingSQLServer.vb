' Provides the SQL Server implementation of the database handling base class. It supplies SQL
' Server column type strings, counts and concatenates history values for a data configuration, and
' opens and releases SqlClient connections, commands and readers. Each query method opens its own
' history connection through GetNewSqlConnection, which builds its connection string with
' GetNewConnectionString. Each query method releases the connection, command and reader in a
' Finally block through ReleaseSQLObjects. Exceptions in the query methods are logged through
' LogError, and the method then returns its preset default instead of throwing.
Imports SiMon_Classes
Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase


    ''' <summary>
    ''' The Autoincrement specifier in the SYSOBJECTS-table by SqlServer-databases
    ''' </summary>
    Dim autoincText As String = "int IDENTITY(1,1) NOT NULL"

    ''' <summary>
    ''' The Text-Datatype specifier in the SYSOBJECTS-table by SqlServer-databases
    ''' </summary>
    Dim varcharMaxFunction As String = "VARCHAR(4000)"


    ''' <summary>
    ''' The Text255-Datatype specifier in the SYSOBJECTS-table by SqlServer-databases
    ''' </summary>
    Dim varchar255Function As String = "VARCHAR(255)"

    ''' <summary>
    ''' The Text10-Datatype specifier in the SYSOBJECTS-table by SqlServer-databases
    ''' </summary>
    Dim varchar10Function As String = "VARCHAR(10)"


    ''' <summary>
    ''' The BLOB-Datatype specifier in the SYSOBJECTS-table by SqlServer-databases
    ''' </summary>
    Dim BlobFunction As String = "image"

    ''' <summary>
    ''' The Numeric18_6-Datatype specifier in the SYSOBJECTS-table by SqlServer-databases
    ''' </summary>
    Dim numeric18_6Function As String = "NUMERIC(18,6)"


    ''' <summary>
    ''' The Date-Datatype specifier in the SYSOBJECTS-table by SqlServer-databases
    ''' </summary>
    Dim timestampFunction As String = "datetime"

    ''' <summary>
    ''' The BLOBText-Datatype specifier in the SYSOBJECTS-table by SqlServer-databases
    ''' </summary>
    Dim BlobTextFunction As String = "ntext"

    Private Const ExecuteBlockGroupCount As Integer = 1000


    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal iniOutput As clsIniOutput, ByVal serviceManager As SIMON.IDBHandlerServiceManager, Optional ByVal CallBaseInit As Boolean = True)
        MyBase.New(iniOutput, serviceManager, CallBaseInit, False)
    End Sub

    ''' <summary>
    ''' Reassigns the same type strings that the field initializers set. If the base constructor
    ''' calls this override, the initializers will not have run yet, because VB runs them only after
    ''' MyBase.New returns. Without these assignments the strings would still be Nothing at that
    ''' point.
    ''' </summary>
    Public Overrides Sub CustomInitBeforeBaseInit()
        Try
            varcharMaxFunction = "VARCHAR(4000)"
            varchar255Function = "VARCHAR(255)"
            varchar10Function = "VARCHAR(10)"
            numeric18_6Function = "NUMERIC(18,6)"
            BlobFunction = "image"
            BlobTextFunction = "ntext"
            autoincText = "int IDENTITY(1,1) NOT NULL"
            timestampFunction = "datetime"
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns -1 when no history table name exists for dk, 0 when an error is logged, and
    ''' otherwise the number of rows whose refid equals dk.ID.
    ''' </summary>
    Public Overrides Function GetHistoryValueCount(ByVal dk As clsDataKonfig) As Integer
        GetHistoryValueCount = 0

        Dim com As New SqlClient.SqlCommand
        Dim TabName As String

        Try
            TabName = SIMON.TableNames.GetHistoryValueTableName(dk)
            If String.IsNullOrWhiteSpace(TabName) Then Return -1

            ' GetNewSqlConnection returns Nothing when it fails. ExecuteScalar then throws, the
            ' Catch logs the error, and the result stays 0.
            com.Connection = GetNewSqlConnection(DBConnectionType.history, True)

            com.CommandText = "SELECT COUNT(*)"
            ' The table name is concatenated into the SQL because identifiers cannot be passed as
            ' parameters. Only the refid value is bound as a parameter.
            com.CommandText &= " FROM " & TabName
            com.CommandText &= " WHERE refid=@refid"
            com.Parameters.Clear()
            com.Parameters.AddWithValue("@refid", dk.ID)
            GetHistoryValueCount = Convert.ToInt32(com.ExecuteScalar())
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(com.Connection, com, Nothing)
        End Try
    End Function


    ''' <summary>
    ''' Counts the same rows as the overload above, limited to Datum values between Von and Bis.
    ''' BETWEEN includes both ends, so a row stamped exactly at Bis is counted.
    ''' </summary>
    Public Overrides Function GetHistoryValueCount(ByVal dk As clsDataKonfig, Optional ByVal Von As Date = Nothing, Optional ByVal Bis As Date = Nothing) As Integer
        GetHistoryValueCount = 0

        Dim com As New SqlClient.SqlCommand
        Dim TabName As String

        Try
            ' A VB Date that is Nothing equals Date.MinValue, so an omitted Von already means no
            ' lower bound. An omitted Bis is widened to Date.MaxValue, which leaves the range open
            ' at the top.
            If Von = Nothing Then Von = Date.MinValue
            If Bis = Nothing Then Bis = Date.MaxValue

            TabName = SIMON.TableNames.GetHistoryValueTableName(dk)
            If String.IsNullOrWhiteSpace(TabName) Then Return -1

            com.Connection = GetNewSqlConnection(DBConnectionType.history, True)

            com.CommandText = "SELECT COUNT(*)"
            com.CommandText &= " FROM " & TabName
            com.CommandText &= " WHERE refid=@refid"
            com.Parameters.Clear()
            com.Parameters.AddWithValue("@refid", dk.ID)
            com.CommandText &= " AND (Datum BETWEEN @Von AND @Bis)"
            ' DateTime2 is required because SQL Server datetime starts at the year 1753. Passing
            ' Date.MinValue as datetime would overflow, while DateTime2 accepts it.
            com.Parameters.Add("@Von", SqlDbType.DateTime2).Value = Von
            com.Parameters.Add("@Bis", SqlDbType.DateTime2).Value = Bis
            GetHistoryValueCount = Convert.ToInt32(com.ExecuteScalar())
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(com.Connection, com, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Builds one string of rows in the form "&lt;datum&gt;$&lt;wert&gt;", each row prefixed with
    ''' '#'. STUFF then strips the first '#', so two rows give
    ''' "&lt;datum1&gt;$&lt;wert1&gt;#&lt;datum2&gt;$&lt;wert2&gt;". Dates use style 121, which is
    ''' yyyy-mm-dd hh:mi:ss.mmm. Only Bis is defaulted here; Von is passed as given.
    ''' </summary>
    Public Overrides Function GetHistoryValuesSingleString(ByVal ID As Long, ByVal Von As Date, ByVal Bis As Date) As String
        GetHistoryValuesSingleString = ""

        Dim com As New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim Typ As clsDataKonfig.DataKonfigTyp

        Try
            If Bis = Nothing Then Bis = Date.MaxValue
            com.CommandText = "SELECT STUFF((SELECT '#' + CONVERT(NVARCHAR(30), datum, 121) + '$' + CONVERT(NVARCHAR(4000), Wert2) FROM (SELECT datum"
            Dim CustomDatumWert As String = ""
            ' The value table is chosen by the configuration's value type. For any other type no
            ' FROM clause is appended, the SQL fails, the error is logged and the result stays
            ' empty.
            Select Case getValueTypDataKonfigFromID(ID)
                Case clsDataKonfig.DataKonfigTyp._Integer
                    ' Integer values are scaled by 10 to the power getDez(ID). For example, Wert
                    ' 12345 with getDez 2 becomes 123.450000.
                    com.CommandText &= " " & CustomDatumWert & ",CAST(Wert / POWER(CAST(10 as numeric(18,6)), " & getDez(ID) & ") as numeric(18,6)) AS Wert2 FROM TDataWerteInt"
                Case clsDataKonfig.DataKonfigTyp._Bool
                    com.CommandText &= " " & CustomDatumWert & ",CAST(Wert as numeric(18,6)) AS Wert2 FROM TDataWerteBool"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    com.CommandText &= " " & CustomDatumWert & ",Wert as Wert2 FROM TDataWerteNumeric"
                Case clsDataKonfig.DataKonfigTyp._String
                    com.CommandText &= " " & CustomDatumWert & ",Wert as Wert2 FROM TDataWerteText"
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    com.CommandText &= " " & CustomDatumWert & ",CONVERT(NVARCHAR(30), Wert, 121) as Wert2 FROM TDataWerteDateTime"
            End Select
            ' FOR XML PATH('') with TYPE and .value('.') concatenates all rows into one
            ' NVARCHAR(MAX) without XML-escaping characters such as & or <. When no rows match,
            ' STUFF yields NULL.
            com.CommandText &= " WHERE refID=@ID AND (datum BETWEEN @Von AND @Bis)) AS t FOR XML PATH(''), TYPE).value('.', 'NVARCHAR(MAX)'), 1, 1, '') AS ResultString"
            com.Parameters.Clear()
            com.Parameters.AddWithValue("@ID", ID)
            com.Parameters.Add("@Von", SqlDbType.DateTime2).Value = Von
            com.Parameters.Add("@Bis", SqlDbType.DateTime2).Value = Bis
            com.Connection = GetNewSqlConnection(DBConnectionType.history, True)
            dr = com.ExecuteReader

            Typ = getValueTypDataKonfigFromID(ID)
            While dr.Read
                ' The query returns a single row. A NULL ResultString, meaning no matching rows,
                ' leaves the result as the empty string.
                If Not PortingFromFramework.IsDBNull(dr.Item("ResultString")) Then
                    GetHistoryValuesSingleString = dr.Item("ResultString").ToString
                End If
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(com.Connection, com, dr)
        End Try
    End Function


#Region "Messdaten ermitteln"

    ''' <summary>
    ''' GetNewSqlConnection already catches its own errors, so on failure this method normally
    ''' returns Nothing with ExMessage set.
    ''' </summary>
    Public Overrides Function GetNewConnection(ConnType As DBConnectionType, Optional ByVal GenerateLogOnException As Boolean = True, Optional ByRef ExMessage As String = "") As IDbConnection
        Try
            Return GetNewSqlConnection(ConnType, GenerateLogOnException, ExMessage)
        Catch ex As Exception
            If GenerateLogOnException Then LogError(ex, True, False)
            ExMessage = ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an already opened connection, or Nothing after logging when the connection string is
    ''' empty or the open fails. The caller owns the connection and has to pass it to
    ''' ReleaseSQLObject or ReleaseSQLObjects.
    ''' </summary>
    Public Function GetNewSqlConnection(ConnType As DBConnectionType, Optional ByVal GenerateLogOnException As Boolean = True, Optional ByRef ExMessage As String = "") As SqlClient.SqlConnection
        Try
            Dim NewConn As New SqlClient.SqlConnection(GetNewConnectionString(ConnType))
            NewConn.Open()
            Return NewConn
        Catch ex As Exception
            If GenerateLogOnException Then LogError(ex, True, False)
            ExMessage = ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The three ReleaseDBObject overloads cast the interface to its SqlClient type before
    ''' releasing. An object from another provider raises InvalidCastException here, outside any Try
    ''' block.
    ''' </summary>
    Public Overrides Sub ReleaseDBObject(ByRef someCommand As IDbCommand)
        Dim c As SqlClient.SqlCommand = CType(someCommand, SqlClient.SqlCommand)
        ReleaseSQLObject(c)
    End Sub

    Public Overrides Sub ReleaseDBObject(ByRef someConnection As IDbConnection)
        Dim c As SqlClient.SqlConnection = CType(someConnection, SqlClient.SqlConnection)
        ReleaseSQLObject(c)
    End Sub

    Public Overrides Sub ReleaseDBObject(ByRef someReader As IDataReader)
        Dim c As SqlClient.SqlDataReader = CType(someReader, SqlClient.SqlDataReader)
        ReleaseSQLObject(c)
    End Sub

    ''' <summary>
    ''' Disposes the command and sets the caller's variable to Nothing. Calling it again on the same
    ''' variable therefore does nothing.
    ''' </summary>
    Public Sub ReleaseSQLObject(ByRef someCommand As SqlClient.SqlCommand)
        Try
            If Not PortingFromFramework.IsNothing(someCommand) Then
                someCommand.Dispose()
                someCommand = Nothing
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Releases the connection first, then the command, then the reader. Each object is skipped
    ''' when it is Nothing, so callers can pass objects they never created, as GetHistoryValueCount
    ''' does with a Nothing reader.
    ''' </summary>
    Public Sub ReleaseSQLObjects(ByRef someConnection As SqlClient.SqlConnection, ByRef someCommand As SqlClient.SqlCommand, Optional ByRef someReader As SqlClient.SqlDataReader = Nothing)
        Try
            If Not someConnection Is Nothing Then ReleaseSQLObject(someConnection)
            If Not someCommand Is Nothing Then ReleaseSQLObject(someCommand)
            If Not someReader Is Nothing Then ReleaseSQLObject(someReader)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Close runs before Dispose, and the ByRef argument is cleared afterwards. A failure here is
    ''' logged rather than thrown, so cleanup in a Finally block never raises an exception.
    ''' </summary>
    Public Sub ReleaseSQLObject(ByRef someConnection As SqlClient.SqlConnection)
        Try
            If Not PortingFromFramework.IsNothing(someConnection) Then
                someConnection.Close()
                someConnection.Dispose()
                someConnection = Nothing
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Closes and disposes the reader, then clears the caller's variable. This mirrors the
    ''' connection overload.
    ''' </summary>
    Public Sub ReleaseSQLObject(ByRef someReader As SqlClient.SqlDataReader)
        Try
            If Not PortingFromFramework.IsNothing(someReader) Then
                someReader.Close()
                someReader.Dispose()
                someReader = Nothing
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Picks the credential set for the requested database: config uses the C settings, history
    ''' uses the H settings and Data uses the D settings. Any other connection type returns an empty
    ''' string.
    ''' </summary>
    Public Overrides Function GetNewConnectionString(ConnType As DBConnectionType) As String
        GetNewConnectionString = ""
        Try
            Dim DBUser As String = ""
            Dim DBPass As String = ""
            Dim DB As String = ""
            Dim DBServer As String = ""
            Select Case ConnType
                Case DBConnectionType.config
                    DB = FullInitInfo.GLOBAL.DBNameC
                    DBServer = FullInitInfo.GLOBAL.DBServerC
                    DBUser = FullInitInfo.GLOBAL.DBUserC
                    DBPass = FullInitInfo.GLOBAL.DBPassC
                Case DBConnectionType.history
                    DB = FullInitInfo.GLOBAL.DBNameH
                    DBServer = FullInitInfo.GLOBAL.DBServerH
                    DBUser = FullInitInfo.GLOBAL.DBUserH
                    DBPass = FullInitInfo.GLOBAL.DBPassH
                Case DBConnectionType.Data
                    DB = FullInitInfo.GLOBAL.DBNameD
                    DBServer = FullInitInfo.GLOBAL.DBServerD
                    DBUser = FullInitInfo.GLOBAL.DBUserD
                    DBPass = FullInitInfo.GLOBAL.DBPassD
                Case Else
                    Exit Function
            End Select
            ' With DB X, server S, user U and password P, the result is "Initial Catalog=X;Data
            ' Source=S;Uid=U; Pwd=P;". The values are inserted exactly as stored.
            GetNewConnectionString = "Initial Catalog=" & DB & ";Data Source=" & DBServer & ";Uid=" & DBUser & "; Pwd=" & DBPass & ";"
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Function

#End Region

End Class
