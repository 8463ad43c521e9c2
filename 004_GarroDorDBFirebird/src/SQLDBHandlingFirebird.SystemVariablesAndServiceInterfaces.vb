' Reads and writes the key/value system table of a Firebird database. Each row is addressed by its
' BEZ text and holds a text value, WERTTEXT, and a number, WERTNR. The table name is picked from
' the connection type, so the same methods serve the configuration and history databases. Each
' method opens its own connection through GetNewFbConnection, runs parameterised SQL, logs
' exceptions through LogError and frees connection, command and reader through ReleaseFBObjects.
' Writers first run an UPDATE matched on BEZ and run an INSERT only when that update touched no
' row. The interfaces at the end declare the Firebird connection, query and table services.
Imports FirebirdSql.Data.FirebirdClient
Imports Microsoft.VisualBasic.Logging

Imports GarroDor.DB
Imports SIMON

Imports SiMon_Classes
Imports SiMon_Classes.Modul
Imports System.Data.Common
Imports System.Collections.Concurrent
Imports System.Runtime.CompilerServices
Imports System.Collections.ObjectModel
Imports SiMon_Classes.MigrationModule
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Extensions.DependencyInjection


Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

#Region "XNSystemHistory"

    ''' <summary>
    ''' Upserts a history row keyed on BEZ. The same three parameters serve both the UPDATE and,
    ''' when it matched nothing, the INSERT, so the parameter collection must stay filled between
    ''' the two statements. Returns the affected row count of the last statement run, or -1 after a
    ''' logged exception.
    ''' </summary>
    Public Overrides Function schreibeXNSystemHistory(xnSys As clsXNSystemHistory,
                                                      Optional ConnType As DBConnectionType = DBConnectionType.history) As Integer
        Dim cmd As New FbCommand
        Dim affectedRows As Integer = 0

        Try
            cmd.Connection = GetNewFbConnection(ConnType, True, "")
            cmd.CommandText = $"UPDATE {TableNames.getXNSystemNameByConnType(ConnType)} SET werttext=@werttext, wertnr=@wertnr where bez=@bez"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@werttext", xnSys.WERTTEXT)
            cmd.Parameters.AddWithValue("@wertnr", xnSys.WERTNR)
            cmd.Parameters.AddWithValue("@bez", xnSys.BEZ)
            affectedRows = cmd.ExecuteNonQuery()
            ' A zero count means no row with this BEZ exists yet. When several rows share the BEZ,
            ' all of them are updated and no insert happens.
            If (affectedRows = 0) Then
                cmd.CommandText = $"INSERT INTO {TableNames.getXNSystemNameByConnType(ConnType)} (werttext, wertnr, bez) VALUES (@werttext, @wertnr, @bez)"
                affectedRows = cmd.ExecuteNonQuery()
            End If
            Return affectedRows
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Loads every row of the system table. An exception stops the reading, for example a NULL ID
    ''' that Convert.ToInt32 cannot convert. It is logged, and the rows read before it are still
    ''' returned. NULL text or number columns leave the clsXNSystem defaults untouched.
    ''' </summary>
    Public Overrides Function LoadXNSystem(Optional ConnType As DBConnectionType = DBConnectionType.Config) As ObservableCollection(Of clsXNSystem)
        Dim data_list As ObservableCollection(Of clsXNSystem) = New ObservableCollection(Of clsXNSystem)
        Dim cmd As New FbCommand
        Dim myReader As FbDataReader = Nothing

        Try
            cmd.CommandText = $"SELECT * FROM {TableNames.getXNSystemNameByConnType(ConnType)}"
            cmd.Connection = GetNewFbConnection(ConnType, True, "")
            myReader = cmd.ExecuteReader()

            Do While myReader.Read
                Dim xnSys As New clsXNSystem
                xnSys.ID = Convert.ToInt32(myReader("ID"))

                If Not IsDBNull(myReader("BEZ")) Then
                    xnSys.BEZ = myReader("BEZ").ToString
                End If

                If Not IsDBNull(myReader("WERTTEXT")) Then
                    xnSys.WERTTEXT = myReader("WERTTEXT").ToString
                End If
                If Not IsDBNull(myReader("WERTNR")) Then
                    xnSys.WERTNR = Convert.ToInt64(myReader("WERTNR"))
                End If
                ' SFC String in DB sind immer verschlüsselt
                If XNSystemToCrypt.Contains(xnSys.BEZ) Then
                    ' Only the flag is set here. The WERTTEXT read above is stored exactly as
                    ' read, and no decryption happens in this method.
                    xnSys.IsCrypted = True
                End If
                data_list.Add(xnSys)
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, myReader)
        End Try
        Return data_list
    End Function
    ''' <summary>
    ''' Same row mapping as LoadXNSystem, for the history connection. WERTNR is converted from its
    ''' string form to Long, so text that is not numeric throws and ends the load. Cleanup runs
    ''' after the Try block rather than in Finally, and it still runs because every exception is
    ''' caught.
    ''' </summary>
    Public Overrides Function LoadXNSystemHistory(Optional ConnType As DBConnectionType = DBConnectionType.history) As ObservableCollection(Of clsXNSystemHistory)
        Dim data_list As ObservableCollection(Of clsXNSystemHistory) = New ObservableCollection(Of clsXNSystemHistory)
        Dim cmd As New FbCommand
        Dim myReader As FbDataReader = Nothing

        Try
            cmd.Connection = GetNewFbConnection(ConnType, True, "")
            cmd.CommandText = $"SELECT * FROM {TableNames.getXNSystemNameByConnType(ConnType)}"
            myReader = cmd.ExecuteReader()

            Do While myReader.Read
                Dim xnSys As New clsXNSystemHistory
                xnSys.ID = Convert.ToInt32(myReader("ID"))

                If Not IsDBNull(myReader("BEZ")) Then
                    xnSys.BEZ = myReader("BEZ").ToString
                End If

                If Not IsDBNull(myReader("WERTTEXT")) Then
                    xnSys.WERTTEXT = myReader("WERTTEXT").ToString
                End If
                If Not IsDBNull(myReader("WERTNR")) Then
                    xnSys.WERTNR = CType(myReader("WERTNR").ToString, Long)
                End If
                ' SFC String in DB sind immer verschlüsselt
                If XNSystemToCrypt.Contains(xnSys.BEZ) Then
                    xnSys.IsCrypted = True
                End If
                data_list.Add(xnSys)
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        ReleaseFBObjects(cmd.Connection, cmd, myReader)
        Return data_list
    End Function


#End Region ' XNSystemHistory

#Region "XNSystem"

    ''' <summary>
    ''' Reads WERTTEXT for a BEZ and creates the entry when it is missing. In that case a row with
    ''' WERTNR 0 and the default text is inserted, and the default is returned. A NULL _bez or
    ''' _defaultValue is bound as an empty string. Example: with no row for "A" and default "x", the
    ''' row ("A", 0, "x") is inserted and "x" is returned. An existing row with an empty WERTTEXT
    ''' returns "", not the default, while a NULL WERTTEXT returns the default.
    ''' </summary>
    Public Overrides Function ReadTableXNSystemVarTXT(_bez As String,
                                                Optional _defaultValue As String = "",
                                                Optional ConnType As DBConnectionType = DBConnectionType.Config) As String

        Dim cmd As New FbCommand
        Dim myReader As FbDataReader = Nothing
        Dim _returnValue As String = ""
        _returnValue = _defaultValue

        Try
            cmd.Connection = GetNewFbConnection(ConnType, True, "")
            cmd.CommandText = $"SELECT * from {TableNames.getXNSystemNameByConnType(ConnType)} WHERE bez=@bez"
            cmd.Parameters.AddWithValue("@bez", If(_bez, ""))
            myReader = cmd.ExecuteReader()

            If Not myReader.HasRows Then
                ' The reader is released first so the same command and connection can run the
                ' INSERT. The @bez parameter added above is reused for it, and only @wertText is
                ' added.
                ReleaseFBObject(myReader)
                cmd.CommandText = $"INSERT INTO {TableNames.getXNSystemNameByConnType(ConnType)} (bez,wertnr,wertText) VALUES (@bez,0,@wertText)"
                cmd.Parameters.AddWithValue("@wertText", If(_defaultValue, ""))
                cmd.ExecuteNonQuery()
                _returnValue = _defaultValue
            Else
                If myReader.Read() Then
                    If Not IsDBNull(myReader("wertText")) Then
                        _returnValue = myReader("wertText").ToString
                    End If
                Else
                    ' etwas unlogisch, aber nichts desto trotz kann es zu dieser Struktur kommen:  "HasRows" liefert true, die erste Zeile ist aber nicht lesbar,
                    ' Dann bitte ich in MSSQL darum, dass der konkrete Datensatz gelesen wird. Dieser ist sicher nicht zu lesen (er hert keinen Wert, somit ist NULLABLE=ok)
                    ReleaseFBObject(myReader)
                    ' This branch inserts the same default row as the missing-row branch, so both
                    ' paths end with _defaultValue as the result.
                    cmd.CommandText = $"INSERT INTO {TableNames.getXNSystemNameByConnType(ConnType)} (bez,wertnr,wertText) VALUES (@bez,0,@wertText)"
                    cmd.Parameters.AddWithValue("@wertText", If(_defaultValue, ""))
                    cmd.ExecuteNonQuery()
                    _returnValue = _defaultValue
                End If
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, myReader)
        End Try
        Return _returnValue
    End Function

    ''' <summary>
    ''' Read-only counterpart of ReadTableXNSystemVarTXT, which never inserts. A missing row, a NULL
    ''' WERTTEXT or an empty WERTTEXT all yield _defaultValue. When several rows match, only the
    ''' first row read is used. Example: a stored "" with default "x" returns "x".
    ''' </summary>
    Public Overrides Function ReadFromXNSystem(_bez As String,
                                               Optional _defaultValue As String = "",
                                               Optional ConnType As DBConnectionType = DBConnectionType.Config) As String

        Dim cmd As New FbCommand
        Dim myReader As FbDataReader = Nothing
        Dim _returnValue As String = _defaultValue

        Try
            cmd.Connection = GetNewFbConnection(ConnType, True, "")
            cmd.CommandText = $"SELECT * from {TableNames.getXNSystemNameByConnType(ConnType)} WHERE bez=@bez"
            cmd.Parameters.AddWithValue("@bez", If(_bez, ""))
            myReader = cmd.ExecuteReader()
            If myReader.Read Then
                If Not IsDBNull(myReader("wertText")) Then
                    _returnValue = myReader("wertText").ToString
                End If
            End If
            ' This maps a stored empty string to the default as well, which
            ' ReadTableXNSystemVarTXT does not do.
            If String.IsNullOrEmpty(_returnValue) Then
                _returnValue = _defaultValue
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, myReader)
        End Try
        Return _returnValue
    End Function

    ''' <summary>
    ''' Writes a text value through DoExecuteNonQuery, using the same update-then-insert order as
    ''' schreibeXNSystemHistory. The INSERT sets only BEZ and WERTTEXT, so WERTNR gets whatever the
    ''' table supplies for an omitted column. A NULL name or value is stored as an empty string.
    ''' Returns the affected row count, or -1 after a logged exception.
    ''' </summary>
    Public Overrides Function updatexnsystem(_name As String,
                                             _value As String,
                                             Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer

        Try

            Dim ab = DoExecuteNonQuery($"UPDATE {TableNames.getXNSystemNameByConnType(ConnType)} SET wertText=@werttext WHERE bez=@bez",
                                            ConnType,
                                            New List(Of DbParameter) From {New FbParameter("@werttext", If(_value, "")), New FbParameter("@bez", If(_name, ""))})

            If ab = 0 Then
                ab = DoExecuteNonQuery($"INSERT INTO {TableNames.getXNSystemNameByConnType(ConnType)} (bez,werttext) VALUES (@bez,@werttext)",
                                       ConnType,
                                       New List(Of DbParameter) From {New FbParameter("@bez", If(_name, "")), New FbParameter("@werttext", If(_value, ""))})
            End If

            Return ab

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Returns 1 minus the number of rows updated. One updated row gives 0, a missing 'version' row
    ''' gives 1 because nothing is inserted, and two rows give -1. -999 marks a logged exception.
    ''' DBVersion is assigned whenever no exception occurs, even when no row was updated.
    ''' </summary>
    Public Overrides Function setDBVersion(_newVersion As String,
                                           Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer

        Dim retVal As Integer = 1
        Try
            retVal -= DoExecuteNonQuery($"UPDATE {TableNames.getXNSystemNameByConnType(ConnType)} SET wertText=@werttext WHERE bez='version'",
                                        ConnType,
                                        New List(Of DbParameter) From {New FbParameter("@werttext", If(_newVersion, ""))})

            ' Dies ist ein HardCheck, ob die Version beim Verbindungsaufbau tatsächlich geprüft wird!
            DBVersion = _newVersion

            LogInfo($"Datenbankversion in dbtype {ConnType} gesetzt: {_newVersion}", True, True)

        Catch ex As Exception
            LogError(ex, True, True)
            Return -999
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Returns the 'version' row as a clsXNSystem. When the row is missing or reading fails, a
    ''' fresh clsXNSystem with no fields set is returned instead of Nothing. Callers must therefore
    ''' inspect its contents.
    ''' </summary>
    Public Overrides Function getDBVersion(Optional ConnType As DBConnectionType = DBConnectionType.Config) As clsXNSystem

        Dim cmd As New FbCommand
        Dim myReader As FbDataReader = Nothing
        Dim dbver As New clsXNSystem
        Try
            cmd.Connection = GetNewFbConnection(ConnType, True, "")
            cmd.CommandText = $"SELECT * from {TableNames.getXNSystemNameByConnType(ConnType)} WHERE bez='version'"

            myReader = cmd.ExecuteReader()
            If myReader.Read Then
                dbver.ID = Convert.ToInt32(myReader("ID"))

                If Not IsDBNull(myReader("BEZ")) Then
                    dbver.BEZ = myReader("BEZ").ToString
                End If

                If Not IsDBNull(myReader("WERTTEXT")) Then
                    dbver.WERTTEXT = myReader("WERTTEXT").ToString
                End If
                If Not IsDBNull(myReader("WERTNR")) Then
                    dbver.WERTNR = Convert.ToInt64(myReader("WERTNR"))
                End If

            End If
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, myReader)
        End Try
        Return dbver
    End Function


#End Region ' XNSystem

End Class

#Region "Services"
''' <summary>
''' Extends IDBConnectionService with the connection method the class above calls before every
''' statement. Each of those calls passes True and an empty message.
''' </summary>
Public Interface IFirebirdConnectionService
    Inherits IDBConnectionService

    Function GetNewFbConnection(ConnType As DBConnectionType, Optional GenerateLogOnException As Boolean = True, Optional ByRef ExMessage As String = "") As FbConnection

End Interface

''' <summary>
''' Adds no members to IDBQueryService. It only gives the Firebird query service a type of its own.
''' </summary>
Public Interface IFirebirdQueryService
    Inherits IDBQueryService
End Interface

Public Interface IFirebirdTableService
    Inherits IDBTableService

    ''' <summary>
    ''' The first overload receives an IDbCommand from the caller, and the second takes none. Both
    ''' return an Integer and default to the Config connection.
    ''' </summary>
    Function CreateTableWithAutoIncrement(cmd As IDbCommand,
                                          tableName As String,
                                          data As String,
                                          autoIncrementColumn As String,
                                          Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer

    Function CreateTableWithAutoIncrement(tableName As String,
                                                 data As String,
                                                 autoIncrementColumn As String,
                                                 Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer

    ''' <summary>
    ''' Unlike the other members here, this one requires the connection type and offers no default.
    ''' </summary>
    Function TableExists(tableName As String, conntype As DBConnectionType) As Boolean

End Interface

#End Region
