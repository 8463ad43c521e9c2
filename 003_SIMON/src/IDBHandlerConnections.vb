Imports System.Data

Public Interface IDBHandlerConnections

    ''' <summary>
    ''' ExMessage is ByRef and optional; GenerateLogOnException defaults to True.
    ''' </summary>
    Function GetNewConnection(ConnType As SiMon_Classes.DBConnectionType,
                              Optional GenerateLogOnException As Boolean = True,
                              Optional ByRef ExMessage As String = "") As IDbConnection

    Function GetNewConnectionString(ConnType As SiMon_Classes.DBConnectionType) As String

    ''' <summary>
    ''' Schliesst alle DB-Objekte (nur bei OLEDB notwendig, aber genereller Weise Variablen auf Nothing gesetzt)
    ''' </summary>
    Sub ReleaseDBObjects(ByRef someConnection As IDbConnection,
                         ByRef someCommand As IDbCommand,
                         ByRef someReader As IDataReader)

    ''' <summary>
    ''' Schliesst das DB-Objekt (nur bei OLEDB notwendig, aber genereller Weise Variable auf Nothing gesetzt)
    ''' </summary>
    Sub ReleaseDBObject(ByRef someConnection As IDbConnection)

    ''' <summary>
    ''' Schliesst das DB-Objekt (nur bei OLEDB notwendig, aber genereller Weise Variable auf Nothing gesetzt)
    ''' </summary>
    Sub ReleaseDBObject(ByRef someCommand As IDbCommand)

    ''' <summary>
    ''' Schliesst das DB-Objekt (nur bei OLEDB notwendig, aber genereller Weise Variable auf Nothing gesetzt)
    ''' </summary>
    Sub ReleaseDBObject(ByRef someReader As IDataReader)
End Interface
