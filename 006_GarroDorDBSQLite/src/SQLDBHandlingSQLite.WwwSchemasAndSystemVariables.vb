' Reads and writes two kinds of key-value records in SQLite. Web schemas live in TWWWSCHEMA and
' are keyed by sName. System variables live in a table picked from a DBConnectionType by
' getXNSystemNameByConnType and are keyed by bez. Each method opens its own connection through
' GetNewSqliteConnection, runs parameterized commands, and hands connection, command and reader to
' ReleaseSqliteObjects in a Finally block. Writers run an UPDATE on the key and, when no row
' changed, an INSERT with the same parameters; errors are logged through LogError and turned into
' empty results or negative return codes.
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports System.Runtime.CompilerServices
Imports Microsoft.Data.Sqlite
Imports SIMON
Imports SiMon_Classes
Imports SiMon_Classes.clsApiKey
Imports SiMon_Classes.clsWebServer

Partial Public Class SQLDBHandlingSQLite
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Looks up one schema by its sName and returns a new, empty clsWWWSchema when nothing matches
    ''' or an error occurs, so callers never get Nothing.
    ''' </summary>
    Public Overrides Function LoadWWWSchemataBySName(sName As String) As clsWWWSchema
        Dim schema As New clsWWWSchema
        Dim sqlitecommand As New SqliteCommand
        Dim sqlitereader As SqliteDataReader = Nothing

        Try

            sqlitecommand.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            sqlitecommand.CommandText = String.Format("Select * FROM {0} where sName=@sName", "TWWWSCHEMA")

            sqlitecommand.Parameters.Clear()
            sqlitecommand.Parameters.AddWithValue("@sName", sName)
            sqlitereader = sqlitecommand.ExecuteReader

            ' Each matching row overwrites the same object, so if several rows share the sName,
            ' the values of the last row read are returned.
            Do While sqlitereader.Read

                If Not IsDBNull(sqlitereader("ID")) Then schema.ID = Convert.ToInt64(sqlitereader("ID"))
                If Not IsDBNull(sqlitereader("Bez")) Then schema.bez = sqlitereader("Bez").ToString
                If Not IsDBNull(sqlitereader("sName")) Then schema.sName = sqlitereader("sName").ToString
                If Not IsDBNull(sqlitereader("bHTML")) Then schema.bHTML = sqlitereader("bHTML").ToString

            Loop
        Catch ex As Exception
            ' The exception is only logged; the caller receives whatever fields were filled before
            ' the failure.
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(sqlitecommand.Connection, sqlitecommand, sqlitereader)
        End Try
        Return schema
    End Function

    ''' <summary>
    ''' Returns every schema sorted by Bez; on an error the collection holds the rows read before
    ''' the failure.
    ''' </summary>
    Public Overrides Function LoadWWWSchemata(Optional isOnline As Boolean = False) As ObservableCollection(Of clsWWWSchema)
        Dim WWWSchemataList As New ObservableCollection(Of clsWWWSchema)
        Dim sqlitecommand As New SqliteCommand
        Dim sqlitereader As SqliteDataReader = Nothing

        Try
            sqlitecommand.CommandText = String.Format("Select * FROM {0} ORDER BY Bez", "TWWWSCHEMA")
            sqlitecommand.Parameters.Clear()
            sqlitecommand.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            sqlitereader = sqlitecommand.ExecuteReader
            Dim aktWWWSchema As New clsWWWSchema

            Do While sqlitereader.Read

                ' A fresh object per row is needed because the list keeps references; reusing one
                ' instance would make every entry show the last row. ID is converted without a
                ' DBNull check, so a null ID raises an exception that ends the loop.
                Dim newschema = New clsWWWSchema() With {
                    .ID = Convert.ToInt32(sqlitereader("ID"))
                }
                aktWWWSchema = newschema
                If Not IsDBNull(sqlitereader("Bez")) Then aktWWWSchema.bez = sqlitereader("Bez").ToString
                If Not IsDBNull(sqlitereader("sName")) Then aktWWWSchema.sName = sqlitereader("sName").ToString
                If Not IsDBNull(sqlitereader("bHTML")) Then aktWWWSchema.bHTML = sqlitereader("bHTML").ToString
                WWWSchemataList.Add(aktWWWSchema)

            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(sqlitecommand.Connection, sqlitecommand, sqlitereader)
        End Try
        Return WWWSchemataList
    End Function

    ''' <summary>
    ''' Upserts a schema keyed by sName. The return value is the number of rows changed by whichever
    ''' statement ran last, or -1 on error. For example, a new sName gives 0 from the UPDATE, then 1
    ''' from the INSERT, so 1 is returned.
    ''' </summary>
    Public Overrides Function schreibeWWWSchema(Schema As clsWWWSchema) As Integer

        Dim sqlitecommand As New SqliteCommand
        Dim numRowsChanged As Integer = 0

        Try
            sqlitecommand.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            sqlitecommand.CommandText = String.Format("UPDATE {0} SET bez=@bez, bHTML=@bHTML  where sName=@sName", "TWWWSCHEMA")

            sqlitecommand.Parameters.Clear()
            sqlitecommand.Parameters.AddWithValue("@bez", Schema.bez)
            sqlitecommand.Parameters.AddWithValue("@bHTML", Schema.bHTML)
            sqlitecommand.Parameters.AddWithValue("@sName", Schema.sName)

            numRowsChanged = sqlitecommand.ExecuteNonQuery()
            ' The INSERT reuses the parameter collection already bound for the UPDATE, which works
            ' because both statements use the same three parameter names.
            If numRowsChanged = 0 Then
                sqlitecommand.CommandText = $"INSERT INTO {"TWWWSCHEMA"} (bez,bHTML,sName) VALUES (@bez,@bHTML,@sName)"
                numRowsChanged = sqlitecommand.ExecuteNonQuery()
            End If
            Return numRowsChanged

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1

        Finally
            ReleaseSqliteObjects(sqlitecommand.Connection, sqlitecommand, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Same update-then-insert pattern as schreibeWWWSchema, keyed by bez. ConnType decides both
    ''' the connection and the table name, so one method serves every database kind that
    ''' getXNSystemNameByConnType knows.
    ''' </summary>
    Public Overrides Function schreibeXNSystem(xnSys As clsXNSystem, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer

        'Writes one record to the \current\ Sqlite database connection.
        'Returns the number of Rows affected

        Dim sqlitecommand As New SqliteCommand
        ' Stays 0 unless a statement succeeds; it is returned directly, and the catch returns -1
        ' instead.
        Dim numRowsChanged As Integer = 0

        Try
            sqlitecommand.Connection = GetNewSqliteConnection(ConnType, True, "")
            sqlitecommand.CommandText = String.Format("UPDATE {0} SET werttext=@werttext, wertnr=@wertnr where bez=@bez", getXNSystemNameByConnType(ConnType))
            sqlitecommand.Parameters.Clear()
            sqlitecommand.Parameters.AddWithValue("@werttext", xnSys.WERTTEXT)
            sqlitecommand.Parameters.AddWithValue("@wertnr", xnSys.WERTNR)
            sqlitecommand.Parameters.AddWithValue("@bez", xnSys.BEZ)

            numRowsChanged = sqlitecommand.ExecuteNonQuery()
            If numRowsChanged = 0 Then
                sqlitecommand.CommandText = $"INSERT INTO {getXNSystemNameByConnType(ConnType)} (werttext,wertnr,bez) VALUES (@werttext,@wertnr,@bez)"
                numRowsChanged = sqlitecommand.ExecuteNonQuery()
            End If
            Return numRowsChanged

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1

        Finally
            ReleaseSqliteObjects(sqlitecommand.Connection, sqlitecommand, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' History counterpart of schreibeXNSystem: it defaults to the History connection and takes a
    ''' clsXNSystemHistory. The parameters are added in a different order than the SQL text lists
    ''' them, which is fine because they are bound by name.
    ''' </summary>
    Public Overrides Function schreibeXNSystemHistory(xnSys As clsXNSystemHistory, Optional ConnType As DBConnectionType = DBConnectionType.History) As Integer

        Dim sqlitecommand As New SqliteCommand
        Dim numRowsChanged As Integer = 0

        Try
            sqlitecommand.Connection = GetNewSqliteConnection(ConnType, True, "")
            sqlitecommand.CommandText = String.Format("Update {0} SET wertnr=@wertnr, werttext=@werttext where bez=@bez", getXNSystemNameByConnType(ConnType))
            sqlitecommand.Parameters.AddWithValue("@bez", xnSys.BEZ)
            sqlitecommand.Parameters.AddWithValue("@wertnr", xnSys.WERTNR)
            sqlitecommand.Parameters.AddWithValue("@werttext", xnSys.WERTTEXT)

            numRowsChanged = sqlitecommand.ExecuteNonQuery()
            ' Zero rows updated means no record with this bez exists yet, so a new row is inserted
            ' using the parameters already bound.
            If numRowsChanged = 0 Then
                sqlitecommand.CommandText = $"INSERT INTO {getXNSystemNameByConnType(ConnType)} (bez, wertnr, werttext) VALUES (@bez, @wertnr, @werttext)"
                numRowsChanged = sqlitecommand.ExecuteNonQuery()
            End If
            Return numRowsChanged

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1

        Finally
            ReleaseSqliteObjects(sqlitecommand.Connection, sqlitecommand, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Loads every row of the system-variable table for ConnType, with no ordering. A column that
    ''' is DBNull leaves the object's default in place.
    ''' </summary>
    Public Overrides Function LoadXNSystem(Optional ConnType As DBConnectionType = DBConnectionType.Config) As ObservableCollection(Of clsXNSystem)
        Dim XNSystemListLocal As New ObservableCollection(Of clsXNSystem)
        Dim sqlitecommand As New SqliteCommand
        Dim sqlitereader As SqliteDataReader = Nothing

        Try
            sqlitecommand.CommandText = String.Format("SELECT * FROM {0}", getXNSystemNameByConnType(ConnType))
            sqlitecommand.Connection = GetNewSqliteConnection(ConnType, True, "")
            sqlitereader = sqlitecommand.ExecuteReader
            Dim aktXNSystem As clsXNSystem

            Do While sqlitereader.Read

                Dim newXNSystem = New clsXNSystem With {.ID = Convert.ToInt32(sqlitereader("ID"))}
                aktXNSystem = newXNSystem
                If Not IsDBNull(sqlitereader("BEZ")) Then aktXNSystem.BEZ = sqlitereader("BEZ").ToString
                If Not IsDBNull(sqlitereader("WERTTEXT")) Then aktXNSystem.WERTTEXT = sqlitereader("WERTTEXT").ToString
                ' WERTNR is read as a 64-bit value, while ID is converted to 32 bits.
                If Not IsDBNull(sqlitereader("WERTNR")) Then aktXNSystem.WERTNR = Convert.ToInt64(sqlitereader("WERTNR"))

                ' --- automatic marking of sensitive xnsystem-values (depending on value of modHostCrypt.XNSystemToCrypt)
                If modHostCrypt.XNSystemToCrypt.Contains(aktXNSystem.BEZ) Then
                    ' Rows whose BEZ appears in modHostCrypt.XNSystemToCrypt are only flagged
                    ' here; the stored values are returned exactly as read.
                    aktXNSystem.IsCrypted = True
                End If

                XNSystemListLocal.Add(aktXNSystem)

            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(sqlitecommand.Connection, sqlitecommand, sqlitereader)
        End Try
        Return XNSystemListLocal
    End Function

    ''' <summary>
    ''' Mirrors LoadXNSystem for clsXNSystemHistory. It defaults to the History connection and
    ''' applies the same crypt flagging from modHostCrypt.XNSystemToCrypt.
    ''' </summary>
    Public Overrides Function LoadXNSystemHistory(Optional ConnType As DBConnectionType = DBConnectionType.History) As ObservableCollection(Of clsXNSystemHistory)
        Dim XNSystemListLocal As New ObservableCollection(Of clsXNSystemHistory)
        Dim sqlitecommand As New SqliteCommand
        Dim sqlitereader As SqliteDataReader = Nothing

        Try
            sqlitecommand.CommandText = String.Format("SELECT * FROM {0}", getXNSystemNameByConnType(ConnType))
            sqlitecommand.Connection = GetNewSqliteConnection(ConnType, True, "")
            sqlitereader = sqlitecommand.ExecuteReader
            Dim aktXNSystem As clsXNSystemHistory

            Do While sqlitereader.Read
                Dim newXNSystem = New clsXNSystemHistory With {.ID = Convert.ToInt32(sqlitereader("ID"))}
                aktXNSystem = newXNSystem
                If Not IsDBNull(sqlitereader("BEZ")) Then aktXNSystem.BEZ = sqlitereader("BEZ").ToString
                If Not IsDBNull(sqlitereader("WERTTEXT")) Then aktXNSystem.WERTTEXT = sqlitereader("WERTTEXT").ToString
                If Not IsDBNull(sqlitereader("WERTNR")) Then aktXNSystem.WERTNR = Convert.ToInt64(sqlitereader("WERTNR"))

                ' --- automatic marking of sensitive xnsystem-values (depending on value of modHostCrypt.XNSystemToCrypt)
                If modHostCrypt.XNSystemToCrypt.Contains(aktXNSystem.BEZ) Then
                    aktXNSystem.IsCrypted = True
                End If

                XNSystemListLocal.Add(aktXNSystem)

            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(sqlitecommand.Connection, sqlitecommand, sqlitereader)
        End Try
        Return XNSystemListLocal
    End Function

    ''' <summary>
    ''' Reads wertText for a bez and creates the variable when it is missing. A missing key is
    ''' inserted with wertnr 0 and wertText set to the default, and the default is returned. Later
    ''' calls then find that row.
    ''' </summary>
    Overrides Function ReadTableXNSystemVarTXT(_bez As String, Optional _defaultValue As String = "", Optional ConnType As DBConnectionType = DBConnectionType.Config) As String

        Dim sqlitecommand As New SqliteCommand
        Dim sqlitereader As SqliteDataReader = Nothing
        Dim Value As String = ""

        ' The default is in place before the try, so it is returned unchanged if the connection or
        ' query fails.
        Value = _defaultValue

        Try

            sqlitecommand.Connection = GetNewSqliteConnection(ConnType, True, "")
            sqlitecommand.CommandText = String.Format("SELECT * from {0} WHERE bez=@bez", getXNSystemNameByConnType(ConnType))
            sqlitecommand.Parameters.AddWithValue("@bez", If(_bez, ""))
            ' The SELECT does not use this parameter; it is bound now so the INSERT below can run
            ' on the same command without adding parameters again. Nothing is mapped to the empty
            ' string so the insert never binds a null reference.
            sqlitecommand.Parameters.AddWithValue("@wertText", If(_defaultValue, ""))
            'SELECT * from tXNSystem WHERE bez='TAlarmSMSTel1'
            sqlitereader = sqlitecommand.ExecuteReader

            ' The reader is released before the same command is executed again for the INSERT.
            If Not sqlitereader.HasRows Then
                ReleaseSqliteObject(sqlitereader)
                sqlitecommand.CommandText = String.Format("INSERT INTO {0} (bez,wertnr,wertText) VALUES (@bez,0,@wertText)", getXNSystemNameByConnType(ConnType))
                sqlitecommand.ExecuteNonQuery()
                Value = _defaultValue
            Else
                If sqlitereader.Read Then
                    ' An existing row whose wertText is DBNull keeps the default value; an
                    ' existing empty string is returned as empty, unlike ReadFromXNSystem.
                    If Not IsDBNull(sqlitereader("wertText")) Then Value = sqlitereader("wertText").ToString
                Else
                    ReleaseSqliteObject(sqlitereader)
                    sqlitecommand.CommandText = String.Format("INSERT INTO {0} (bez,wertnr,wertText) VALUES (@bez,0,@wertText)", getXNSystemNameByConnType(ConnType))
                    sqlitecommand.ExecuteNonQuery()
                    Value = _defaultValue
                End If
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(sqlitecommand.Connection, sqlitecommand, sqlitereader)
        End Try

        Return Value

    End Function

    ''' <summary>
    ''' Read-only lookup: unlike ReadTableXNSystemVarTXT, it never inserts a missing key.
    ''' </summary>
    Overrides Function ReadFromXNSystem(_bez As String, Optional _defaultValue As String = "", Optional ConnType As DBConnectionType = DBConnectionType.Config) As String

        Dim sqlitecommand As New SqliteCommand
        Dim sqlitereader As SqliteDataReader = Nothing
        Dim Value As String = _defaultValue

        Try

            sqlitecommand.Connection = GetNewSqliteConnection(ConnType, True, "")
            sqlitecommand.CommandText = String.Format("SELECT * from {0} WHERE bez=@bez", getXNSystemNameByConnType(ConnType))
            sqlitecommand.Parameters.AddWithValue("@bez", If(_bez, ""))
            sqlitereader = sqlitecommand.ExecuteReader

            If sqlitereader.Read Then
                If Not IsDBNull(sqlitereader("wertText")) Then Value = sqlitereader("wertText").ToString
            End If

            ' Both a missing row and a stored empty string fall back to the default. For example,
            ' a stored "" with default "x" returns "x".
            If String.IsNullOrEmpty(Value) Then Value = _defaultValue

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(sqlitecommand.Connection, sqlitecommand, sqlitereader)
        End Try

        Return Value

    End Function

    ''' <summary>
    ''' Sets wertText for a bez, inserting the row if the UPDATE matched nothing. The returned value
    ''' is the UPDATE count, so 0 means a new row was inserted, or an insert was attempted. The
    ''' insert sets only bez and werttext, leaving wertnr to the table's default.
    ''' </summary>
    Overrides Function updatexnsystem(_name As String, _value As String, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Try
            ' Nothing values are bound as empty strings, so a null name updates or creates the row
            ' whose bez is "".
            Dim updateParameters As New List(Of DbParameter) From {New SqliteParameter("@value", If(_value, "")), New SqliteParameter("@name", If(_name, ""))}
            Dim result As Integer = DoExecuteNonQuery($"UPDATE {getXNSystemNameByConnType(ConnType)} SET wertText=@value WHERE bez=@name", ConnType, updateParameters)
            If result = 0 Then
                ' A separate parameter list is built for the INSERT rather than passing
                ' updateParameters to a second DoExecuteNonQuery call.
                Dim insertParameters As New List(Of DbParameter) From {New SqliteParameter("@name", If(_name, "")), New SqliteParameter("@value", If(_value, ""))}
                DoExecuteNonQuery($"INSERT INTO {getXNSystemNameByConnType(ConnType)} (bez,werttext) VALUES (@name,@value)", ConnType, insertParameters)
            End If
            Return result
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Stores the version string in the row with bez 'version'. The result starts at 1 and the
    ''' UPDATE count is subtracted. One updated row gives 0, no matching row gives 1 with nothing
    ''' inserted, and an exception gives -999.
    ''' </summary>
    Overrides Function setDBVersion(_newVersion As String, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        'Update DB-Version in XN-Value Table (TXNSYSTEM)
        Dim result As Integer = 1
        Try
            Dim versionParameters As New List(Of DbParameter) From {New SqliteParameter("@version", If(_newVersion, ""))}
            result -= DoExecuteNonQuery($"UPDATE {getXNSystemNameByConnType(ConnType)} SET wertText=@version WHERE bez='version'", ConnType, versionParameters)
            ' DBVersion and the log entry are updated whenever the UPDATE does not throw,
            ' including when no 'version' row exists.
            DBVersion = _newVersion
            LogInfo($"Datenbankversion in dbtype {ConnType} gesetzt: {_newVersion}", True, True)
        Catch ex As Exception
            LogError(ex, True, False)
            Return -999
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the 'version' row as a clsXNSystem. When the row is missing or the query fails, a
    ''' new clsXNSystem with default field values is returned instead of Nothing.
    ''' </summary>
    Overrides Function getDBVersion(Optional ConnType As DBConnectionType = DBConnectionType.Config) As clsXNSystem
        'returns XNValue of DB-Version in XN-Value Table (TXNSYSTEM)

        Dim sqlitecommand As New SqliteCommand
        Dim sqlitereader As SqliteDataReader = Nothing
        Dim myDBVersion As New clsXNSystem

        Try
            sqlitecommand.Connection = GetNewSqliteConnection(ConnType, True, "")
            sqlitecommand.CommandText = String.Format("SELECT * from {0} WHERE bez='version'", getXNSystemNameByConnType(ConnType))
            sqlitereader = sqlitecommand.ExecuteReader

            ' Only the first matching row is read; a DBNull ID makes Convert.ToInt32 throw, which
            ' is logged, and the object keeps its defaults.
            If sqlitereader.Read Then
                myDBVersion.ID = Convert.ToInt32(sqlitereader("ID"))
                If Not IsDBNull(sqlitereader("BEZ")) Then myDBVersion.BEZ = sqlitereader("BEZ").ToString
                If Not IsDBNull(sqlitereader("WERTTEXT")) Then myDBVersion.WERTTEXT = sqlitereader("WERTTEXT").ToString
                If Not IsDBNull(sqlitereader("WERTNR")) Then myDBVersion.WERTNR = Convert.ToInt64(sqlitereader("WERTNR"))
            End If

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(sqlitecommand.Connection, sqlitecommand, sqlitereader)
        End Try
        ' Callers can check WERTTEXT for the version string; it stays unset when no 'version' row
        ' was found.
        Return myDBVersion
    End Function

End Class
