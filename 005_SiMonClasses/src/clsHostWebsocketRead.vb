''' <summary>
''' Websocket read entry that only adds its own DevOps save type.
''' </summary>
Public Class clsHostWebsocketRead
    Inherits clsHostWebsocketReadWriteBase

    Public Overrides Function GetDevOpsSaveType() As DevOpsSaveType
        Return DevOpsSaveType.HostWebSocketConnectorRead
    End Function

End Class
