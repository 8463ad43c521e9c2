Imports System.Data

''' <summary>
''' Defines a service for creating and managing connections to a database.
''' </summary>
''' <remarks>Implementations of this interface should ensure that connections are properly disposed and
''' connection strings are retrieved securely. This service abstracts the underlying database connection mechanisms
''' and provides options for error logging.</remarks>
Public Interface IDBConnectionService

    ''' <summary>
    ''' Creates a new connection to the database based on the specified connection type, with optional error logging
    ''' and error message retrieval.
    ''' </summary>
    ''' <param name="ConnType">Specifies the type of database connection to create. This parameter determines the configuration or the database
    ''' to which the connection will be made.</param>
    ''' <param name="GenerateLogOnException">Indicates whether an error log should be generated if an exception occurs during connection creation. If
    ''' True, any exceptions will be logged; otherwise, they will not be logged.</param>
    ''' <param name="ExMessage">Specifies a reference to a string variable that will receive the error message if an exception occurs during
    ''' connection creation. An empty string indicates no error.</param>
    ''' <returns>A new instance of IDbConnection representing the database connection specified by <paramref name="ConnType"/>.</returns>
    Function GetNewConnection(ConnType As SiMon_Classes.DBConnectionType,
                              Optional GenerateLogOnException As Boolean = True,
                              Optional ByRef ExMessage As String = "") As IDbConnection


    ''' <summary>
    ''' Retrieves the connection string for a new database connection based on the specified connection type.
    ''' </summary>
    ''' <remarks>The returned connection string is intended for use with the database connection factory to
    ''' establish a connection to the appropriate database. Ensure that the connection type provided corresponds to a
    ''' valid configuration to avoid runtime errors.</remarks>
    ''' <param name="ConnType">The type of database connection for which to retrieve the connection string. This parameter determines which
    ''' configuration or database to connect to.</param>
    ''' <returns>A string containing the connection string for the specified database connection type. The returned value is non-null
    ''' when the connection type is valid and corresponds to a configured database.</returns>
    Function GetNewConnectionString(ConnType As SiMon_Classes.DBConnectionType) As String

    ''' <summary>
    ''' Releases the specified database connection, command, and reader objects, ensuring proper disposal and resource
    ''' cleanup.
    ''' </summary>
    ''' <remarks>Call this method to safely release database resources and avoid memory leaks or connection
    ''' exhaustion. All parameters are processed independently; providing Nothing for any parameter is safe and will not
    ''' cause an error.</remarks>
    ''' <param name="connection">The database connection to release and dispose.</param>
    ''' <param name="command">The database command to release and dispose.</param>
    ''' <param name="reader">The database data reader to release and dispose.</param>
    Sub ReleaseDbObjects(connection As IDbConnection, Optional command As IDbCommand = Nothing, Optional reader As IDataReader = Nothing)
    ''' <summary>
    ''' Releases the specified database command object, freeing any resources associated with it.
    ''' </summary>
    ''' <param name="command">The database command to release and dispose.</param>
    Sub ReleaseDbObject(command As IDbCommand)
    ''' <summary>
    ''' Releases the specified database connection object, freeing any resources associated with it.
    ''' </summary>
    ''' <remarks>This method ensures that the database connection is closed and resources are released. The
    ''' caller should not use the connection object after calling this method.</remarks>
    ''' <param name="connection">The database connection to release and dispose.</param>
    Sub ReleaseDbObject(connection As IDbConnection)

    ''' <summary>
    ''' Releases the specified data reader resource.
    ''' </summary>
    ''' <remarks>Call this method to ensure that the reader is properly disposed when no longer needed.</remarks>
    ''' <param name="reader">The IDataReader instance to be released.</param>
    Sub ReleaseDbObject(reader As IDataReader)

End Interface
