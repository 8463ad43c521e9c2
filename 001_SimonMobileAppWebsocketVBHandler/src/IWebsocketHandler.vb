''' <summary>
''' Pairs a websocket with its sender, plus hooks for setup and cleanup.
''' </summary>
Public Interface IWebsocketHandler
    ReadOnly Property Socket As IWebsocket
    Property Sender As IWebsocketSender

    Sub InitWebsocketSender()

    Sub CleanUp()

End Interface
