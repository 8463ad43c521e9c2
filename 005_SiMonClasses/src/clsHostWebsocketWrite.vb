''' <summary>
''' Websocket write entry that only adds its own DevOps save type, distinct from reads.
''' </summary>
Public Class clsHostWebsocketWrite
    Inherits clsHostWebsocketReadWriteBase

    Public Overrides Function GetDevOpsSaveType() As DevOpsSaveType
        Return DevOpsSaveType.HostWebSocketConnectorWrite
    End Function

End Class
