' Contract for testing database connections, either generically by enumDBType or directly for
' Firebird or SQL Server; each returns a OneOf holding a Success with the tested parameters, an
' Error, or an Exception.
Imports OneOf
Imports OneOf.Types

Public Interface IDBConnectionTest

    ''' <summary>
    ''' The port defaults to Nothing here, whereas the specific tests preset one.
    ''' </summary>
    Function TestDBConnection(dbType As enumDBType, dbServer As String,
                              databaseLocationOrAlias As String, user As String, password As String,
                              Optional dbServerPort As Integer? = Nothing) As _
                        OneOf(Of Success(Of DBConnectionTestParameter), [Error], Exception)

    ''' <summary>
    ''' Defaults to 3050, the standard Firebird port.
    ''' </summary>
    Function TestFirebirdConnection(dbServer As String,
                                    databaseLocationOrAlias As String, user As String, password As String,
                                    Optional dbServerPort As Integer? = 3050) As _
                        OneOf(Of Success(Of DBConnectionTestParameter), [Error], Exception)

    ''' <summary>
    ''' Defaults to 1433, the usual SQL Server port.
    ''' </summary>
    Function TestSQLServerConnection(dbServer As String,
                                     databaseLocationOrAlias As String, user As String, password As String,
                                     Optional dbServerPort As Integer? = 1433) As _
                        OneOf(Of Success(Of DBConnectionTestParameter), [Error], Exception)

End Interface
