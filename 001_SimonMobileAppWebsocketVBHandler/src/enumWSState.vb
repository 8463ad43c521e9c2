''' <summary>
''' Websocket initialization states with explicit values; unknown is 0, the default.
''' </summary>
Public Enum enumWSState
    unknown = 0
    firstinit = 1
    reinitlocal = 2
    reconnectlocal = 3
End Enum
