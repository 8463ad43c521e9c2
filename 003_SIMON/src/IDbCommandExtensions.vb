' Treats a missing command or a missing connection as unusable; otherwise the result of the
' connection's IsUsable is returned.
Imports System.Runtime.CompilerServices
Imports System.Data

Public Module IDbCommandExtensions
    <Extension>
    Public Function ConnectionIsUsable(command As IDbCommand) As Boolean
        If command Is Nothing Then
            Return False
        End If

        Dim connection As IDbConnection = command.Connection

        If connection Is Nothing Then
            Return False
        End If

        Return connection.IsUsable
    End Function
End Module
