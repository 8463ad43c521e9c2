' Keeps a lock-guarded registry of authenticated websocket clients keyed by client id. The three
' public add methods build an AuthenticationInformation through the matching factory and pass it
' to one private insert, so every entry gets the same empty-id check and duplicate rule. A single
' SemaphoreSlim with one slot serializes adds, removals and lookups, and each method releases it
' in a Finally block so an exception inside the guarded code does not leave the lock held.
Imports System.Threading
Imports WebSockets.Common

Public Class AuthenticatedConnectionCache
#Region "Private Fields"

    ''' <summary>
    ''' Keyed by ClientId; an id appears at most once because the insert refuses keys that already
    ''' exist.
    ''' </summary>
    Private ReadOnly _AuthenticatedConnections As New Dictionary(Of String, AuthenticationInformation)
    Private ReadOnly _AuthenticatedConnectionSemaphore As New SemaphoreSlim(1, 1)

#End Region 'Private Fields

#Region "Public Methods"

    Public Function AddUserAuthentication(clientId As String, connection As WebSocketBase, isRouter As Boolean, username As String) As Boolean
        Dim authentication = AuthenticationInformation.UserLogin(clientId, connection, isRouter, username)
        Return AddAuthenticatedService(authentication)
    End Function

    Public Function AddHostAuthentication(clientId As String, connection As WebSocketBase, isRouter As Boolean, hostname As String) As Boolean
        Dim authentication = AuthenticationInformation.HostLogin(clientId, connection, isRouter, hostname)
        Return AddAuthenticatedService(authentication)
    End Function

    Public Function AddModuleAuthentication(clientId As String, connection As WebSocketBase, isRouter As Boolean, moduleName As String) As Boolean
        Dim authentication = AuthenticationInformation.ModuleLogin(clientId, connection, isRouter, moduleName)
        Return AddAuthenticatedService(authentication)
    End Function

    Public Function RemoveAuthenticatedService(clientId As String) As Boolean
        ' A null, empty or whitespace id throws rather than returning False, the same as the add
        ' and lookup paths.
        If String.IsNullOrWhiteSpace(clientId) Then Throw New InvalidOperationException("Client-id cannot be empty")
        Try
            _AuthenticatedConnectionSemaphore.Wait()
            ' Returns False when the id was not registered, so removing the same id twice does not
            ' throw.
            Return _AuthenticatedConnections.Remove(clientId)
        Finally
            _AuthenticatedConnectionSemaphore.Release()
        End Try
    End Function

    Public Function IsAuthenticated(clientId As String) As Boolean
        If String.IsNullOrWhiteSpace(clientId) Then Throw New InvalidOperationException("Client-id cannot be empty")
        Try
            _AuthenticatedConnectionSemaphore.Wait()
            Return _AuthenticatedConnections.ContainsKey(clientId)
        Finally
            _AuthenticatedConnectionSemaphore.Release()
        End Try
    End Function

#End Region 'Public Methods

#Region "Private Methods"

    Private Function AddAuthenticatedService(info As AuthenticationInformation) As Boolean
        Dim clientId = info.ClientId
        If String.IsNullOrWhiteSpace(clientId) Then Throw New InvalidOperationException("Client-id cannot be empty")
        Try
            _AuthenticatedConnectionSemaphore.Wait()
            'Prevent Re-registration
            If _AuthenticatedConnections.ContainsKey(clientId) Then Return False

            ' The key was checked just above, so this assignment only ever inserts; a second login
            ' with the same id returns False and keeps the first entry's name, flags and time.
            _AuthenticatedConnections.Item(clientId) = info
            Return True
        Finally
            _AuthenticatedConnectionSemaphore.Release()
        End Try
    End Function

#End Region 'Private Methods

End Class
