' Leaves the creation of connections and connection strings to subclasses and supplies shared
' cleanup for ADO.NET objects. ReleaseDbObjects releases the connection, then the command, then
' the reader, in that order. Each release ignores Nothing, so callers can pass whatever objects
' they have.
Imports SiMon_Classes
Public MustInherit Class DBConnectionService
    Implements IDBConnectionService
    Public MustOverride Function GetNewConnection(ConnType As DBConnectionType, Optional GenerateLogOnException As Boolean = True, Optional ByRef ExMessage As String = "") As IDbConnection Implements IDBConnectionService.GetNewConnection
    Public MustOverride Function GetNewConnectionString(ConnType As DBConnectionType) As String Implements IDBConnectionService.GetNewConnectionString

    Public Sub ReleaseDbObjects(connection As IDbConnection, Optional command As IDbCommand = Nothing, Optional reader As IDataReader = Nothing) Implements IDBConnectionService.ReleaseDbObjects
        ReleaseDbObject(connection)
        ReleaseDbObject(command)
        ReleaseDbObject(reader)
    End Sub

    ''' <summary>
    ''' Closes and disposes the command's own connection before disposing the command, so releasing
    ''' the command also releases the connection it was bound to.
    ''' </summary>
    Public Sub ReleaseDbObject(command As IDbCommand) Implements IDBConnectionService.ReleaseDbObject
        If command Is Nothing Then Return
        Dim connectionToRelease As IDbConnection = command.Connection
        If connectionToRelease IsNot Nothing Then
            ReleaseDbObject(connectionToRelease)
        End If
        command.Dispose()
    End Sub

    ''' <summary>
    ''' Closes and then disposes the connection; Nothing is ignored.
    ''' </summary>
    Public Sub ReleaseDbObject(connection As IDbConnection) Implements IDBConnectionService.ReleaseDbObject
        If connection Is Nothing Then Return
        If connection Is Nothing Then
        Else
            connection.Close()
        End If
        If connection IsNot Nothing Then connection.Dispose()
    End Sub

    ''' <summary>
    ''' Closes and then disposes the reader; Nothing is ignored.
    ''' </summary>
    Public Sub ReleaseDbObject(reader As IDataReader) Implements IDBConnectionService.ReleaseDbObject
        If reader Is Nothing Then Return
        If reader Is Nothing Then
        Else
            reader.Close()
        End If
        If reader IsNot Nothing Then reader.Dispose()
    End Sub
End Class
