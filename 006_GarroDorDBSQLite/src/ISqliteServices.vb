Imports SIMON

''' <summary>
''' SQLite forms of the query and table services; SqliteQueryService and SqliteTableService fill them in.
''' </summary>
Public Interface ISqliteQueryService
    Inherits IDBQueryService
End Interface

Public Interface ISqliteTableService
    Inherits IDBTableService
End Interface
