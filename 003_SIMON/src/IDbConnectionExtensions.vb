' Counts a connection as usable unless it is Nothing, Broken or Closed, so Open, Connecting,
' Executing and Fetching all count as usable.
Imports System.Runtime.CompilerServices
Imports System.Data

Public Module IDbConnectionExtensions
    <Extension>
    Public Function IsUsable(connection As IDbConnection) As Boolean
        If connection Is Nothing Then
            Return False
        End If

        If connection.State = ConnectionState.Broken Then
            Return False
        ElseIf connection.State = ConnectionState.Closed Then
            Return False
        End If

        Return True
    End Function
End Module
