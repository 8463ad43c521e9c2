' Builds IWebServer instances bound either to an IP address or to a port with a log name and a
' text callback.
Imports System.Net
Imports WebSockets.Common.Events
Imports WebSockets.Server.Shared

Public Interface IWebserverBuilder
    Function CreateWebServer(myIP As IPAddress, Optional logOutputToConsole As Boolean = True, Optional logOutputToFile As Boolean = True, Optional listenPort As Integer = 80) As IWebServer
    ''' <summary>
    ''' Differs from the overload above only in taking listenPort second, so a positional port can
    ''' follow the address directly.
    ''' </summary>
    Function CreateWebServer(myIP As IPAddress, Optional listenPort As Integer = 80, Optional logOutputToConsole As Boolean = True, Optional logOutputToFile As Boolean = True) As IWebServer
    Function CreateWebServer(port As Integer, logName As String, textReceiveCallBack As EventHandler(Of TextEventArgs), Optional logOutputToConsole As Boolean = True, Optional logOutputToFile As Boolean = True) As IWebServer
End Interface
