' Opens Firebird connections for three database roles: configuration, history and data. Server,
' database and credentials come from the ini-derived connector info, and application configuration
' can switch to the embedded client. GetNewConnection delegates to GetNewFbConnection, which
' builds its string through GetNewConnectionString; that method fills an FbConnectionStringBuilder
' and then lets ApplyConfigurationSettings override it. Failures are caught at each level and
' logged through modLogWrapperDB. They are reported as Nothing or an empty string plus ExMessage,
' not thrown.
Imports FirebirdSql.Data.FirebirdClient
Imports Microsoft.Extensions.Configuration
Imports SiMon_Classes

Public Class FirebirdConnectionService
    Inherits SIMON.DBConnectionService
    Implements IFirebirdConnectionService

    ''' <summary>
    ''' Its GLOBAL section holds the name, server, user and password for each of the three roles.
    ''' </summary>
    Private ReadOnly _ConnectorInfo As clsIniOutput
    Private ReadOnly _Configuration As IConfiguration

    Public Sub New(connectorInfo As clsIniOutput, configuration As IConfiguration)
        _ConnectorInfo = connectorInfo
        _Configuration = configuration
    End Sub

    ''' <summary>
    ''' On failure this returns Nothing and puts the exception text in ExMessage, so callers must
    ''' check the result.
    ''' </summary>
    Public Overrides Function GetNewConnection(ConnType As DBConnectionType, Optional GenerateLogOnException As Boolean = True, Optional ByRef ExMessage As String = "") As IDbConnection
        Try
            Return GetNewFbConnection(ConnType, GenerateLogOnException, ExMessage)
        Catch ex As Exception
            If GenerateLogOnException Then modLogWrapperDB.LogError(ex, True)
            ExMessage = ex.Message
        End Try
        Return Nothing
    End Function
    Public Function GetNewFbConnection(ConnType As DBConnectionType, Optional GenerateLogOnException As Boolean = True, Optional ByRef ExMessage As String = "") As FirebirdSql.Data.FirebirdClient.FbConnection Implements IFirebirdConnectionService.GetNewFbConnection
        Try
            Dim connstring = GetNewConnectionString(ConnType)
            Dim NewFbConnection = New FirebirdSql.Data.FirebirdClient.FbConnection(connstring)
            ' The connection is handed back already open, and the caller is responsible for
            ' closing and disposing it.
            NewFbConnection.Open()
            Return NewFbConnection
        Catch ex As Exception
            If GenerateLogOnException Then modLogWrapperDB.LogError(ex, True)
            ExMessage = ex.Message
        End Try
        Return Nothing
    End Function

    Public Overrides Function GetNewConnectionString(ConnType As DBConnectionType) As String
        Dim ConnString As String = ""
        With _ConnectorInfo.GLOBAL
            Try
                Dim User As String = ""
                Dim Pass As String = ""
                Dim DB As String = ""
                Dim Server As String = ""
                ' Port starts at the Firebird default 3050 and is only changed through the
                ' ServerPortSplit call. When that helper returns False, the raw server field is
                ' used unchanged as the host.
                Dim Port As Integer = 3050

                Select Case ConnType
                    Case DBConnectionType.Config
                        DB = .DBNameC
                        Dim servtmp = ""
                        If SiMon_Classes.RegExHelper.ServerPortSplit(.DBServerC, servtmp, Port) Then
                            Server = servtmp
                        Else
                            Server = .DBServerC
                        End If
                        User = .DBUserC
                        Pass = .DBPassC
                    Case DBConnectionType.History
                        DB = .DBNameH
                        Dim servtmp = ""
                        If SiMon_Classes.RegExHelper.ServerPortSplit(.DBServerH, servtmp, Port) Then
                            Server = servtmp
                        Else
                            Server = .DBServerH
                        End If
                        User = .DBUserH
                        Pass = .DBPassH
                    Case DBConnectionType.Data
                        DB = .DBNameD
                        Dim servtmp = ""
                        If SiMon_Classes.RegExHelper.ServerPortSplit(.DBServerD, servtmp, Port) Then
                            Server = servtmp
                        Else
                            Server = .DBServerD
                        End If
                        User = .DBUserD
                        Pass = .DBPassD
                    ' Any other connection type yields an empty string without logging anything.
                    Case Else
                        'Unsupported
                        Return ConnString
                End Select

                ' Pooling is off, so each call opens a separate physical connection. FetchSize
                ' sets how many rows are fetched per round trip.
                Dim FbConnString As New FbConnectionStringBuilder With {
                    .UserID = User, .Password = Pass, .Database = DB, .DataSource = Server,
                    .Port = Port, .ConnectionLifeTime = 15, .Pooling = False, .PacketSize = 8192,
                    .ServerType = FbServerType.Default, .FetchSize = 10000
                    }

                ' This runs after the defaults are set so the configuration can replace the
                ' Default server type.
                ApplyConfigurationSettings(FbConnString)

                ConnString = FbConnString.ToString

            Catch ex As Exception
                ' On an exception the error is logged and the method returns the empty string it
                ' started with.
                modLogWrapperDB.LogError(ex, True)
            End Try
            Return ConnString

        End With

    End Function

    Private Sub ApplyConfigurationSettings(builder As FbConnectionStringBuilder)
        Dim section = _Configuration.GetSection("FirebirdSettings")

        If section Is Nothing Then Return

        Dim useEmbedded = section.GetValue(Of Boolean)("UseEmbeddedLibrary", False)
        Dim embeddedLib = section.GetValue(Of String)("EmbeddedClientDLL", String.Empty)

        ' The embedded client is used only when the flag is true and a non-blank library path is
        ' given. Otherwise the builder keeps its Default server type.
        If useEmbedded AndAlso Not String.IsNullOrWhiteSpace(embeddedLib) Then
            builder.ServerType = FbServerType.Embedded
            builder.ClientLibrary = embeddedLib
        End If
    End Sub
End Class
