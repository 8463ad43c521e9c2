' Thread-safe dictionary of websocket connector matches keyed by their sName, with a helper that
' turns each match into a WebsocketClientInfo for reporting.
Imports SiMon_Classes
Imports WebSockets.Common

Public Class WebsocketConnectorCollection
    Inherits ThreadSafeDictionary(Of String, clsWebsocketConnectorMatch)

    Public Sub New()
        ' The base class derives each key from sName through this selector, and IsKeyValid below
        ' rejects blank names.
        MyBase.New(AddressOf GetConfigNameForConnector)
    End Sub

    Private Shared Function GetConfigNameForConnector(info As clsWebsocketConnectorMatch) As String
        Return info.sName
    End Function

    Public Function GetAllAsInfoItems() As List(Of WebsocketClientInfo)
        Dim allCandidates = Me.GetAllValues
        Dim infos = allCandidates.Select(Function(x) ToWebsocketClientInfo(x))
        Return infos.ToList
    End Function
    Private Function ToWebsocketClientInfo(match As clsWebsocketConnectorMatch) As WebsocketClientInfo
        Dim wsClient = match.WebsocketClient.activeClient
        Dim clientId = wsClient?.WebSocketServiceID
        Dim isRemoteConnection = match.IsRemoteConnection
        Dim clientInfo = match.Target
        ' If the match has no active client, clientId and connectionSince both become Nothing. The
        ' entry then reads "Unknown" and the constructor stamps the current UTC time.
        ' IsRemoteConnection is passed as the router flag, and isHost is always True.
        Dim connectionSince As DateTime? = wsClient?.ConnectTimeStamp.ToUniversalTime
        Return New WebsocketClientInfo(If(clientId, "Unknown"), isRemoteConnection, True, clientInfo, connectionSince)
    End Function

    Protected Overrides Function IsKeyValid(key As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(key)
    End Function
End Class
