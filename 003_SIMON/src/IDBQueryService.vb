' Declares a query helper built on IDbCommand and DbParameter. A caller builds a command with
' GetDBCommand, attaches values with AddCommandParameter or AddCommandParameters, then runs it
' through a DoExecute or TryExecuteScalar method. Most command and execute overloads take a
' DBConnectionType that defaults to Config to pick the target database; the parameterless
' GetDBCommand and the single-argument DoExecuteReader do not. The overloads that take statement
' text accept an optional parameter list, so a caller can run SQL without building the command
' first.
Imports System.Data.Common
Imports System.Diagnostics.CodeAnalysis
Imports SiMon_Classes

Public Interface IDBQueryService

    Sub AddCommandParameters(command As IDbCommand, sqlParameters As List(Of DbParameter))
    ''' <summary>
    ''' Because of ParamArray, the caller may also pass no parameters at all, which gives an empty
    ''' array.
    ''' </summary>
    Sub AddCommandParameters(command As IDbCommand, ParamArray sqlParameters() As DbParameter) ' ParamArray, das ermöglicht, dass du die Methode auf zwei Arten aufrufen kannst:
    Sub AddCommandParameter(command As IDbCommand, sqlParameter As DbParameter)
    Sub AddCommandParameter(command As IDbCommand, name As String, value As Object)

    Sub DeleteAllFromTable(tablename As String, Optional connectionType As DBConnectionType = DBConnectionType.Config)
    Function DoExecuteNonQuery(command As IDbCommand, Optional connectionType As DBConnectionType = DBConnectionType.Config) As Integer
    Function DoExecuteNonQuery(statement As String, Optional connectionType As DBConnectionType = DBConnectionType.Config, Optional sqlParameters As List(Of DbParameter) = Nothing) As Integer
    Function DoExecuteReader(command As IDbCommand) As IDataReader
    Function DoExecuteReader(command As IDbCommand, Optional connectionType As DBConnectionType = DBConnectionType.Config) As IDataReader
    Function DoExecuteReader(statement As String, command As IDbCommand, Optional connectionType As DBConnectionType = DBConnectionType.Config) As IDataReader
    ''' <summary>
    ''' DoExecuteScalar returns Integer; TryExecuteScalar(Of TResult) is the generic form for other
    ''' result types.
    ''' </summary>
    Function DoExecuteScalar(command As IDbCommand, Optional connectionType As DBConnectionType = DBConnectionType.Config) As Integer
    Function DoExecuteScalar(statement As String, Optional connectionType As DBConnectionType = DBConnectionType.Config, Optional sqlParameters As List(Of DbParameter) = Nothing) As Integer
    ''' <summary>
    ''' NotNullWhen(True) tells nullability analysis that result is non-null whenever the function
    ''' returns True; on False, the caller should not rely on result.
    ''' </summary>
    Function TryExecuteScalar(Of TResult)(command As IDbCommand, connectionType As DBConnectionType, <NotNullWhen(True)> ByRef result As TResult) As Boolean
    Function TryExecuteScalar(Of TResult)(statement As String, connectionType As DBConnectionType, <NotNullWhen(True)> ByRef result As TResult) As Boolean
    Function TryExecuteScalar(Of TResult)(statement As String, connectionType As DBConnectionType, sqlParameters As List(Of DbParameter), <NotNullWhen(True)> ByRef result As TResult) As Boolean

    Function GetDBParameter(name As String, value As Object) As DbParameter

    Function GetDBCommand() As IDbCommand
    Function GetDBCommand(statement As String, Optional connectionType As DBConnectionType = DBConnectionType.Config, Optional sqlParameters As List(Of DbParameter) = Nothing) As IDbCommand
    Function GetDBCommand(sqlParameters As List(Of DbParameter)) As IDbCommand
    Function GetDBCommand(connectionType As DBConnectionType) As IDbCommand
    Function GetDBCommand(connectionType As DBConnectionType, sqlParameters As List(Of DbParameter)) As IDbCommand
End Interface
