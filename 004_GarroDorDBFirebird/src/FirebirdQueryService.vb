' Binds the shared query service to Firebird. The base class calls these factories to get
' FbParameter and FbCommand objects and takes its connections from the injected connection
' service.
Imports System.Data.Common
Imports FirebirdSql.Data.FirebirdClient

Public Class FirebirdQueryService
    Inherits SIMON.DBQueryService
    Implements IFirebirdQueryService

    Public Sub New(connectionService As IFirebirdConnectionService)
        MyBase.New(connectionService)
    End Sub

    Public Overrides Function GetDBParameter(name As String, value As Object) As DbParameter
        Return New FbParameter(name, value)
    End Function

    Public Overrides Function GetDBCommand() As IDbCommand
        Return New FbCommand
    End Function
End Class
