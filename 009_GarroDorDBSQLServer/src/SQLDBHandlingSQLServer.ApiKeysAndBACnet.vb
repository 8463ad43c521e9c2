' Loads and saves configuration rows for API methods, API classes, API keys and BACnet settings in
' SQL Server. Each method builds its own SqlCommand, opens a connection with
' GetNewSqlConnection(DBConnectionType.Config, True), maps each row to an object while skipping
' null columns, logs any exception and releases the SQL objects in Finally. The API key methods
' share ReadKeysFromCommand: CheckApiKeyValid and DeleteExpiredKeys build on it, and
' DeleteExpiredKeys calls DeleteSingleApiKey once per expired key. The BACnet readers link each
' row to an entry of _newDataConfigCache through refDK, so that cache must be filled before they
' run. On error, readers return whatever rows they had collected and write methods return -1.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports SiMon_Classes

Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase

    ''' <summary>
    ''' Reads every row of TConfigApiMethod into a new collection. A null column leaves that
    ''' property at its default. If the read fails partway, the error is logged and the caller gets
    ''' the rows read before the failure.
    ''' </summary>
    Public Overrides Function readConfigApiMethodFromDB() As ObservableCollection(Of clsConfigApiMethod)

        Dim methodConfig As New ObservableCollection(Of clsConfigApiMethod)
        Dim DBCommand As New SqlCommand

        Dim dbReader As SqlDataReader = Nothing

        Try

            DBCommand.CommandText = "SELECT * FROM TConfigApiMethod"

            DBCommand.Parameters.Clear()

            ' The connection is attached before ExecuteReader and released in Finally, even when
            ' the query or a row conversion throws.
            DBCommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True)

            dbReader = DBCommand.ExecuteReader()

            ' Ausgabe
            Do While dbReader.Read()

                Dim apiMethod As New clsConfigApiMethod

                If Not IsDBNull(dbReader("id")) Then apiMethod.ID = CLng(dbReader("id"))
                If Not IsDBNull(dbReader("sname")) Then apiMethod.MethodName = dbReader("sname").ToString()
                If Not IsDBNull(dbReader("method_body")) Then apiMethod.MethodBody = dbReader("method_body").ToString()
                If Not IsDBNull(dbReader("returnvaluetype")) Then apiMethod.ReturnValueType = dbReader("returnvaluetype").ToString()
                ' CInt turns a bit or numeric is_active column into an Integer flag.
                If Not IsDBNull(dbReader("is_active")) Then apiMethod.IsActive = CInt((dbReader("is_active")))
                ' minversion and maxversion are assigned as raw objects, so they rely on implicit
                ' conversion to the property types.
                If Not IsDBNull(dbReader("minversion")) Then apiMethod.MinVersion = dbReader("minversion")
                If Not IsDBNull(dbReader("maxversion")) Then apiMethod.MaxVersion = dbReader("maxversion")

                methodConfig.Add(apiMethod)

            Loop

        Catch ex As Exception
            LogError(ex)
        Finally
            ReleaseSQLObjects(DBCommand.Connection, DBCommand, dbReader)
        End Try


        Return methodConfig
End Function
    ''' <summary>
    ''' Deletes by class name rather than by ID, so every row with that SNAME goes. It returns the
    ''' affected row count: 0 when nothing matched, -1 after a logged error.
    ''' </summary>
    Public Overrides Function DeleteSingleApiClassFromDB(apiClass As clsConfigApiClass) As Integer
        Dim jobCommand As New SqlCommand
        Try
            jobCommand.CommandText = "DELETE FROM TCONFIGAPICLASS WHERE SNAME = @sname"
            jobCommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True)
            jobCommand.Parameters.Clear()
            jobCommand.Parameters.AddWithValue("@sname", apiClass.ClassName)
            Return jobCommand.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ' No reader was opened here, so Nothing is passed in the reader slot.
            ReleaseDBObjects(jobCommand.Connection, jobCommand, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the class delete: removes all TCONFIGAPIMETHOD rows whose SNAME equals the
    ''' method name and returns the count, or -1 on error.
    ''' </summary>
    Public Overrides Function DeleteSingleApiMethodFromDB(apiMethod As clsConfigApiMethod) As Integer
        Dim jobCommand As New SqlCommand
        Try
            jobCommand.CommandText = "DELETE FROM TCONFIGAPIMETHOD WHERE SNAME = @sname"
            jobCommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True)
            jobCommand.Parameters.Clear()
            jobCommand.Parameters.AddWithValue("@sname", apiMethod.MethodName)
            Return jobCommand.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ReleaseDBObjects(jobCommand.Connection, jobCommand, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' The command gets no connection here, so ReadKeysFromCommand opens one. The returned keys are
    ''' copied into a fresh ObservableCollection.
    ''' </summary>
    Public Overrides Function ReadApiKeys() As ObservableCollection(Of clsApiKey)
        Dim sql = New SqlCommand()
        sql.CommandText = "SELECT * FROM TAPIKEYS"
        Dim keys = ReadKeysFromCommand(sql)
        Return New ObservableCollection(Of clsApiKey)(keys)
    End Function

    ''' <summary>
    ''' Looks up the key by the Guid's string form. It returns False and leaves the ByRef key
    ''' untouched when no row matches. If several rows match, the first one returned is used. When a
    ''' row exists, key is set even if IsValid() then returns False.
    ''' </summary>
    Public Overrides Function CheckApiKeyValid(keyValue As Guid, ByRef key As clsApiKey) As Boolean
        Dim sql = New SqlCommand()
        sql.CommandText = "SELECT * FROM TAPIKEYS WHERE apikey=@apikey"
        sql.Parameters.Clear()
        sql.Parameters.AddWithValue("@apikey", keyValue.ToString())
        Dim keys = ReadKeysFromCommand(sql).ToList()
        If keys.Count < 1 Then Return False
        key = keys(0)
        Return key.IsValid()
    End Function

    ''' <summary>
    ''' Shared row mapper for TAPIKEYS queries. It runs the given command and builds one clsApiKey
    ''' per row, leaving a null column at its default. On failure it logs and returns the keys
    ''' gathered so far, which can be an empty list.
    ''' </summary>
    Private Function ReadKeysFromCommand(sql_command As SqlCommand) As IEnumerable(Of clsApiKey)
        Dim apiEndPoints As New ObservableCollection(Of clsApiKey)
        Dim dbReader As SqlDataReader = Nothing
        Try
            ' Keeps a connection the caller already attached and opens a Config connection only
            ' when Connection is Nothing. Every caller in this class leaves it Nothing.
            sql_command.Connection = If(sql_command.Connection, GetNewSqlConnection(DBConnectionType.Config, True))
            dbReader = sql_command.ExecuteReader()
            Do While dbReader.Read()

                Dim key = New clsApiKey

                If Not IsDBNull(dbReader("id")) Then key.ID = CInt((dbReader("id")))
                If Not IsDBNull(dbReader("apikey")) Then key.Key = dbReader("apikey").ToString
                If Not IsDBNull(dbReader("validfrom")) Then key.ValidFrom = Convert.ToDateTime(dbReader("validfrom"))
                If Not IsDBNull(dbReader("validto")) Then key.ValidTo = Convert.ToDateTime(dbReader("validto"))
                ' Any nonzero isactive counts as active; for example 1 or 2 gives True and 0 gives
                ' False.
                If Not IsDBNull(dbReader("isactive")) Then key.IsActive = CInt(dbReader("isactive")) <> 0
                If Not IsDBNull(dbReader("name")) Then key.SName = dbReader("name").ToString
                If Not IsDBNull(dbReader("description")) Then key.Description = dbReader("description").ToString
                ' access is assigned as a raw object without conversion.
                If Not IsDBNull(dbReader("access")) Then key.Access = dbReader("access")

                apiEndPoints.Add(key)

            Loop

        Catch ex As Exception
            LogError(ex)
        Finally
            ReleaseSQLObjects(sql_command.Connection, sql_command, dbReader)
        End Try
        Return apiEndPoints

    End Function

    ''' <summary>
    ''' Tries an UPDATE by key.ID first. If no row has that ID, so 0 rows are affected, the same
    ''' parameters are reused for an INSERT. The generated ID is written back into key and returned.
    ''' For an existing ID the unchanged key.ID is returned, and -1 is returned after a logged
    ''' error.
    ''' </summary>
    Public Overrides Function UpsertApiKeyReturningID(key As clsApiKey) As Integer
        Dim jobCommand As New SqlCommand
        Try
            jobCommand.CommandText = "UPDATE TAPIKEYS SET name=@name, description=@description, isactive=@isactive, " +
                "validfrom=@validfrom, validto=@validto, apikey=@apikey, access=@access where id=@id"
            jobCommand.Parameters.Clear()
            jobCommand.Parameters.AddWithValue("@id", key.ID)
            ' SqlClient treats a parameter whose value is Nothing as not supplied, so a missing
            ' name is sent as DBNull instead.
            jobCommand.Parameters.AddWithValue("@name", If(CObj(key.SName), DBNull.Value))
            jobCommand.Parameters.AddWithValue("@description", If(CObj(key.Description), DBNull.Value))
            ' The Boolean is stored as 1 or 0 to match the integer column that ReadKeysFromCommand
            ' reads back.
            jobCommand.Parameters.AddWithValue("@isactive", If(key.IsActive, 1, 0))
            jobCommand.Parameters.AddWithValue("@validfrom", key.ValidFrom)
            jobCommand.Parameters.AddWithValue("@validto", key.ValidTo)
            jobCommand.Parameters.AddWithValue("@apikey", key.Key)
            jobCommand.Parameters.AddWithValue("@access", If(CObj(key.Access), DBNull.Value))
            jobCommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True)

            Dim updateResult = jobCommand.ExecuteNonQuery()
            If updateResult = 0 Then
                ' The parameter collection from the UPDATE is reused as it is. @id stays in the
                ' collection but the INSERT text does not reference it.
                jobCommand.CommandText = "INSERT INTO TAPIKEYS (name, description, isactive, validfrom, validto, apikey, access) " +
                    "OUTPUT Inserted.ID VALUES (@name, @description, @isactive, @validfrom, @validto, @apikey, @access)"
                ' OUTPUT Inserted.ID makes the INSERT return the new identity as a one-row result,
                ' which ExecuteScalar reads as its first column.
                Dim newID = CInt(jobCommand.ExecuteScalar())
                key.ID = newID
                Return newID
            End If

            Return key.ID
        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ReleaseSQLObjects(jobCommand.Connection, jobCommand)
        End Try
    End Function

    ''' <summary>
    ''' Deletes by ID and returns the affected count: 1 for an existing row, 0 when the ID is
    ''' absent, -1 after a logged error.
    ''' </summary>
    Public Overrides Function DeleteSingleApiKey(key As clsApiKey) As Integer
        Dim jobCommand As New SqlCommand
        Try
            jobCommand.CommandText = "DELETE FROM TAPIKEYS WHERE ID = @id"
            jobCommand.Parameters.Clear()
            jobCommand.Parameters.AddWithValue("@id", key.ID)
            jobCommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True)
            Return jobCommand.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ReleaseSQLObjects(jobCommand.Connection, jobCommand)
        End Try
    End Function

    ''' <summary>
    ''' Loads all keys, keeps those whose IsExpired() is True, and deletes each one through
    ''' DeleteSingleApiKey, which opens its own connection. Only deletions that report exactly one
    ''' row are counted. For example, 3 expired keys where one was already removed (0 rows) give 2.
    ''' If loading fails, the helper's empty or partial list limits what is deleted.
    ''' </summary>
    Public Overrides Function DeleteExpiredKeys() As Integer
        Dim jobCommand As New SqlCommand
        jobCommand.CommandText = "SELECT * FROM TAPIKEYS"
        Dim keys = ReadKeysFromCommand(jobCommand)
        Dim c = 0
        For Each expiredKey In keys.Where(Function(key As clsApiKey) key.IsExpired())
            If 1 = DeleteSingleApiKey(expiredKey) Then c += 1
        Next
        Return c
    End Function

    ''' <summary>
    ''' Reads TConfigBACnetProp and attaches each row to its cached data object through refDK.
    ''' _onlyActive decides whether rows without a resolved object are kept.
    ''' </summary>
    Public Overrides Function readConfigBACnetPropfromDB(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsBACnetProperty)
        Dim BACnetPropConfig As New ObservableCollection(Of clsBACnetProperty)
        Dim DBCommand As New SqlCommand
        Dim dbReader As SqlDataReader = Nothing

        Try
            DBCommand.CommandText = "SELECT * FROM TConfigBACnetProp"
            DBCommand.Parameters.Clear()
            DBCommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True)
            dbReader = DBCommand.ExecuteReader()
            ' Ausgabe
            Do While dbReader.Read()
                Dim BACnetProp As New clsBACnetProperty
                If Not IsDBNull(dbReader("ip")) Then BACnetProp.ip = dbReader("ip").ToString()
                If Not IsDBNull(dbReader("refDK")) Then BACnetProp.refDK = dbReader("refDK").ToString()
                If Not IsDBNull(dbReader("device")) Then BACnetProp.device = dbReader("device").ToString()
                If Not IsDBNull(dbReader("instance")) Then BACnetProp.instance = dbReader("instance").ToString()
                If Not IsDBNull(dbReader("interval")) Then BACnetProp.interval = dbReader("interval")
                If Not IsDBNull(dbReader("rw")) Then BACnetProp.rw = dbReader("rw")
                ' The lookup writes the cached object into myDK when refDK is present. Any
                ' exception from the lookup is swallowed so the row is still processed with myDK
                ' left unset.
                Try
                    'Assign known DK objects directly and unknown (null value) for the case DK is created later on
                    ' Workaround as for now, we need to reload DBconfig after DK creation
                    _newDataConfigCache.TryGetValue(BACnetProp.refDK, BACnetProp.myDK)
                Catch ex As Exception
                End Try
                ' With _onlyActive False every row is added. With True, only rows whose refDK
                ' resolved are added. Or evaluates both sides, which has no side effects here.
                If (Not _onlyActive) Or (BACnetProp.myDK IsNot Nothing) Then BACnetPropConfig.Add(BACnetProp)
            Loop
        Catch ex As Exception
            LogError(ex)
        Finally
            ReleaseSQLObjects(DBCommand.Connection, DBCommand, dbReader)
        End Try

        Return BACnetPropConfig
End Function
    Public Overrides Function readConfigBACnetServerPropfromDB() As ObservableCollection(Of clsBACnetServerProperty)
        Dim BACnetServerPropConfig As New ObservableCollection(Of clsBACnetServerProperty)
        Dim DBCommand As New SqlCommand
        Dim dbReader As SqlDataReader = Nothing

        Try
            ' Rows are ordered by BACnetOrder and then BACnetKey, and the returned collection
            ' keeps that order.
            DBCommand.CommandText = "SELECT * FROM TConfigBACnetServerProp order by BACnetOrder,BACnetKey"
            DBCommand.Parameters.Clear()
            DBCommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True)
            dbReader = DBCommand.ExecuteReader()
            ' Ausgabe
            Do While dbReader.Read()
                Dim BACnetServerProp As New clsBACnetServerProperty
                If Not IsDBNull(dbReader("refDK")) Then BACnetServerProp.refDK = dbReader("refDK").ToString()
                If Not IsDBNull(dbReader("BACnetKey")) Then BACnetServerProp.Key = dbReader("BACnetKey").ToString()
                If Not IsDBNull(dbReader("BACnetType")) Then BACnetServerProp.ObjectType = dbReader("BACnetType")
                If Not IsDBNull(dbReader("BACnetOrder")) Then BACnetServerProp.ObjectOrder = dbReader("BACnetOrder")
                ' The same cache lookup as the client properties, with exceptions ignored and myDK
                ' left unset when nothing resolves.
                Try
                    'Assign known DK objects directly and unknown (null value) for the case DK is created later on
                    ' Workaround as for now, we need to reload DBconfig after DK creation
                    _newDataConfigCache.TryGetValue(BACnetServerProp.refDK, BACnetServerProp.myDK)
                Catch ex As Exception
                End Try
                ' Unlike readConfigBACnetPropfromDB, there is no switch here: server properties
                ' whose refDK did not resolve are always dropped.
                If BACnetServerProp.myDK IsNot Nothing Then BACnetServerPropConfig.Add(BACnetServerProp)
            Loop
        Catch ex As Exception
            LogError(ex)
        Finally
            ReleaseSQLObjects(DBCommand.Connection, DBCommand, dbReader)
        End Try

        Return BACnetServerPropConfig
    End Function

    ''' <summary>
    ''' Reads every TConfigBACnetTransport row without filtering or cache lookup. Null columns keep
    ''' their defaults.
    ''' </summary>
    Public Overrides Function readConfigBACnetTransportfromDB() As ObservableCollection(Of clsBACnetTransport)
        Dim BACnetTransportConfig As New ObservableCollection(Of clsBACnetTransport)
        Dim DBCommand As New SqlCommand
        Dim dbReader As SqlDataReader = Nothing

        Try
            DBCommand.CommandText = "SELECT * FROM TConfigBACnetTransport"
            DBCommand.Parameters.Clear()
            DBCommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True)
            dbReader = DBCommand.ExecuteReader()
            ' Ausgabe
            Do While dbReader.Read()
                Dim BACnetTransport As New clsBACnetTransport
                If Not IsDBNull(dbReader("sname")) Then BACnetTransport.sname = dbReader("sname").ToString()
                If Not IsDBNull(dbReader("TransportTyp")) Then BACnetTransport.TransportTyp = dbReader("TransportTyp")
                If Not IsDBNull(dbReader("port")) Then BACnetTransport.port = dbReader("port")
                If Not IsDBNull(dbReader("localIP")) Then BACnetTransport.localIP = dbReader("localIP").ToString()
                If Not IsDBNull(dbReader("bbmd")) Then BACnetTransport.BBMD = dbReader("bbmd").ToString()

                BACnetTransportConfig.Add(BACnetTransport)

            Loop
        Catch ex As Exception
            LogError(ex)
        Finally
            ReleaseSQLObjects(DBCommand.Connection, DBCommand, dbReader)
        End Try

        Return BACnetTransportConfig
End Function

    ''' <summary>
    ''' Collects werttext from every xnSystemConfig row whose bez is BACnetServerBBMD, so several
    ''' rows give several entries. Null values are skipped, and no match or an error gives an empty
    ''' list.
    ''' </summary>
    Public Overrides Function readConfigBACnetServerBBMDfromDB() As List(Of String)
        Dim ServerBBMDConfig As New List(Of String)
        Dim DBCommand As New SqlCommand
        Dim dbReader As SqlDataReader = Nothing

        Try
            DBCommand.CommandText = "SELECT * FROM xnSystemConfig WHERE bez='BACnetServerBBMD'"
            DBCommand.Parameters.Clear()
            DBCommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True)
            dbReader = DBCommand.ExecuteReader()
            ' Ausgabe
            Do While dbReader.Read()
                If Not IsDBNull(dbReader("werttext")) Then ServerBBMDConfig.Add(dbReader("werttext").ToString())
            Loop
        Catch ex As Exception
            LogError(ex)
        Finally
            ReleaseSQLObjects(DBCommand.Connection, DBCommand, dbReader)
        End Try

        Return ServerBBMDConfig
End Function

End Class
