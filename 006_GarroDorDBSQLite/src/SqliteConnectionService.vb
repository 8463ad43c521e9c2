' Opens SQLite connections to one of three database files named in the injected configuration
' object. The inherited GetNewConnection delegates to GetNewSqliteConnection, which gets a
' connection string from GetNewConnectionString and then opens the connection. On failure both
' return Nothing, optionally log the error, and hand the exception text back through ExMessage.
Imports Microsoft.Data.Sqlite
Imports SiMon_Classes
Imports SIMON

Public Class SqliteConnectionService
    Inherits DBConnectionService
    Implements ISqliteConnectionService

    Private ReadOnly _ConnectorInfo As clsIniOutput         ' information to build the connection string

    Public Sub New(connectorInfo As clsIniOutput)
        _ConnectorInfo = connectorInfo
    End Sub

    Overrides Function GetNewConnection(ConnType As DBConnectionType,
                                        Optional GenerateLogOnException As Boolean = True,
                                        Optional ByRef ExMessage As String = "") As IDbConnection

        Try
            ' Any exception inside GetNewSqliteConnection is caught there, so callers through this
            ' entry see Nothing plus ExMessage rather than an exception.
            Return GetNewSqliteConnection(ConnType, GenerateLogOnException, ExMessage)

        Catch ex As Exception
            If GenerateLogOnException Then LogError(ex)
            ExMessage = ex.Message
        End Try

        Return Nothing ' compiler needs this to keep quiet
    End Function

    ' build a connection string
    Overrides Function GetNewConnectionString(ConnType As DBConnectionType) As String

        Dim pConStr As String = ""

        Try

            Dim pDBName As String = ""

            ' Config, History and Data each map to their own file name. Any other connection type
            ' returns the empty string straight away.
            Select Case ConnType
                Case DBConnectionType.Config
                    pDBName = _ConnectorInfo.GLOBAL.DBNameC
                Case DBConnectionType.History
                    pDBName = _ConnectorInfo.GLOBAL.DBNameH
                Case DBConnectionType.Data
                    pDBName = _ConnectorInfo.GLOBAL.DBNameD
                Case Else
                    Return pConStr
            End Select

            ' build the connection string
            Dim pDBConStr As String = $"Data source={pDBName}"

            ' ReadWriteCreate creates the database file if it does not exist. Shared cache lets
            ' connections to the same file within the process share one page cache.
            Dim pBuilder = New SqliteConnectionStringBuilder(pDBConStr) With {
                .Mode = SqliteOpenMode.ReadWriteCreate,
                .Cache = SqliteCacheMode.Shared
                }

            pConStr = pBuilder.ToString()


        Catch ex As Exception
            ' This path logs regardless of any caller flag and returns an empty string.
            LogError(ex)
        End Try

        Return pConStr
    End Function

    Public Function GetNewSqliteConnection(ConnType As DBConnectionType,
                                                  Optional GenerateLogOnException As Boolean = True,
                                                  Optional ByRef ExMessage As String = "") As SqliteConnection Implements ISqliteConnectionService.GetNewSqliteConnection
        Try

            Dim pConStr As String = GetNewConnectionString(ConnType)
            Dim pCon = New SqliteConnection(pConStr)
            ' The connection is handed back already open, and the caller must close or dispose it.
            pCon.Open()
            Return pCon

        Catch ex As Exception
            If GenerateLogOnException Then LogError(ex)
            ' ExMessage is ByRef, so the caller receives the exception text even when logging is
            ' switched off.
            ExMessage = ex.Message
        End Try

        Return Nothing ' compiler needs this to keep quiet
    End Function
End Class
