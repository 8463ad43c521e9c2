' Extends IDBTableCreator with schema maintenance: adding, dropping and listing columns, and
' creating, dropping and truncating tables. Column and table definitions are passed as strings
' (columnProperties, data). The CreateTable and DropTable overloads that take an IDbCommand let a
' caller reuse a command it already holds.
Imports SiMon_Classes
Imports System.Data

Public Interface IDBTableService
    Inherits IDBTableCreator

    Function AddColumn(tablename As String, columnname As String, columnProperties As String,
                       Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
    Function CreateTable(cmd As IDbCommand, tableName As String, data As String, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
    Function CreateTable(tableName As String, data As String, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer

    Function DoesColumnForTableExist(tableName As String, columnName As String, connectionType As DBConnectionType) As Boolean

    Function DropColumn(tablename As String, columnname As String, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
    Function DropTable(cmd As IDbCommand, tableName As String, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
    Function DropTable(tableName As String, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer

    Function GetColumnNamesForTable(tableName As String, connectionType As DBConnectionType) As List(Of String)

    ''' <summary>
    ''' TruncateTable and TruncateAllTables report their result as Boolean, unlike the Integer
    ''' results of the other schema methods here.
    ''' </summary>
    Function TruncateTable(tableName As String, connectionType As DBConnectionType) As Boolean
    Function TruncateAllTables(connectionType As DBConnectionType) As Boolean

End Interface
