' Starts the web server from an address and logging options or from a WebserverInitInfo, and
' closes it.
Imports System.Net

Public Interface IWebserverMessageHandler
    Sub CloseWebServer()
    Sub InitialiseWebServer(ByVal ipAddress As IPAddress, Optional logOutputToConsole As Boolean = True, Optional logOutputToFile As Boolean = True, Optional listenPort As Integer = 80)
    Sub InitialiseWebServer(initData As WebserverInitInfo)
End Interface
