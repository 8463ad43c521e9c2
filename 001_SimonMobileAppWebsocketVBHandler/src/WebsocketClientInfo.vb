' Holds what is known about one connected websocket client and maps it to a WebsocketClientInfoDto
' through the ToDto extension. Identity, connection time and the router flag are fixed at
' construction. The host flag, client text, last signal and last request stay writable for later
' updates.
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports SiMon_Classes

Public Class WebsocketClientInfo
    Public Sub New(clientId As String, isRouterClient As Boolean, Optional isHost As Boolean = False, Optional clientInformation As String = "", Optional connectedSince As DateTime? = Nothing)
        ' A missing connectedSince falls back to the current UTC time. LastSignal starts at that
        ' same value, so a new entry shows identical connected and last-signal times.
        Dim usedDate = If(connectedSince, DateTime.UtcNow)
        _ClientId = clientId
        _ConnectedSince = usedDate
        Me.IsHost = isHost
        Me.ClientInformation = clientInformation
        Me.LastSignal = usedDate
        _IsRouterClient = isRouterClient
    End Sub
    Public ReadOnly Property ClientId As String

    Public ReadOnly Property ConnectedSince As DateTime

    Public ReadOnly Property IsRouterClient As Boolean

    Public Property IsHost As Boolean

    Public Property ClientInformation As String = String.Empty
    Public Property LastSignal As DateTime
    Public Property LastRequest As String = String.Empty

End Class
Public Module WebsocketClientInfoDtoMapper
    <Runtime.CompilerServices.Extension>
    Public Function ToDto(info As WebsocketClientInfo) As WebsocketClientInfoDto
        Return New WebsocketClientInfoDto With
        {
            .ClientId = info.ClientId,
            .ClientInformation = info.ClientInformation,
            .ConnectedSince = info.ConnectedSince,
            .IsHost = info.IsHost,
            .IsRouterClient = info.IsRouterClient,
            .LastRequest = info.LastRequest,
            .LastSignal = info.LastSignal
        }
    End Function
End Module
