' Runs SQL statements as an abstract base: subclasses supply the provider's command and parameter
' objects, and everything else builds on those two factories and the injected connection service.
' Statement overloads build a command through GetDBCommand(statement, connectionType,
' sqlParameters), which attaches a new connection and the parameters; they run it and release it
' through the connection service in a Finally block. Command overloads run the caller's command
' and replace its connection only when ConnectionIsUsable fails. Exceptions are logged and turned
' into return values, not rethrown.
Imports System.Data.Common
Imports System.Diagnostics.CodeAnalysis
Imports SiMon_Classes

Public MustInherit Class DBQueryService
    Implements IDBQueryService

    ''' <summary>
    ''' Supplies every connection attached here and receives every command this class releases.
    ''' </summary>
    Protected ReadOnly _ConnectionService As IDBConnectionService

    Protected Sub New(connectionService As IDBConnectionService)
        _ConnectionService = connectionService
    End Sub

    ''' <summary>
    ''' Each builder overload starts from this command and sets text, connection and parameters
    ''' itself.
    ''' </summary>
    Public MustOverride Overloads Function GetDBCommand() As IDbCommand Implements IDBQueryService.GetDBCommand

    ''' <summary>
    ''' Called only by AddCommandParameter(command, name, value).
    ''' </summary>
    Public MustOverride Function GetDBParameter(name As String, value As Object) As DbParameter Implements IDBQueryService.GetDBParameter

    ''' <summary>
    ''' The statement overload already logs failures and returns -999, and that count is discarded
    ''' here.
    ''' </summary>
    Public Overridable Sub DeleteAllFromTable(tablename As String, Optional connectionType As DBConnectionType = DBConnectionType.Config) Implements IDBQueryService.DeleteAllFromTable
        Try
            DoExecuteNonQuery($"DELETE FROM {tablename}", connectionType)
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' The command stays with the caller and is never released here. A Nothing command is replaced
    ''' by a fresh one from the factory. Failures return 0, the same value as a statement that
    ''' touched no rows, whereas the statement overload returns -999.
    ''' </summary>
    Public Function DoExecuteNonQuery(command As IDbCommand, Optional connectionType As DBConnectionType = DBConnectionType.Config) As Integer Implements IDBQueryService.DoExecuteNonQuery
        Try
            If command Is Nothing Then command = GetDBCommand()

            If Not command.ConnectionIsUsable Then
                command.Connection = _ConnectionService.GetNewConnection(connectionType, True, "")
            End If

            Return command.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)

            Return 0

        End Try
    End Function

    ''' <summary>
    ''' Builds, runs and releases its own command, so the caller never sees it. The Finally block
    ''' runs even when building throws; command is then still Nothing when it is passed to
    ''' ReleaseDbObject.
    ''' </summary>
    Public Function DoExecuteNonQuery(statement As String, Optional connectionType As DBConnectionType = DBConnectionType.Config, Optional sqlParameters As List(Of DbParameter) = Nothing) As Integer Implements IDBQueryService.DoExecuteNonQuery
        Dim command As IDbCommand = Nothing
        Try
            command = GetDBCommand(statement, connectionType, sqlParameters)

            Return command.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)

            Return -999

        Finally
            _ConnectionService.ReleaseDbObject(command)

        End Try

    End Function

    ''' <summary>
    ''' No connection is created here, so the command must already carry a usable one. A call that
    ''' passes only a command binds to this overload, because Visual Basic prefers the candidate
    ''' that needs no optional defaults. Nothing is returned both for missing input and after a
    ''' logged failure.
    ''' </summary>
    Public Function DoExecuteReader(command As IDbCommand) As IDataReader Implements IDBQueryService.DoExecuteReader
        Try
            If command Is Nothing Then Return Nothing
            If command.Connection Is Nothing Then Return Nothing

            Return command.ExecuteReader()

        Catch ex As Exception
            LogError(ex, True, False)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' This overload repairs an unusable connection, but it never releases the command, so a
    ''' connection created here stays on the caller's command.
    ''' </summary>
    Public Function DoExecuteReader(command As IDbCommand, Optional connectionType As DBConnectionType = DBConnectionType.Config) As IDataReader Implements IDBQueryService.DoExecuteReader
        Try

            If command Is Nothing Then Return Nothing

            If Not command.ConnectionIsUsable Then
                command.Connection = _ConnectionService.GetNewConnection(connectionType, True, "")
            End If

            Return command.ExecuteReader()

        Catch ex As Exception
            LogError(ex, True, False)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' The statement is used only when no command is given. A supplied command keeps its own
    ''' CommandText. A command made here cannot be reached by the caller, so closing the reader
    ''' closes its connection, and a failure releases it here.
    ''' </summary>
    Public Function DoExecuteReader(statement As String, command As IDbCommand, Optional connectionType As DBConnectionType = DBConnectionType.Config) As IDataReader Implements IDBQueryService.DoExecuteReader
        Dim ownCommand As Boolean = command Is Nothing
        Try
            If command Is Nothing Then
                command = GetDBCommand()
                command.CommandText = statement
            End If

            If Not command.ConnectionIsUsable Then
                command.Connection = _ConnectionService.GetNewConnection(connectionType, True, "")
            End If

            ' With a supplied command, CommandBehavior.Default leaves its connection open after
            ' the reader closes, even a connection attached just above.
            Return command.ExecuteReader(If(ownCommand, CommandBehavior.CloseConnection, CommandBehavior.Default))

        Catch ex As Exception
            LogError(ex, True, False)
            If ownCommand Then _ConnectionService.ReleaseDbObject(command)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Integer.MinValue marks any failure. Example: a Long scalar of 5 converts to 5. A DBNull
    ''' scalar makes Convert.ChangeType throw, which is logged and yields Integer.MinValue.
    ''' </summary>
    Public Function DoExecuteScalar(command As IDbCommand, Optional connectionType As DBConnectionType = DBConnectionType.Config) As Integer Implements IDBQueryService.DoExecuteScalar
        Dim result As Integer = 0

        If Not TryExecuteScalar(Of Integer)(command, connectionType, result) Then
            Return Integer.MinValue
        Else
            Return result
        End If

    End Function

    Public Function DoExecuteScalar(statement As String, Optional connectionType As DBConnectionType = DBConnectionType.Config, Optional sqlParameters As List(Of DbParameter) = Nothing) As Integer Implements IDBQueryService.DoExecuteScalar
        Dim result As Integer = 0

        If Not TryExecuteScalar(Of Integer)(statement, connectionType, sqlParameters, result) Then
            Return Integer.MinValue
        Else
            Return result
        End If

    End Function

    ''' <summary>
    ''' The caller's command is released in Finally on every path past the Nothing check, so the
    ''' caller must not reuse it. Convert.ChangeType turns provider types such as Long or Decimal
    ''' into TResult. A value it cannot convert throws, which is logged and gives False.
    ''' </summary>
    Public Function TryExecuteScalar(Of TResult)(
        command As IDbCommand,
        connectionType As DBConnectionType,
        <NotNullWhen(True)> ByRef result As TResult) As Boolean Implements IDBQueryService.TryExecuteScalar

        result = Nothing

        If command Is Nothing Then Return False

        Try
            If Not command.ConnectionIsUsable Then
                command.Connection = _ConnectionService.GetNewConnection(connectionType, True, "")
            End If

            Dim res As Object = command.ExecuteScalar
            result = CType(Convert.ChangeType(res, GetType(TResult)), TResult)

        Catch ex As Exception
            LogError(ex, True, False)

            Return False

        Finally
            _ConnectionService.ReleaseDbObject(command)

        End Try

        ' For a reference TResult such as String, a Nothing scalar converts to Nothing and gives
        ' False. For a value type such as Integer the result is never Nothing, so every conversion
        ' that succeeds, 0 included, gives True.
        Return result IsNot Nothing

    End Function

    Public Function TryExecuteScalar(Of TResult)(
        statement As String,
        connectionType As DBConnectionType,
        <NotNullWhen(True)> ByRef result As TResult) As Boolean Implements IDBQueryService.TryExecuteScalar

        Return TryExecuteScalar(Of TResult)(statement, connectionType, New List(Of DbParameter), result)

    End Function

    ''' <summary>
    ''' Follows the command overload above, except that it builds its own command with a new
    ''' connection and the given parameters.
    ''' </summary>
    Public Function TryExecuteScalar(Of TResult)(
        statement As String,
        connectionType As DBConnectionType,
        sqlParameters As List(Of DbParameter),
        <NotNullWhen(True)> ByRef result As TResult) As Boolean Implements IDBQueryService.TryExecuteScalar

        result = Nothing

        Dim command As IDbCommand = Nothing

        Try

            command = GetDBCommand(statement, connectionType, sqlParameters)

            Dim res As Object = command.ExecuteScalar()

            result = CType(Convert.ChangeType(res, GetType(TResult)), TResult)

        Catch ex As Exception
            LogError(ex, True, False)
            Return False

        Finally
            _ConnectionService.ReleaseDbObject(command)

        End Try

        Return result IsNot Nothing

    End Function

    ''' <summary>
    ''' Used by the statement forms of DoExecuteNonQuery and TryExecuteScalar. A blank or Nothing
    ''' statement leaves CommandText as the factory returned it.
    ''' </summary>
    Public Overloads Function GetDBCommand(statement As String, Optional connectionType As DBConnectionType = DBConnectionType.Config, Optional sqlParameters As List(Of DbParameter) = Nothing) As IDbCommand Implements IDBQueryService.GetDBCommand

        Dim command As IDbCommand = GetDBCommand(connectionType, sqlParameters)

        If Not String.IsNullOrWhiteSpace(statement) Then command.CommandText = statement

        Return command

    End Function

#Region "Parameters or connection"

    Public Overloads Function GetDBCommand(connectionType As DBConnectionType) As IDbCommand Implements IDBQueryService.GetDBCommand

        Dim command As IDbCommand = GetDBCommand()

        AddNewConnection(command, connectionType)

        Return command

    End Function

    ''' <summary>
    ''' The connection is left unset here. The command-based runners attach one only when
    ''' ConnectionIsUsable fails, and the single-argument DoExecuteReader returns Nothing for such a
    ''' command.
    ''' </summary>
    Public Overloads Function GetDBCommand(sqlParameters As List(Of DbParameter)) As IDbCommand Implements IDBQueryService.GetDBCommand

        Dim command As IDbCommand = GetDBCommand()

        AddCommandParameters(command, sqlParameters)

        Return command

    End Function

    Public Overloads Function GetDBCommand(connectionType As DBConnectionType, sqlParameters As List(Of DbParameter)) As IDbCommand Implements IDBQueryService.GetDBCommand

        Dim command As IDbCommand = GetDBCommand()

        AddNewConnection(command, connectionType)

        AddCommandParameters(command, sqlParameters)

        Return command

    End Function

    Private Sub AddNewConnection(command As IDbCommand, connectionType As DBConnectionType)
        If command Is Nothing Then Return

        command.Connection = _ConnectionService.GetNewConnection(connectionType, True, "")
    End Sub

    ''' <summary>
    ''' A Nothing list adds nothing. AddCommandParameter skips Nothing entries, so the rest are
    ''' still added in list order.
    ''' </summary>
    Public Overridable Sub AddCommandParameters(command As IDbCommand, sqlParameters As List(Of DbParameter)) Implements IDBQueryService.AddCommandParameters
        If command Is Nothing Then Exit Sub
        If sqlParameters Is Nothing Then Exit Sub
        For Each para In sqlParameters
            AddCommandParameter(command, para)
        Next
    End Sub

    Public Overridable Sub AddCommandParameters(command As IDbCommand, ParamArray sqlParameters As DbParameter()) Implements IDBQueryService.AddCommandParameters
        If command Is Nothing Then Exit Sub
        If sqlParameters Is Nothing Then Exit Sub
        For Each para In sqlParameters
            AddCommandParameter(command, para)
        Next
    End Sub

    Public Overridable Sub AddCommandParameter(command As IDbCommand, sqlParameter As DbParameter) Implements IDBQueryService.AddCommandParameter
        If command Is Nothing Then Exit Sub
        If sqlParameter Is Nothing Then Exit Sub
        'add parameter to SqlCOmmand
        command.Parameters.Add(sqlParameter)
    End Sub

    ''' <summary>
    ''' The derived GetDBParameter result is added with no Nothing check, unlike the overload above.
    ''' </summary>
    Public Overridable Sub AddCommandParameter(command As IDbCommand, name As String, value As Object) Implements IDBQueryService.AddCommandParameter
        If command Is Nothing Then Exit Sub

        Dim param As DbParameter = GetDBParameter(name, value)

        command.Parameters.Add(param)

    End Sub

#End Region

End Class
