' Runs the websocket server side: it builds a server through the injected IWebserverBuilder, keeps
' the server and its address in the cache's webserver information, and feeds each incoming text
' frame to the inherited CalcWebsocketMessage. Non-empty replies are sent back encrypted on the
' socket the frame came from. Starting a server always disposes the previous one first, so the
' cache holds one server at a time.
Imports System.Net.Sockets
Imports GarroDor.DB
Imports WebSockets.Common
Imports WebSockets.Events
Imports System.Net
Imports WebSockets.Common.Punchthrough
Imports WebSockets.Server.Shared
Imports WebSockets.Server
Imports System.Text.Json
Imports WebSockets.Interface
Imports MQTTnet
Imports Newtonsoft.Json.Linq

Public Class WebserverMessageHandler
    Inherits WebsocketMessageHandler
    Implements IWebserverMessageHandler

    ''' <summary>
    ''' The server is only ever created through this builder, never built directly by the handler.
    ''' </summary>
    Private ReadOnly _WebserverBuilder As IWebserverBuilder

    Public Sub New(dataCache As clsCache,
                   websocketCache As Simon_MobileAppWebsocketVBHandler.IHostWebsocketCache,
                   initInfo As SiMon_Classes.clsIniOutput,
                   dbHandler As SIMON.IDBHandler,
                   websocketSender As Simon_MobileAppWebsocketVBHandler.IHostWebsocketSender,
                   userAuthorization As IUserAuthorization,
                   webserverBuilder As IWebserverBuilder)

        MyBase.New(dataCache, websocketCache, initInfo, dbHandler, websocketSender, userAuthorization)
        _WebserverBuilder = webserverBuilder
    End Sub

    Public Sub InitialiseWebServer(initData As WebserverInitInfo) Implements IWebserverMessageHandler.InitialiseWebServer
        ' Forwards each field of the init record by name to the overload below, which does all the
        ' work.
        InitialiseWebServer(ipAddress:=initData.IPAddress, listenPort:=initData.ListenPort, logOutputToConsole:=initData.LogToConsole, logOutputToFile:=initData.LogToFile)
    End Sub

    Public Sub InitialiseWebServer(ipAddress As IPAddress, Optional logOutputToConsole As Boolean = True, Optional logOutputToFile As Boolean = True, Optional listenPort As Integer = 80) Implements IWebserverMessageHandler.InitialiseWebServer
        Dim cache As Simon_MobileAppWebsocketVBHandler.IHostWebsocketCache = _WebsocketCache
        If cache Is Nothing Then Return
        ' The old server is disposed before the builder runs; if the builder then returns Nothing,
        ' no server is left running and the cached server stays Nothing.
        CloseWebServer()

        Dim webServer As IWebServer = _WebserverBuilder.CreateWebServer(ipAddress, listenPort, logOutputToConsole, logOutputToFile)

        If webServer Is Nothing Then Return
        AddHandler webServer.NewTextFrame, AddressOf Webserver_TextReceived
        ' Stays attached through CloseWebServer: the connections the close ends still take their
        ' modules off the list.
        AddHandler webServer.ConnectionClosed, AddressOf RemoveClosedModuleConnection
        ' Port and IP are updated only when a server was actually created; on a failed build they
        ' keep their earlier values.
        _WebsocketCache.WebserverInfo.Server = webServer
        _WebsocketCache.WebserverInfo.Port = listenPort
        _WebsocketCache.WebserverInfo.IP = ipAddress
    End Sub

    Public Sub CloseWebServer() Implements IWebserverMessageHandler.CloseWebServer
        Dim webserver As IWebServer = _WebsocketCache.WebserverInfo.Server
        ' With no server this does nothing, and clearing the cache entry makes a second call do
        ' nothing too.
        If webserver Is Nothing = False Then
            RemoveHandler webserver.NewTextFrame, AddressOf Webserver_TextReceived
            webserver.Dispose()
            _WebsocketCache.WebserverInfo.Server = Nothing
        End If
    End Sub

    Protected Overridable Sub Webserver_TextReceived(sender As Object, e As WebSockets.Common.Events.TextEventArgs)
        Try
            ' e.Data is read by position: index 1 must be the JObject payload and index 2 the
            ' SimonWebSocketService socket, while index 0 is not used. A list with fewer than
            ' three items is dropped without logging; items of the wrong type are logged and
            ' dropped.
            If e.Data.Count < 3 Then Return
            Dim senderObject As Object = e.Data(0)
            Dim payLoad As Object = e.Data(1)
            Dim sender_WS As Object = e.Data(2)

            If (TypeOf payLoad Is JObject) = False Then
                LogError("Unexpected payload while receiving text", False, False)
                Return
            End If
            If (TypeOf sender_WS Is SimonWebSocketService) = False Then
                LogError("Unexpected socket type", False, False)
                Return
            End If

            Dim jsonString As JObject = DirectCast(payLoad, JObject)
            Dim clientWS As SimonWebSocketService = DirectCast(sender_WS, SimonWebSocketService)

            Dim tmpJSONObject As JObject = CalcWebsocketMessage(jsonString, clientWS, False, "Webserver_TextReceived")
            If tmpJSONObject Is Nothing = False AndAlso tmpJSONObject.Count > 0 Then
                clientWS.SendJObjectAfterEncryption(tmpJSONObject)
            End If
        Catch ex As Exception
            ' The payload item is logged as it stands, which by this point is a parsed JObject
            ' rather than raw frame text.
            LogError(New Exception($"WebsocketData: |{e.Data(1)}|", ex), False, False)
        End Try
    End Sub
End Class
