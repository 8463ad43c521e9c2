' Adapts the shared query service to SQLite by supplying SqliteParameter and SqliteCommand
' instances. The connection service is passed through to the base class.
Imports System.Data.Common
Imports Microsoft.Data.Sqlite
Imports SIMON

Public Class SqliteQueryService
    Inherits DBQueryService
    Implements ISqliteQueryService

    Public Sub New(connectionService As ISqliteConnectionService)
        MyBase.New(connectionService)

    End Sub

    Overrides Function GetDBParameter(name As String, value As Object) As DbParameter
        Return New SqliteParameter(name, value)
    End Function

    Overrides Function GetDBCommand() As IDbCommand
        Return New SqliteCommand()
    End Function

End Class
