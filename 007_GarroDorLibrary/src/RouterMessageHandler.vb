' Keeps at most one router websocket client in the cache's router information, replacing it on
' each InitRouterClient and tearing it down on CloseRouterClient. Frames from that client go
' through the inherited CalcWebsocketMessage, and any non-empty reply is sent back on the same
' socket.
Imports GarroDor.DB
Imports Simon_MobileAppWebsocketVBHandler

Partial Public Class RouterMessageHandler
    Inherits WebsocketMessageHandler
    Implements IRouterMessageHandler

    Public Sub New(dataCache As clsCache, websocketCache As IHostWebsocketCache, initInfo As SiMon_Classes.clsIniOutput, dbHandler As SIMON.IDBHandler, websocketSender As IHostWebsocketSender, userAuthorization As IUserAuthorization)
        MyBase.New(dataCache, websocketCache, initInfo, dbHandler, websocketSender, userAuthorization)
    End Sub

    Public Sub InitRouterClient(initInfo As Simon_MobileAppWebsocketVBHandler.clsWSInitInfo) Implements IRouterMessageHandler.InitRouterClient
        Dim cache As IHostWebsocketCache = _WebsocketCache
        If cache Is Nothing Then Return
        ' Any previous client is detached and closed before the new one is made, so its frames
        ' stop reaching this handler.
        CloseRouterClient()
        Dim newRouterCLient As New clsWSClientHostRouter(initInfo)
        AddHandler newRouterCLient.TextReceived, AddressOf RouterClient_TextFrameReceived
        newRouterCLient.InitConnection()
        ' The client is written to the cache only after InitConnection returns; if InitConnection
        ' throws, the cache stays empty because the old client was already cleared.
        cache.RouterInfo.Client = newRouterCLient
    End Sub

    Public Sub CloseRouterClient() Implements IRouterMessageHandler.CloseRouterClient
        Dim cache As IHostWebsocketCache = _WebsocketCache
        If cache Is Nothing Then Return
        Dim routerClient As clsWSClientHostRouter = cache.RouterInfo.Client
        If routerClient Is Nothing = False Then
            ' Detaching before ManuallyClose keeps frames from the closing client out of the
            ' handler, and clearing the cache entry makes a second call do nothing.
            RemoveHandler routerClient.TextReceived, AddressOf RouterClient_TextFrameReceived
            routerClient.ManuallyClose()
            cache.RouterInfo.Client = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Requests that come through the router are answered on the router socket they arrived on.
    ''' </summary>
    Private Sub RouterClient_TextFrameReceived(sender As Object, e As WebSockets.Events.TextFrameEventArgs)
        Try
            If (TypeOf sender Is WebSockets.Common.WebSocketBase) = False Then Return
            Dim routerWS As WebSockets.Common.WebSocketBase = DirectCast(sender, WebSockets.Common.WebSocketBase)
            ' Passes True here, where the punch-through and webserver handlers pass False.
            Dim tmpJSONObject As Newtonsoft.Json.Linq.JObject = CalcWebsocketMessage(Newtonsoft.Json.Linq.JObject.Parse(e.Text), routerWS, True, "RouterClient_TextFrameReceived")
            If tmpJSONObject Is Nothing OrElse tmpJSONObject.Count = 0 Then Return
            routerWS.SendJObjectAfterEncryption(tmpJSONObject)
        Catch ex As Exception
            LogError(New Exception($"WebsocketData: |{e.Text}|", ex), False, False)
        End Try
    End Sub
End Class
