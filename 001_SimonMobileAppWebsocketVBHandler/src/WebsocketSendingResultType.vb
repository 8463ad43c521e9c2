''' <summary>
''' Choice between Single and Multiple results, with Single as the zero default.
''' </summary>
Public Enum WebsocketSendingResultType
    [Single]
    Multiple
End Enum
