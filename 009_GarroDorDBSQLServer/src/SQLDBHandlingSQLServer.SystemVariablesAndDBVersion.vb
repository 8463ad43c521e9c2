' Reads and writes named text settings in a system table whose name is chosen by connection type,
' where each row is keyed by bez and holds its text in wertText, and also reads and sets the row
' named 'version'. ReadTableXNSystemVarTXT reads a setting and inserts the default when it is
' missing, ReadFromXNSystem only reads, and updatexnsystem updates and falls back to an insert.
' Each method opens its own connection and releases connection, command and reader in Finally.
' Exceptions are logged and not rethrown, so callers receive the default or a sentinel instead.
Option Explicit On
Option Strict On

Imports System.Data.Common
Imports SiMon_Classes
Imports SIMON

Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Returns wertText for the given bez and creates the row (wertnr 0, wertText = default) when
    ''' the select finds none, so a later read sees the default stored.
    ''' </summary>
    Public Overrides Function ReadTableXNSystemVarTXT(_bez As String, Optional _defaultValue As String = "", Optional ConnType As DBConnectionType = DBConnectionType.Config) As String
        Dim MyCommand As New SqlClient.SqlCommand
        Dim MyReader As SqlClient.SqlDataReader = Nothing
        ReadTableXNSystemVarTXT = ""
        ' Starting from the default means a DBNull wertText or an exception returns the default;
        ' the empty assignment above is always overwritten.
        ReadTableXNSystemVarTXT = _defaultValue

        Try

            MyCommand.Connection = GetNewSqlConnection(ConnType, True, "")

            MyCommand.CommandText = String.Format("SELECT * from {0} WHERE bez=@bez", TableNames.getXNSystemNameByConnType(ConnType))
            MyCommand.Parameters.AddWithValue("@bez", If(_bez, ""))
            MyReader = MyCommand.ExecuteReader()

            If Not MyReader.HasRows() Then
                ' The reader is released before the command is reused, because an open data reader
                ' keeps the connection busy and the insert would fail.
                ReleaseSQLObject(MyReader)
                'Datensatz neu anlegen
                MyCommand.CommandText = String.Format("INSERT INTO {0} (bez,wertnr,wertText) VALUES (@bez,0,@wertText)", TableNames.getXNSystemNameByConnType(ConnType))
                ' The @bez parameter added for the select stays on the command and is reused by
                ' the insert, so only @wertText is added here.
                MyCommand.Parameters.AddWithValue("@wertText", If(_defaultValue, ""))
                MyCommand.ExecuteNonQuery()
                ReadTableXNSystemVarTXT = _defaultValue
            Else
                If MyReader.Read Then
                    If Not PortingFromFramework.IsDBNull(MyReader("wertText")) Then
                        ReadTableXNSystemVarTXT = MyReader("wertText").ToString
                    End If
                Else
                    ' Reached only if HasRows reported rows but Read returned none; this repeats
                    ' the insert path so the result still matches the row created.
                    ReleaseSQLObject(MyReader)
                    MyCommand.CommandText = String.Format("INSERT INTO {0} (bez,wertnr,wertText) VALUES (@bez,0,@wertText)", TableNames.getXNSystemNameByConnType(ConnType))
                    MyCommand.Parameters.AddWithValue("@wertText", If(_defaultValue, ""))
                    MyCommand.ExecuteNonQuery()
                    ReadTableXNSystemVarTXT = _defaultValue
                End If
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(MyCommand.Connection, MyCommand, MyReader)
        End Try
    End Function


    ''' <summary>
    ''' Read-only counterpart that never inserts. It also replaces an empty stored wertText with the
    ''' default, e.g. stored "" and default "x" returns "x", whereas ReadTableXNSystemVarTXT would
    ''' return "".
    ''' </summary>
    Public Overrides Function ReadFromXNSystem(_bez As String, Optional _defaultValue As String = "", Optional ConnType As DBConnectionType = DBConnectionType.Config) As String
        Dim MyCommand As New SqlClient.SqlCommand
        Dim MyReader As SqlClient.SqlDataReader = Nothing

        ReadFromXNSystem = _defaultValue

        Try
            MyCommand.Connection = GetNewSqlConnection(ConnType, True, "")
            MyCommand.CommandText = String.Format("SELECT * from {0} WHERE bez=@bez", TableNames.getXNSystemNameByConnType(ConnType))
            MyCommand.Parameters.AddWithValue("@bez", If(_bez, ""))
            MyReader = MyCommand.ExecuteReader()

            ' Lese genau EINMAL
            If MyReader.Read AndAlso Not PortingFromFramework.IsDBNull(MyReader("wertText")) Then
                ReadFromXNSystem = MyReader("wertText").ToString
            End If

            ' Falls Reader keine Daten hat oder wertText leer ist
            If String.IsNullOrEmpty(ReadFromXNSystem) Then
                ReadFromXNSystem = _defaultValue
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(MyCommand.Connection, MyCommand, MyReader)
        End Try
    End Function

    ''' <summary>
    ''' Upsert: returns the update's row count, or the insert's count when no row matched (new name
    ''' gives 0 then 1, returning 1), and -1 after a logged exception. The insert omits wertnr,
    ''' leaving it to the table's column default.
    ''' </summary>
    Public Overrides Function updatexnsystem(_name As String, _value As String, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Try

            Dim rowsAffected As Integer = DoExecuteNonQuery(String.Format("UPDATE {0} SET wertText=@wertText WHERE bez=@bez", TableNames.getXNSystemNameByConnType(ConnType)), ConnType,
                New List(Of DbParameter) From {New SqlClient.SqlParameter("@wertText", If(_value, "")), New SqlClient.SqlParameter("@bez", If(_name, ""))})

            If rowsAffected = 0 Then
                rowsAffected = DoExecuteNonQuery(
                    String.Format("INSERT INTO {0} (bez,werttext) VALUES (@bez,@wertText)", TableNames.getXNSystemNameByConnType(ConnType)), ConnType,
                    New List(Of DbParameter) From {New SqlClient.SqlParameter("@bez", If(_name, "")), New SqlClient.SqlParameter("@wertText", If(_value, ""))})
            End If

            Return rowsAffected
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        End Try
        Return -1
    End Function

    Public Overrides Function setDBVersion(_newVersion As String, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Dim rowsAffected As Integer = 1
        Try
            ' The counter starts at 1 and subtracts the updated row count, so 0 means exactly one
            ' version row changed, 1 means no version row exists (none is created here) and a
            ' negative value means several rows matched.
            rowsAffected -= DoExecuteNonQuery(
                String.Format("UPDATE {0} SET wertText=@wertText WHERE bez='version'", TableNames.getXNSystemNameByConnType(ConnType)), ConnType,
                New List(Of DbParameter) From {New SqlClient.SqlParameter("@wertText", If(_newVersion, ""))})

            ' The cached version on the base class is set whenever the update runs without error,
            ' even if it touched no row.
            MyBase.DBVersion = _newVersion
            modLogWrapperDB.LogInfo($"Datenbankversion in dbtype {ConnType} gesetzt: {_newVersion}", True, True)

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            ' -999 separates a failure from the 1/0/negative row-count results above.
            Return -999
        End Try

        Return rowsAffected
    End Function


    ''' <summary>
    ''' Returns a new clsXNSystem filled from the first 'version' row, or left unfilled when no row
    ''' exists or an error is logged.
    ''' </summary>
    Public Overrides Function getDBVersion(Optional ConnType As DBConnectionType = DBConnectionType.Config) As clsXNSystem
        Dim MyCommand As New SqlClient.SqlCommand
        Dim myReader As SqlClient.SqlDataReader = Nothing
        getDBVersion = New clsXNSystem

        Try
            MyCommand.Connection = GetNewSqlConnection(ConnType, True, "")
            MyCommand.CommandText = String.Format("SELECT * from {0} WHERE bez='version'", TableNames.getXNSystemNameByConnType(ConnType))
            myReader = MyCommand.ExecuteReader()

            If myReader.Read Then
                ' ID is converted without a DBNull check, unlike the other columns; a null ID
                ' throws, is logged, and the object is returned without the other fields set.
                getDBVersion.ID = Convert.ToInt32(myReader("ID"))
                If Not PortingFromFramework.IsDBNull(myReader("BEZ")) Then getDBVersion.BEZ = myReader("BEZ").ToString
                If Not PortingFromFramework.IsDBNull(myReader("WERTTEXT")) Then getDBVersion.WERTTEXT = myReader("WERTTEXT").ToString
                If Not PortingFromFramework.IsDBNull(myReader("WERTNR")) Then getDBVersion.WERTNR = Convert.ToInt64(myReader("WERTNR"))
            End If
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(MyCommand.Connection, MyCommand, myReader)
        End Try
    End Function

End Class
