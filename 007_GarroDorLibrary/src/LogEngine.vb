''' <summary>
''' Logging engine whose settings IWebsocketLoggingService saves and loads; no member is used.
''' </summary>
Public Class LogEngine
End Class
