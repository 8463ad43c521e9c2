' Reads and writes key/value rows (bez, werttext, wertnr) of a system table in SQLite, with the
' table name chosen per DBConnectionType through TableNames. Most methods open their own
' connection from the connection service and hand connection, command and reader back to it in
' Finally, so no connection is shared between calls. updatexnsystem and setDBVersion instead pass
' whole statements to the query service. Writes follow an update-then-insert pattern keyed on bez,
' and readers that find no row either fall back to a default or create the row. Failures are
' logged and turned into return codes or default values rather than rethrown.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports Microsoft.Data.Sqlite
Imports SIMON
Imports SiMon_Classes

''' <summary>
''' xnsystem-Zugriff nach IDBHandlerXNSystem.
''' </summary>
Public Class SqliteXnSystemService
    Implements IDBHandlerXNSystem

    ''' <summary>
    ''' Supplies a fresh connection per call and releases connections, commands and readers; every
    ''' direct SqliteCommand in this class goes through it.
    ''' </summary>
    Private ReadOnly _ConnectionService As ISqliteConnectionService
    ''' <summary>
    ''' Executes complete parameterised statements; only updatexnsystem and setDBVersion use it
    ''' instead of building their own commands.
    ''' </summary>
    Private ReadOnly _QueryService As ISqliteQueryService

    Public Sub New(connectionService As ISqliteConnectionService, queryService As ISqliteQueryService)
        _ConnectionService = connectionService
        _QueryService = queryService
    End Sub

    ''' <summary>
    ''' Cached version text; within this class only setDBVersion assigns it, and getDBVersion does
    ''' not refresh it.
    ''' </summary>
    Public Property DBVersion As String Implements IDBHandlerXNSystem.DBVersion

    ''' <summary>
    ''' Upserts one entry by bez and returns the affected row count: the UPDATE count when a row
    ''' matched, otherwise the INSERT count, or -1 after a logged exception.
    ''' </summary>
    Public Function schreibeXNSystem(xnSys As clsXNSystem,
                                     Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements IDBHandlerXNSystem.schreibeXNSystem
        Dim xnsystemcommand As New SqliteCommand
        Dim count As Integer = 0
        Try
            xnsystemcommand.Connection = _ConnectionService.GetNewSqliteConnection(ConnType, True, "")
            ' Every row whose bez matches is overwritten, so duplicates under one bez all receive
            ' the same values and count can exceed 1.
            xnsystemcommand.CommandText = $"UPDATE {TableNames.getXNSystemNameByConnType(ConnType)} SET werttext=@werttext, wertnr=@wertnr where bez=@bez"
            xnsystemcommand.Parameters.Clear()
            xnsystemcommand.Parameters.AddWithValue("@werttext", CType(xnSys, clsXNSystemBase).WERTTEXT)
            xnsystemcommand.Parameters.AddWithValue("@wertnr", CType(xnSys, clsXNSystemBase).WERTNR)
            xnsystemcommand.Parameters.AddWithValue("@bez", CType(xnSys, clsXNSystemBase).BEZ)
            count = xnsystemcommand.ExecuteNonQuery()

            ' Zero updated rows means the bez is absent; the same command is reused, so the three
            ' parameters already bound also feed the INSERT.
            If count = 0 Then
                xnsystemcommand.CommandText = $"INSERT INTO {TableNames.getXNSystemNameByConnType(ConnType)} (werttext,wertnr,bez) VALUES (@werttext,@wertnr,@bez)"
                count = xnsystemcommand.ExecuteNonQuery()
            End If

            Return count
        Catch ex As System.Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ' Runs on success, failure and early Return alike, so the connection opened in the Try
            ' is always handed back.
            _ConnectionService.ReleaseDbObjects(xnsystemcommand.Connection, xnsystemcommand, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Same upsert as schreibeXNSystem but aimed at the history connection by default; parameters
    ''' are bound by name, so their order differs from the SQL without effect.
    ''' </summary>
    Public Function schreibeXNSystemHistory(xnSys As clsXNSystemHistory,
                                     Optional ConnType As DBConnectionType = DBConnectionType.History) As Integer Implements IDBHandlerXNSystem.schreibeXNSystemHistory
        Dim xnsystemcommand As New SqliteCommand
        Dim count As Integer = 0
        Try
            xnsystemcommand.Connection = _ConnectionService.GetNewSqliteConnection(ConnType, True, "")
            xnsystemcommand.CommandText = $"Update {TableNames.getXNSystemNameByConnType(ConnType)} SET wertnr=@wertnr, werttext=@werttext where bez=@bez"
            xnsystemcommand.Parameters.AddWithValue("@bez", CType(xnSys, clsXNSystemBase).BEZ)
            xnsystemcommand.Parameters.AddWithValue("@wertnr", CType(xnSys, clsXNSystemBase).WERTNR)
            xnsystemcommand.Parameters.AddWithValue("@werttext", CType(xnSys, clsXNSystemBase).WERTTEXT)
            count = xnsystemcommand.ExecuteNonQuery
            If count = 0 Then
                xnsystemcommand.CommandText = $"INSERT INTO {TableNames.getXNSystemNameByConnType(ConnType)} (bez, wertnr, werttext) VALUES (@bez, @wertnr, @werttext)"

                count = xnsystemcommand.ExecuteNonQuery
            End If

            Return count
        Catch ex As System.Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            _ConnectionService.ReleaseDbObjects(xnsystemcommand.Connection, xnsystemcommand, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Loads every row of the table into a new collection; after an exception the rows read so far
    ''' are returned with no other sign of failure.
    ''' </summary>
    Public Function LoadXNSystem(Optional ConnType As DBConnectionType = DBConnectionType.Config) As ObservableCollection(Of clsXNSystem) Implements IDBHandlerXNSystem.LoadXNSystem
        Dim xnSysDictionary As New ObservableCollection(Of clsXNSystem)
        Dim xnSysCommand As New SqliteCommand
        Dim xnSysDR As SqliteDataReader = Nothing
        Try
            xnSysCommand.CommandText = $"SELECT * FROM {TableNames.getXNSystemNameByConnType(ConnType)}"
            xnSysCommand.Connection = _ConnectionService.GetNewSqliteConnection(ConnType, True, "")
            xnSysDR = xnSysCommand.ExecuteReader()
            While xnSysDR.Read
                Dim xnsys As New clsXNSystem
                With CType(xnsys, clsXNSystemBase)
                    ' ID is converted without a DBNull check, so a null ID throws, ends the loop
                    ' and leaves a partial collection.
                    .ID = Convert.ToInt32(xnSysDR.Item("ID"))

                    If Not PortingFromFramework.IsDBNull(xnSysDR.Item("BEZ")) Then .BEZ = xnSysDR.Item("BEZ").ToString
                    If Not PortingFromFramework.IsDBNull(xnSysDR.Item("WERTTEXT")) Then .WERTTEXT = xnSysDR.Item("WERTTEXT").ToString
                    If Not PortingFromFramework.IsDBNull(xnSysDR.Item("WERTNR")) Then .WERTNR = Convert.ToInt64(xnSysDR.Item("WERTNR"))

                    ' Only marks entries whose bez is listed in modHostCrypt.XNSystemToCrypt; the
                    ' stored text is copied as is and nothing is decrypted here.
                    If modHostCrypt.XNSystemToCrypt.Contains(.BEZ) = True Then
                        .IsCrypted = True
                    End If

                End With
                xnSysDictionary.Add(xnsys)
            End While
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            _ConnectionService.ReleaseDbObjects(xnSysCommand.Connection, xnSysCommand, xnSysDR)
        End Try
        Return xnSysDictionary
    End Function

    ''' <summary>
    ''' History counterpart of LoadXNSystem with identical mapping, crypt flagging and
    ''' partial-result behaviour on errors.
    ''' </summary>
    Public Function LoadXNSystemHistory(Optional ConnType As DBConnectionType = DBConnectionType.History) As ObservableCollection(Of clsXNSystemHistory) Implements IDBHandlerXNSystem.LoadXNSystemHistory
        Dim xnSysDictionary As New ObservableCollection(Of clsXNSystemHistory)
        Dim xnSysCommand As New SqliteCommand
        Dim xnSysDR As SqliteDataReader = Nothing
        Try
            xnSysCommand.CommandText = $"SELECT * FROM {TableNames.getXNSystemNameByConnType(ConnType)}"

            xnSysCommand.Connection = _ConnectionService.GetNewSqliteConnection(ConnType, True, "")
            xnSysDR = xnSysCommand.ExecuteReader()
            While xnSysDR.Read
                Dim xnsys As New clsXNSystemHistory
                With CType(xnsys, clsXNSystemBase)
                    .ID = Convert.ToInt32(xnSysDR.Item("ID"))

                    If Not PortingFromFramework.IsDBNull(xnSysDR.Item("BEZ")) Then .BEZ = xnSysDR.Item("BEZ").ToString
                    If Not PortingFromFramework.IsDBNull(xnSysDR.Item("WERTTEXT")) Then .WERTTEXT = xnSysDR.Item("WERTTEXT").ToString
                    If Not PortingFromFramework.IsDBNull(xnSysDR.Item("WERTNR")) Then .WERTNR = Convert.ToInt64(xnSysDR.Item("WERTNR"))

                    If modHostCrypt.XNSystemToCrypt.Contains(.BEZ) = True Then
                        .IsCrypted = True
                    End If

                End With
                xnSysDictionary.Add(xnsys)
            End While
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            _ConnectionService.ReleaseDbObjects(xnSysCommand.Connection, xnSysCommand, xnSysDR)
        End Try
        Return xnSysDictionary
    End Function

    ''' <summary>
    ''' Returns the stored wertText for bez and creates the row with the default when it is missing.
    ''' Example: bez "wetter_interval" absent with default "3600" inserts (bez, 0, "3600") and
    ''' returns "3600".
    ''' </summary>
    Public Function ReadTableXNSystemVarTXT(_bez As String, Optional _defaultValue As String = "",
                                            Optional ConnType As DBConnectionType = DBConnectionType.Config) As String Implements IDBHandlerXNSystem.ReadTableXNSystemVarTXT
        Dim xnsystemcommand As New SqliteCommand
        Dim xnsystemdr As SqliteDataReader = Nothing
        Dim returnValue As String = ""

        ' Set before the Try, so the default is what comes back if the query fails before any
        ' value is read.
        returnValue = _defaultValue

        Try
            xnsystemcommand.Connection = _ConnectionService.GetNewSqliteConnection(ConnType, True, "")
            xnsystemcommand.CommandText = $"SELECT * from {TableNames.getXNSystemNameByConnType(ConnType)} WHERE bez=@bez"
            ' A Nothing key is bound as an empty string, so it looks up and may insert a row with
            ' bez "".
            xnsystemcommand.Parameters.AddWithValue("@bez", If(_bez, ""))
            xnsystemdr = xnsystemcommand.ExecuteReader
            If xnsystemdr.HasRows = False Then
                ' The reader must be released before the same command gets a new CommandText and
                ' runs again; the @bez parameter stays bound for the INSERT.
                _ConnectionService.ReleaseDbObject(xnsystemdr)
                xnsystemcommand.CommandText = $"INSERT INTO {TableNames.getXNSystemNameByConnType(ConnType)} (bez,wertnr,wertText) VALUES (@bez,0,@wertText)"
                xnsystemcommand.Parameters.AddWithValue("@wertText", If(_defaultValue, ""))
                xnsystemcommand.ExecuteNonQuery()
                returnValue = _defaultValue
            Else
                If xnsystemdr.Read = True Then
                    ' A stored empty string is returned as empty, while a NULL keeps the default;
                    ' ReadFromXNSystem treats both cases as the default.
                    If Not PortingFromFramework.IsDBNull(xnsystemdr.Item("wertText")) Then returnValue = xnsystemdr.Item("wertText").ToString
                Else
                    ' Handles HasRows reporting rows while Read yields none, by inserting the
                    ' default exactly like the missing-row branch.
                    _ConnectionService.ReleaseDbObject(xnsystemdr)
                    xnsystemcommand.CommandText = $"INSERT INTO {TableNames.getXNSystemNameByConnType(ConnType)} (bez,wertnr,wertText) VALUES (@bez,0,@wertText)"
                    xnsystemcommand.Parameters.AddWithValue("@wertText", If(_defaultValue, ""))
                    xnsystemcommand.ExecuteNonQuery()
                    returnValue = _defaultValue
                End If
            End If

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            _ConnectionService.ReleaseDbObjects(xnsystemcommand.Connection, xnsystemcommand, xnsystemdr)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Read-only lookup by bez that never inserts; a missing row, NULL or empty text all yield
    ''' _defaultValue.
    ''' </summary>
    Public Function ReadFromXNSystem(_bez As String, Optional _defaultValue As String = "",
                                            Optional ConnType As DBConnectionType = DBConnectionType.Config) As String Implements IDBHandlerXNSystem.ReadFromXNSystem

        Dim xnsystemcommand As New SqliteCommand
        Dim xnsystemdr As SqliteDataReader = Nothing

        Dim returnValue As String = _defaultValue

        Try
            xnsystemcommand.Connection = _ConnectionService.GetNewSqliteConnection(ConnType, True, "")
            xnsystemcommand.CommandText = $"SELECT * from {TableNames.getXNSystemNameByConnType(ConnType)} WHERE bez=@bez"
            xnsystemcommand.Parameters.AddWithValue("@bez", If(_bez, ""))
            xnsystemdr = xnsystemcommand.ExecuteReader
            If xnsystemdr.Read Then
                If Not PortingFromFramework.IsDBNull(xnsystemdr.Item("wertText")) Then returnValue = xnsystemdr.Item("wertText").ToString
            End If
            ' Example: stored "" with default "80" returns "80", whereas ReadTableXNSystemVarTXT
            ' would return "".
            If String.IsNullOrEmpty(returnValue) Then
                returnValue = _defaultValue
            End If

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            _ConnectionService.ReleaseDbObjects(xnsystemcommand.Connection, xnsystemcommand, xnsystemdr)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Sets wertText for a key, inserting the key when absent; the return is the UPDATE count, so a
    ''' freshly inserted key yields 0 and the INSERT count is discarded.
    ''' </summary>
    Public Function updatexnsystem(_name As String, _value As String,
                                   Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements IDBHandlerXNSystem.updatexnsystem
        Try
            Dim ret As Integer
            ret = _QueryService.DoExecuteNonQuery($"UPDATE {TableNames.getXNSystemNameByConnType(ConnType)} SET wertText=@value WHERE bez=@name", ConnType,
                                                  New List(Of DbParameter) From {New SqliteParameter("@value", If(_value, "")), New SqliteParameter("@name", If(_name, ""))})
            'Wenn der DB-Satz noch nicht vorhanden ist, anlegen
            If ret = 0 Then
                ' The insert sets only bez and werttext, leaving wertnr to whatever the table
                ' supplies for an omitted column.
                _QueryService.DoExecuteNonQuery($"INSERT INTO {TableNames.getXNSystemNameByConnType(ConnType)} (bez,werttext) VALUES (@name,@value)", ConnType,
                                                New List(Of DbParameter) From {New SqliteParameter("@name", If(_name, "")), New SqliteParameter("@value", If(_value, ""))})
            End If
            Return ret
        Catch ex As System.Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Writes wertText of the 'version' row and returns 1 minus the updated row count: one row
    ''' gives 0, no row gives 1, two rows give -1, and an exception gives -999.
    ''' </summary>
    Public Function setDBVersion(_newVersion As String,
                                 Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements IDBHandlerXNSystem.setDBVersion
        Dim ret As Integer = 1
        Try
            'Command generieren
            ret -= _QueryService.DoExecuteNonQuery($"UPDATE {TableNames.getXNSystemNameByConnType(ConnType)} SET wertText=@version WHERE bez='version'", ConnType,
                                                   New List(Of DbParameter) From {New SqliteParameter("@version", If(_newVersion, ""))})
            ' Assigned whether or not a row was updated, since no INSERT follows a zero count;
            ' after an exception this line is skipped and the old value stays.
            DBVersion = _newVersion
            modLogWrapperDB.LogInfo($"Datenbankversion in dbtype {ConnType} gesetzt: {_newVersion}", True, True)
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -999
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns the 'version' row as a clsXNSystem; when the row is missing or reading fails, a new
    ''' instance with default field values comes back.
    ''' </summary>
    Public Function getDBVersion(Optional ConnType As DBConnectionType = DBConnectionType.Config) As clsXNSystem Implements IDBHandlerXNSystem.getDBVersion
        Dim xnsyscommand As New SqliteCommand
        Dim xnsysReader As SqliteDataReader = Nothing
        Dim xnsystem As New clsXNSystem
        Try
            xnsyscommand.Connection = _ConnectionService.GetNewSqliteConnection(ConnType, True, "")
            xnsyscommand.CommandText = $"SELECT * from {TableNames.getXNSystemNameByConnType(ConnType)} WHERE bez='version'"
            xnsysReader = xnsyscommand.ExecuteReader
            If xnsysReader.Read Then
                CType(xnsystem, clsXNSystemBase).ID = Convert.ToInt32(xnsysReader.Item("ID"))

                If Not PortingFromFramework.IsDBNull(xnsysReader.Item("BEZ")) Then CType(xnsystem, clsXNSystemBase).BEZ = xnsysReader.Item("BEZ").ToString
                If Not PortingFromFramework.IsDBNull(xnsysReader.Item("WERTTEXT")) Then CType(xnsystem, clsXNSystemBase).WERTTEXT = xnsysReader.Item("WERTTEXT").ToString
                If Not PortingFromFramework.IsDBNull(xnsysReader.Item("WERTNR")) Then CType(xnsystem, clsXNSystemBase).WERTNR = Convert.ToInt64(xnsysReader.Item("WERTNR"))

            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            _ConnectionService.ReleaseDbObjects(xnsyscommand.Connection, xnsyscommand, xnsysReader)
        End Try
        Return xnsystem
    End Function

    ''' <summary>
    ''' Stamps the current local time, formatted by CStr with the current culture, into
    ''' LastDataBaseUpdate via schreibeXNSystem.
    ''' </summary>
    Public Function UpdateLastDatabaseUpdateDate(Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements IDBHandlerXNSystem.UpdateLastDatabaseUpdateDate
        Dim xnsys As New clsXNSystem With {
            .BEZ = "LastDataBaseUpdate",
            .WERTTEXT = CStr(Date.Now)
        }
        Dim strucCount As Integer = schreibeXNSystem(xnsys, ConnType)
        ' Maps exactly one written row to 0; any other count passes through, so -1 signals a
        ' logged error and 2 means two rows shared the key.
        If strucCount = 1 Then
            Return 0
        Else
            Return strucCount
        End If
    End Function

    ''' <summary>
    ''' Calls ReadTableXNSystemVarTXT for each known key and discards the results, so its only
    ''' effect is inserting missing keys with their defaults, or "" where none is given, into the
    ''' Config table.
    ''' </summary>
    Public Sub SetXNSystemVariables() Implements IDBHandlerXNSystem.SetXNSystemVariables
        Try
            ' Each call opens and releases its own connection and logs its own errors, so one
            ' failing key does not stop the calls that follow.
            ReadTableXNSystemVarTXT("tdb")
            ReadTableXNSystemVarTXT("iname", "SiMon")
            ReadTableXNSystemVarTXT("tudp")
            ReadTableXNSystemVarTXT("sms_user")
            ReadTableXNSystemVarTXT("sms_custid")
            ReadTableXNSystemVarTXT("sms_pwd")
            ReadTableXNSystemVarTXT("wetter_istaktiv", "0")
            ReadTableXNSystemVarTXT("wetter_interval", "3600")
            ReadTableXNSystemVarTXT("wetter_longitude")
            ReadTableXNSystemVarTXT("wetter_latitude")
            ReadTableXNSystemVarTXT("cancmiread_aktiv", "0")
            ReadTableXNSystemVarTXT("cancmiread_port", "5441")
            ReadTableXNSystemVarTXT("cancmiwrite_aktiv", "0")
            ReadTableXNSystemVarTXT("cancmiwrite_port", "5441")
            ReadTableXNSystemVarTXT("fehlerprotokoll", "0")
            ReadTableXNSystemVarTXT("udplisten", "0.0.0.0")
            ReadTableXNSystemVarTXT("targetrouter", "router.monitoring-relay.example")
            ReadTableXNSystemVarTXT("routerport", "80")
            ReadTableXNSystemVarTXT("router_connection_is_secure", "1")
            ReadTableXNSystemVarTXT("router_istaktiv", "1")
            ReadTableXNSystemVarTXT("DBCleaner_istaktiv", "0")
            ReadTableXNSystemVarTXT("email_host")
            ReadTableXNSystemVarTXT("email_user")
            ReadTableXNSystemVarTXT("email_pass")
            ReadTableXNSystemVarTXT("email_port")
            ReadTableXNSystemVarTXT("email_box")
            ReadTableXNSystemVarTXT("email_ssl")
            ReadTableXNSystemVarTXT("router_allowednetworks")
            ReadTableXNSystemVarTXT("redundanz_ip")
            ReadTableXNSystemVarTXT("macrocode")
            ReadTableXNSystemVarTXT("CPUUsageInterval")
            ReadTableXNSystemVarTXT("LastDataBaseUpdate")
            ReadTableXNSystemVarTXT("AllowedCrossNetworks", "*")
            ReadTableXNSystemVarTXT("dbstack_GroupData", "0")
            ReadTableXNSystemVarTXT("dbstack_WaitingForCancelDelayMS", "1000")
            ReadTableXNSystemVarTXT("dbstack_ConsumeLoopDelayMS", "10")
            ReadTableXNSystemVarTXT("dbstack_UseExecuteBlocks", "0")
            ReadTableXNSystemVarTXT("userauthtype", "1")
            ReadTableXNSystemVarTXT("ldaphost")
            ReadTableXNSystemVarTXT("ldapport")
            ReadTableXNSystemVarTXT("azure_ad_configjson")
            ReadTableXNSystemVarTXT("azure_ad_scopes")

        Catch ex As Exception
            ' Reached only by exceptions that escape ReadTableXNSystemVarTXT itself, because that
            ' method already catches and logs its database errors.
            modLogWrapperDB.LogError(ex, True, False)
        End Try
    End Sub

End Class
