' Stores and reads named settings in a table whose name is picked per connection type by
' TableNames.getXNSystemNameByConnType, where each row is keyed by bez and carries a text value
' (werttext) and a number (wertnr). Writers use an update-then-insert pattern: they update by bez
' and insert a new row only when no row was changed. Each call opens its own connection from the
' injected connection service and passes connection, command and reader to ReleaseDbObjects in a
' Finally block. Failures are logged and turned into -1, -999, defaults or partly filled results
' instead of being rethrown. SetXNSystemVariables uses the seeding reader to make sure a fixed
' list of keys exists.
Imports SIMON
Imports SiMon_Classes
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports FirebirdSql.Data.FirebirdClient

Public Class FirebirdXnSystemService
    Implements IDBHandlerXNSystem

    ''' <summary>
    ''' Supplies a fresh connection per call and releases connections, commands and readers; the
    ''' direct-FbCommand methods depend on it.
    ''' </summary>
    Private ReadOnly _ConnectionService As IFirebirdConnectionService
    ''' <summary>
    ''' Runs parameterized non-queries on its own; updatexnsystem and setDBVersion use it instead of
    ''' building an FbCommand here.
    ''' </summary>
    Private ReadOnly _QueryService As IFirebirdQueryService

    Public Sub New(connectionService As IFirebirdConnectionService, queryService As IFirebirdQueryService)
        _ConnectionService = connectionService
        _QueryService = queryService
    End Sub

    ''' <summary>
    ''' Only setDBVersion assigns this; getDBVersion returns the stored row but leaves this property
    ''' unchanged.
    ''' </summary>
    Public Property DBVersion As String Implements IDBHandlerXNSystem.DBVersion


    Function schreibeXNSystem(xnSys As clsXNSystem, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements IDBHandlerXNSystem.schreibeXNSystem
        Dim cmd As New FbCommand
        Dim Rows As Integer = 0
        Try
            cmd.Connection = _ConnectionService.GetNewFbConnection(ConnType, True, "")
            ' Named parameters are bound once and reused by the fallback INSERT below, because
            ' both statements use the same names.
            cmd.CommandText = "UPDATE " & TableNames.getXNSystemNameByConnType(ConnType) & " SET werttext=@werttext, wertnr=@wertnr where bez=@bez"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@werttext", xnSys.WERTTEXT)
            cmd.Parameters.AddWithValue("@wertnr", xnSys.WERTNR)
            cmd.Parameters.AddWithValue("@bez", xnSys.BEZ)
            Rows = cmd.ExecuteNonQuery()
            ' Zero updated rows means no row with this bez exists, so a new row is inserted. If
            ' several rows share the bez, all are updated and the count is above 1.
            If Rows = 0 Then
                cmd.CommandText = "INSERT INTO " & TableNames.getXNSystemNameByConnType(ConnType) & " (werttext,wertnr,bez) VALUES (@werttext,@wertnr,@bez)"
                Rows = cmd.ExecuteNonQuery()
            End If
            ' Returns the rows of whichever statement ran last, for example 1 for a single update
            ' or a fresh insert, and -1 on any exception.
            Return Rows
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            _ConnectionService.ReleaseDbObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Same update-then-insert flow as schreibeXNSystem, but it defaults to the History connection
    ''' type and takes a history object.
    ''' </summary>
    Function schreibeXNSystemHistory(xnSys As clsXNSystemHistory, Optional ConnType As DBConnectionType = DBConnectionType.History) As Integer Implements IDBHandlerXNSystem.schreibeXNSystemHistory
        Dim cmd As New FbCommand
        Dim Rows As Integer = 0
        Try
            cmd.Connection = _ConnectionService.GetNewFbConnection(ConnType, True, "")
            cmd.CommandText = "Update " & TableNames.getXNSystemNameByConnType(ConnType) & " SET wertnr=@wertnr, werttext=@werttext where bez=@bez"
            cmd.Parameters.AddWithValue("@bez", xnSys.BEZ)
            cmd.Parameters.AddWithValue("@wertnr", xnSys.WERTNR)
            cmd.Parameters.AddWithValue("@werttext", xnSys.WERTTEXT)
            Rows = cmd.ExecuteNonQuery()
            If Rows = 0 Then
                ' The parameters were added in a different order from the UPDATE, but binding is
                ' by name, so the INSERT reuses them unchanged.
                cmd.CommandText = "INSERT INTO " & TableNames.getXNSystemNameByConnType(ConnType) & " (bez, wertnr, werttext) VALUES (@bez, @wertnr, @werttext)"
                Rows = cmd.ExecuteNonQuery()
            End If
            Return Rows
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            _ConnectionService.ReleaseDbObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function


    Function LoadXNSystem(Optional ConnType As DBConnectionType = DBConnectionType.Config) As ObservableCollection(Of clsXNSystem) Implements IDBHandlerXNSystem.LoadXNSystem
        Dim scriptList As New ObservableCollection(Of clsXNSystem)
        Dim da As New FbCommand
        Dim reader As FbDataReader = Nothing
        Try
            da.CommandText = "SELECT * FROM " & TableNames.getXNSystemNameByConnType(ConnType)
            da.Connection = _ConnectionService.GetNewFbConnection(ConnType, True, "")
            ' Every column is read by name from SELECT *, so the table must have ID, BEZ, WERTTEXT
            ' and WERTNR columns.
            reader = da.ExecuteReader()

            While reader.Read
                Dim scr As New clsXNSystem
                ' ID has no DBNull check, so a null ID throws. The exception is logged and the
                ' rows read so far are still returned.
                scr.ID = Convert.ToInt32(reader("ID"))
                With scr
                    If Not IsDBNull(reader("BEZ")) Then
                        .BEZ = reader("BEZ").ToString
                    End If
                    If Not IsDBNull(reader("WERTTEXT")) Then
                        .WERTTEXT = reader("WERTTEXT").ToString
                    End If
                    If Not IsDBNull(reader("WERTNR")) Then
                        .WERTNR = Convert.ToInt64(reader("WERTNR"))
                    End If

                    'Prüft ob XNSystem crypted gespeichert werden soll
                    If XNSystemToCrypt.Contains(.BEZ) Then
                        .IsCrypted = True
                    End If

                    scriptList.Add(scr)
                End With
            End While

        Catch ex As Exception
            ' No rethrow, so callers get a partly filled or empty collection on error and cannot
            ' tell it apart from a short table.
            LogError(ex, True, False)
        Finally
            _ConnectionService.ReleaseDbObjects(da.Connection, da, reader)
        End Try
        Return scriptList
    End Function

    ''' <summary>
    ''' Same mapping as LoadXNSystem over the History connection type, producing history objects.
    ''' </summary>
    Function LoadXNSystemHistory(Optional ConnType As DBConnectionType = DBConnectionType.History) As ObservableCollection(Of clsXNSystemHistory) Implements IDBHandlerXNSystem.LoadXNSystemHistory
        Dim scriptList As New ObservableCollection(Of clsXNSystemHistory)
        Dim da As New FbCommand
        Dim reader As FbDataReader = Nothing
        Try
            da.CommandText = "SELECT * FROM " & TableNames.getXNSystemNameByConnType(ConnType)
            da.Connection = _ConnectionService.GetNewFbConnection(ConnType, True, "")
            reader = da.ExecuteReader()

            While reader.Read
                Dim scr As New clsXNSystemHistory
                scr.ID = Convert.ToInt32(reader("ID"))
                With scr
                    If Not IsDBNull(reader("BEZ")) Then
                        .BEZ = reader("BEZ").ToString
                    End If
                    If Not IsDBNull(reader("WERTTEXT")) Then
                        .WERTTEXT = reader("WERTTEXT").ToString
                    End If
                    If Not IsDBNull(reader("WERTNR")) Then
                        .WERTNR = Convert.ToInt64(reader("WERTNR"))
                    End If

                    'Prüft ob XNSystem crypted gespeichert werden soll
                    If XNSystemToCrypt.Contains(.BEZ) Then
                        .IsCrypted = True
                    End If

                    scriptList.Add(scr)
                End With
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            _ConnectionService.ReleaseDbObjects(da.Connection, da, reader)
        End Try
        Return scriptList
    End Function

    ''' <summary>
    ''' Reads a text setting and seeds it if it is missing: when no row has this bez, a row is
    ''' inserted with wertnr 0 and the default text, and the default is returned. An existing row is
    ''' never overwritten.
    ''' </summary>
    Function ReadTableXNSystemVarTXT(_bez As String, Optional _defaultValue As String = "", Optional ConnType As DBConnectionType = DBConnectionType.Config) As String Implements IDBHandlerXNSystem.ReadTableXNSystemVarTXT
        Dim da As New FbCommand
        Dim reader As FbDataReader = Nothing
        Dim retvalue As String = ""
        ' Preset so that a missing row or an early exception yields the default.
        retvalue = _defaultValue

        Try
            da.Connection = _ConnectionService.GetNewFbConnection(ConnType, True, "")
            da.CommandText = "SELECT * from " & TableNames.getXNSystemNameByConnType(ConnType) & " WHERE bez=@bez"
            ' A null key is sent as an empty string so the parameter always has a value. The same
            ' @bez parameter is reused by the INSERT.
            da.Parameters.AddWithValue("@bez", If(_bez, ""))
            reader = da.ExecuteReader()
            If Not reader.HasRows Then
                ' The open reader is released before the INSERT runs on the same command and
                ' connection, because a command cannot run another statement while its reader is
                ' still open.
                _ConnectionService.ReleaseDbObject(reader)
                da.CommandText = "INSERT INTO " & TableNames.getXNSystemNameByConnType(ConnType) & " (bez,wertnr,wertText) VALUES (@bez,0,@wertText)"
                da.Parameters.AddWithValue("@wertText", If(_defaultValue, ""))
                da.ExecuteNonQuery()
                retvalue = _defaultValue
            Else

                If reader.Read Then
                    If Not IsDBNull(reader("wertText")) Then
                        ' An empty stored text is returned as empty here, unlike ReadFromXNSystem,
                        ' which falls back to the default.
                        retvalue = (reader("wertText")).ToString
                    End If
                Else
                    _ConnectionService.ReleaseDbObject(reader)
                    da.CommandText = "INSERT INTO " & TableNames.getXNSystemNameByConnType(ConnType) & " (bez,wertnr,wertText) VALUES (@bez,0,@wertText)"
                    da.Parameters.AddWithValue("@wertText", If(_defaultValue, ""))
                    da.ExecuteNonQuery()
                    retvalue = _defaultValue
                End If
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            _ConnectionService.ReleaseDbObjects(da.Connection, da, reader)
        End Try

        Return retvalue
    End Function

    ''' <summary>
    ''' Read-only lookup that never inserts. A missing row, a null text or an empty text all yield
    ''' the default.
    ''' </summary>
    Public Function ReadFromXNSystem(_bez As String, Optional _defaultValue As String = "", Optional ConnType As DBConnectionType = DBConnectionType.Config) As String Implements IDBHandlerXNSystem.ReadFromXNSystem
        Dim da As New FbCommand
        Dim reader As FbDataReader = Nothing
        Dim retvalue As String = ""
        retvalue = _defaultValue

        Try
            da.Connection = _ConnectionService.GetNewFbConnection(ConnType, True, "")
            da.CommandText = "SELECT * from " & TableNames.getXNSystemNameByConnType(ConnType) & " WHERE bez=@bez"
            da.Parameters.AddWithValue("@bez", If(_bez, ""))
            reader = da.ExecuteReader()

            If reader.Read Then
                If Not IsDBNull(reader("wertText")) Then
                    retvalue = (reader("wertText")).ToString
                End If
            End If
            ' Example: a stored "" with default "5" returns "5". A null default leaves the result
            ' null.
            If String.IsNullOrEmpty(retvalue) Then retvalue = _defaultValue

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            _ConnectionService.ReleaseDbObjects(da.Connection, da, reader)
        End Try

        Return retvalue
    End Function

    ''' <summary>
    ''' Sets only the text of a key. If nothing was updated, a row is inserted with bez and werttext
    ''' only, so wertnr takes the column default.
    ''' </summary>
    Public Function updatexnsystem(_name As String, _value As String, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements IDBHandlerXNSystem.updatexnsystem
        Dim command As String
        Dim retval As Integer
        Try
            command = "UPDATE " & TableNames.getXNSystemNameByConnType(ConnType) & " SET wertText=@value WHERE bez=@name"
            retval = _QueryService.DoExecuteNonQuery(command, ConnType, New List(Of DbParameter) From {New FbParameter("@value", If(_value, "")), New FbParameter("@name", If(_name, ""))})
            If retval = 0 Then
                command = "INSERT INTO " & TableNames.getXNSystemNameByConnType(ConnType) & " (bez,werttext) VALUES (@name,@value)"
                _QueryService.DoExecuteNonQuery(command, ConnType, New List(Of DbParameter) From {New FbParameter("@name", If(_name, "")), New FbParameter("@value", If(_value, ""))})
            End If
            ' Returns the UPDATE count, not the INSERT count, so a newly inserted key gives 0 and
            ' an existing key gives 1.
            Return retval
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        End Try
    End Function

    Public Function setDBVersion(_newVersion As String, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements IDBHandlerXNSystem.setDBVersion
        ' Starts at 1 and subtracts the updated row count, so one 'version' row gives 0, a missing
        ' row gives 1 and two such rows give -1.
        Dim result As Integer = 1
        Try
            ' No insert happens when the 'version' row is absent; the result is then 1 and the
            ' table stays unchanged.
            result -= _QueryService.DoExecuteNonQuery("UPDATE " & TableNames.getXNSystemNameByConnType(ConnType) & " SET wertText=@version WHERE bez='version'", ConnType, New List(Of DbParameter) From {New FbParameter("@version", If(_newVersion, ""))})
            ' Set even when no row was updated, but skipped if the query throws, because the
            ' exception jumps straight to the Catch.
            DBVersion = _newVersion
            LogInfo($"Datenbankversion in dbtype {ConnType} gesetzt: {_newVersion}", True, True)
        Catch ex As Exception
            LogError(ex, True, False)
            ' Kept distinct from the row-count results (1, 0 and negatives) so a failure can be
            ' told apart.
            result = -999
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns an empty clsXNSystem when no 'version' row exists or on error; only the first
    ''' matching row is read.
    ''' </summary>
    Public Function getDBVersion(Optional ConnType As DBConnectionType = DBConnectionType.Config) As clsXNSystem Implements IDBHandlerXNSystem.getDBVersion
        Dim cmd As New FbCommand
        Dim reader As FbDataReader = Nothing
        Dim dbVersion As New clsXNSystem

        Try
            cmd.Connection = _ConnectionService.GetNewFbConnection(ConnType, True, "")
            cmd.CommandText = "SELECT * from " & TableNames.getXNSystemNameByConnType(ConnType) & " WHERE bez='version'"
            reader = cmd.ExecuteReader()

            If reader.Read Then
                dbVersion.ID = Convert.ToInt32(reader("ID"))
                If Not IsDBNull(reader("BEZ")) Then
                    dbVersion.BEZ = reader("BEZ").ToString
                End If
                If Not IsDBNull(reader("WERTTEXT")) Then
                    dbVersion.WERTTEXT = reader("WERTTEXT").ToString
                End If
                If Not IsDBNull(reader("WERTNR")) Then
                    dbVersion.WERTNR = Convert.ToInt64(reader("WERTNR"))
                End If
            End If

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            _ConnectionService.ReleaseDbObjects(cmd.Connection, cmd, reader)
        End Try

        Return dbVersion
    End Function

    Public Function UpdateLastDatabaseUpdateDate(Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements IDBHandlerXNSystem.UpdateLastDatabaseUpdateDate
        Dim lastUpdateInXNSystem As New clsXNSystem
        lastUpdateInXNSystem.BEZ = "LastDataBaseUpdate"
        ' CStr of a DateTime formats with the current culture, so the stored text depends on the
        ' machine's regional settings.
        lastUpdateInXNSystem.WERTTEXT = CStr(DateTime.Now)

        Dim rows As Integer = schreibeXNSystem(lastUpdateInXNSystem, ConnType)
        ' Maps a single written row to 0 (success). Other results pass through, for example -1 on
        ' error or 2 if two rows shared the key.
        If rows = 1 Then
            Return 0
        Else
            Return rows
        End If
    End Function


    ''' <summary>
    ''' Calls the seeding reader in order for each known key and discards the results. Missing keys
    ''' get their default (or an empty string when none is given), and existing values are left
    ''' alone. Everything runs against the Config connection type.
    ''' </summary>
    Public Sub SetXNSystemVariables() Implements IDBHandlerXNSystem.SetXNSystemVariables
        Try
            ' Each call catches and logs its own exceptions, so one failing key does not stop the
            ' rest. The outer Catch only covers errors outside those calls.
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
            ReadTableXNSystemVarTXT("targetrouter", "router.example")
            ReadTableXNSystemVarTXT("router_connection_is_secure", "1")
            ReadTableXNSystemVarTXT("routerport", "80")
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
            LogError(ex, True, False)
        End Try
    End Sub

End Class
