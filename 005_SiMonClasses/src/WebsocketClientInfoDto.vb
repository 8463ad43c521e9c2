''' <summary>
''' Describes one websocket client connection; the three string properties start empty, while dates
''' and flags keep type defaults.
''' </summary>
Public Class WebsocketClientInfoDto
    Public Property ClientId As String = String.Empty
    Public Property ConnectedSince As DateTime
    Public Property IsRouterClient As Boolean
    Public Property IsHost As Boolean
    Public Property ClientInformation As String = String.Empty
    Public Property LastSignal As DateTime
    Public Property LastRequest As String = String.Empty
End Class
