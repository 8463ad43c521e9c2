' Thread-safe dictionary of websocket client details, keyed by each entry's ClientId through the
' key selector passed to the base constructor. The two update methods hold the base class's
' CollectionSemaphore around both lookup and change, so their edits do not interleave with other
' holders of that lock. Both return False instead of throwing for a blank id or an unknown client.
Imports SiMon_Classes

Public Class WebsocketClientCollection
    Inherits ThreadSafeDictionary(Of String, WebsocketClientInfo)

#Region "Public Constructors"

    Public Sub New()
        MyBase.New(AddressOf GetClientIdForWebsocketInfo)
    End Sub

#End Region 'Public Constructors

#Region "Public Methods"


    Public Function UpdateLastActivity(clientId As String, method As String) As Boolean
        If String.IsNullOrWhiteSpace(clientId) Then Return False
        ' UpdateLastActivity also needs a method name, so a blank method leaves the entry
        ' untouched.
        If String.IsNullOrWhiteSpace(method) Then Return False
        Try
            Me.CollectionSemaphore.Wait()
            Dim info As WebsocketClientInfo = Nothing
            If Me.KeysAndItems.TryGetValue(clientId, info) = False Then Return False
            ' LastSignal is stamped in UTC.
            info.LastSignal = Date.UtcNow
            info.LastRequest = method

            Return True
        Finally
            Me.CollectionSemaphore.Release()
        End Try
    End Function

    Public Function UpdateClientInformation(clientId As String, isHost As Boolean, info As String) As Boolean
        If String.IsNullOrWhiteSpace(clientId) Then Return False
        Try
            Me.CollectionSemaphore.Wait()
            Dim client As WebsocketClientInfo = Nothing
            If Me.KeysAndItems.TryGetValue(clientId, client) = False Then Return False
            client.IsHost = isHost
            ' Blank info is stored as an empty string, so this method never leaves
            ' ClientInformation as Nothing.
            client.ClientInformation = If(String.IsNullOrWhiteSpace(info), String.Empty, info)

            Return True
        Finally
            Me.CollectionSemaphore.Release()
        End Try
    End Function

    Public Function GetAll() As List(Of WebsocketClientInfo)
        ' ToList copies the values into a new list, so callers can enumerate it while the
        ' collection changes.
        Return Me.GetAllValues.ToList
    End Function

#End Region 'Public Methods

#Region "Private Methods"

    Private Shared Function GetClientIdForWebsocketInfo(info As WebsocketClientInfo) As String
        Return info.ClientId
    End Function

    ''' <summary>
    ''' Null, empty and whitespace keys count as invalid, matching the blank-id checks in the update
    ''' methods.
    ''' </summary>
    Protected Overrides Function IsKeyValid(key As String) As Boolean
        Return String.IsNullOrWhiteSpace(key) = False
    End Function

#End Region 'Private Methods

End Class
