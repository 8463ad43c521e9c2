' Builds and starts a WebSockets server with its own logger, serving from the application's base
' directory. Each of the three overloads creates a logger, a service factory and a server that
' shares that logger, then calls Listen with an empty certificate path and password. The first two
' bind to a given IP address and differ only in where the optional port sits among their
' parameters. The third listens with no IP address, takes the log application name from the
' caller, and attaches the caller's handler for incoming text frames. Errors during setup are
' logged and the server built so far is returned, which is Nothing if construction failed.
Imports System.Net
Imports System.IO
Imports SiMon_Logging

Public Class WebserverBuilder
    Implements IWebserverBuilder

    ''' <summary>
    ''' The port is the last optional parameter here, after the two logging flags, so a caller
    ''' passing a port positionally must supply both flags first or name the port argument.
    ''' </summary>
    Public Function CreateWebServer(myIP As IPAddress, Optional logOutputToConsole As Boolean = True, Optional logOutputToFile As Boolean = True, Optional listenPort As Integer = 80) As WebSockets.Server.Shared.IWebServer Implements IWebserverBuilder.CreateWebServer

        Dim _WebServer As WebSockets.Server.Shared.IWebServer = Nothing
        ' The logger is created outside the Try block, so an exception from its constructor
        ' reaches the caller instead of being logged here; the application name is fixed.
        Dim _wsLogger As New WebSockets.Common.WebSocketLogger(New clsMainLogger(logOutputToConsole,
                                                                                 logOutputToFile,
                                                                                 appName:="GarroDorWebsocketServer",
                                                                                 platform:=clsMainLogger.LoggerPlatform.GarroDor, consoleOutput:=True, logFileDir:=Nothing,
                                                                                 Loglevel:=SimonLogLevel.Debug_with_Debug_Serializations))

        Try

            Dim websocketPort As Integer = listenPort
            Dim websocketWebRoot As String = ""
            ' The application's base directory becomes the web root whenever the path checked here
            ' does not exist.
            If Not Directory.Exists(websocketWebRoot) Then
                Dim _dir As String = AppDomain.CurrentDomain.BaseDirectory()
                websocketWebRoot = _dir
            End If
            ' The factory and the server receive the same logger instance, so their output goes to
            ' one log.
            Dim factory As New WebSockets.Server.ServiceFactory(websocketWebRoot, _wsLogger)
            _WebServer = New WebSockets.Server.WebServer(factory, _wsLogger)

            ' Both branches pass an empty certificate path and password.
            If websocketPort = 443 Then
                _WebServer.Listen(websocketPort, myIP, "", "")
            Else
                _WebServer.Listen(port:=websocketPort, myIP, "", "")
            End If

        Catch ex As Exception
            modLogWrapperHost.LogError(ex, False, False)
        End Try

        ' If Listen throws, the server object already created is still returned; only a failure
        ' before construction finishes returns Nothing.
        Return _WebServer

    End Function

    ''' <summary>
    ''' Same steps as the first overload, but the port comes right after the address, so a call such
    ''' as CreateWebServer(ip, 8080) selects this one.
    ''' </summary>
    Public Function CreateWebServer(myIP As IPAddress, Optional listenPort As Integer = 80, Optional logOutputToConsole As Boolean = True, Optional logOutputToFile As Boolean = True) As WebSockets.Server.Shared.IWebServer Implements IWebserverBuilder.CreateWebServer
        Dim _WebServer As WebSockets.Server.Shared.IWebServer = Nothing
        Dim _wsLogger As New WebSockets.Common.WebSocketLogger(New clsMainLogger(logOutputToConsole,
                                                                                 logOutputToFile,
                                                                                 appName:="GarroDorWebsocketServer",
                                                                                 platform:=clsMainLogger.LoggerPlatform.GarroDor, consoleOutput:=True, logFileDir:=Nothing,
                                                                                 Loglevel:=SimonLogLevel.Debug_with_Debug_Serializations))

        Try

            Dim websocketPort As Integer = listenPort
            Dim websocketWebRoot As String = ""
            If Not Directory.Exists(websocketWebRoot) Then
                Dim _dir As String = AppDomain.CurrentDomain.BaseDirectory()
                websocketWebRoot = _dir
            End If
            Dim factory As New WebSockets.Server.ServiceFactory(websocketWebRoot, _wsLogger)
            _WebServer = New WebSockets.Server.WebServer(factory, _wsLogger)

            If websocketPort = 443 Then
                _WebServer.Listen(port:=websocketPort, myIP, "", "")
            Else
                _WebServer.Listen(port:=websocketPort, myIP, "", "")
            End If

        Catch ex As Exception
            modLogWrapperHost.LogError(ex, False, False)
        End Try

        Return _WebServer
    End Function

    ''' <summary>
    ''' The caller chooses the log's application name through logName, and the server listens
    ''' without a specific IP address.
    ''' </summary>
    Public Function CreateWebServer(port As Integer, logName As String, textReceiveCallBack As EventHandler(Of WebSockets.Common.Events.TextEventArgs), Optional logOutputToConsole As Boolean = True, Optional logOutputToFile As Boolean = True) As WebSockets.Server.Shared.IWebServer Implements IWebserverBuilder.CreateWebServer
        Dim _WebServer As WebSockets.Server.Shared.IWebServer = Nothing
        Dim _wsLogger As New WebSockets.Common.WebSocketLogger(New clsMainLogger(logOutputToConsole,
                                                                                 logOutputToFile,
                                                                                 appName:=logName,
                                                                                 platform:=clsMainLogger.LoggerPlatform.GarroDor, consoleOutput:=True, logFileDir:=Nothing,
                                                                                 Loglevel:=SimonLogLevel.Debug_with_Debug_Serializations))

        Try

            Dim websocketWebRoot As String = ""
            If Not Directory.Exists(websocketWebRoot) Then
                Dim _dir As String = AppDomain.CurrentDomain.BaseDirectory()
                websocketWebRoot = _dir
            End If
            Dim factory As New WebSockets.Server.ServiceFactory(websocketWebRoot, _wsLogger)
            _WebServer = New WebSockets.Server.WebServer(factory, _wsLogger)

            If port = 443 Then
                ' Named arguments show Listen's parameters: the address is passed as Nothing, and
                ' both certificate values are empty.
                _WebServer.Listen(port:=port, _IpAddr:=Nothing, certPath:="", certPassword:="")
            Else
                _WebServer.Listen(port:=port, _IpAddr:=Nothing, certPath:="", certPassword:="")
            End If

        Catch ex As Exception
            modLogWrapperHost.LogError(ex, False, False)
        End Try

        ' The caller's callback receives every NewTextFrame event the server raises; it is
        ' attached after Listen has been called.
        AddHandler _WebServer.NewTextFrame, textReceiveCallBack
        Return _WebServer
    End Function

End Class
