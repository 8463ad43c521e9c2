' Saves LogEngine settings and loads them to start logging, optionally using an absolute file path
' passed in.
Imports SiMon_Classes

Partial Public Interface IWebsocketLoggingService

    Sub SaveSettings(aLogEngine As LogEngine, Optional aAbsoluteFilePathFromInput As String = Nothing)
    Sub LoadSettingsAndStartLogging(ByVal aLogEngine As LogEngine, Optional aAbsoluteFilePathFromInput As String = Nothing)

End Interface
