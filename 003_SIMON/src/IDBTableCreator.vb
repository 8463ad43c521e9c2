' Declares table creation for the config and history databases, a table existence check and column
' renaming, each aimed at the database chosen by DBConnectionType.
Imports SiMon_Classes

Public Interface IDBTableCreator
    Sub CreateAllTables()
    Sub CreateAllTablesInConfigDatabase()
    Sub CreateAllTablesInHistoryDatabase()
    Function DoesTableExist(tableName As String, conntype As DBConnectionType) As Integer

    Function RenameColumn(tableName As String, oldColumnName As String, newColumnName As String,
                          columnSettings As String, connectionType As DBConnectionType) As Integer

End Interface
