''' <summary>
''' Extends WebsocketClientInfoDto with a connection-open flag, a state text and a closing time.
''' </summary>
Public Class RouterClientInfoDto
    Inherits WebsocketClientInfoDto

    Public Property ConnectionIsOpen As Boolean
    Public Property ConnectionState As String
    Public Property ConnectionClosed As Date

End Class
