' Declares a connection-service contract that extends IDBConnectionService with a way to get a new
' Microsoft.Data.Sqlite connection for a given connection type.
Imports Microsoft.Data.Sqlite
Imports SIMON
Imports SiMon_Classes

Public Interface ISqliteConnectionService
    Inherits IDBConnectionService
    Overloads Function GetNewSqliteConnection(ConnType As DBConnectionType,
                                              Optional GenerateLogOnException As Boolean = True,
                                              Optional ByRef ExMessage As String = "") As Microsoft.Data.Sqlite.SqliteConnection
End Interface
