' Bundles one incoming websocket message: its payload, answer object, callback id, method name,
' socket, router client and router flag. The class has no modifier, so it is Friend by default.
Imports Newtonsoft.Json.Linq
Imports WebSockets.Common

Class WebsocketMessageArgs
    Public Sub New(myData As JObject, myAnswer As JObject, callBackID As JToken, myMethod As String, mySocket As WebSocketBase, routerClient As Simon_MobileAppWebsocketVBHandler.clsWSClientHostRouter, wasRouter As Boolean)
        Me.MyData = myData
        Me.MyAnswer = myAnswer
        Me.CallBackID = callBackID
        Me.MyMethod = myMethod
        Me.MySocket = mySocket
        Me.RouterClient = routerClient
        Me.WasRouter = wasRouter
    End Sub

    Public ReadOnly Property MyData As JObject
    Public ReadOnly Property CallBackID As JToken
    Public ReadOnly Property MyMethod As String
    Public ReadOnly Property MySocket As WebSocketBase
    Public ReadOnly Property RouterClient As Simon_MobileAppWebsocketVBHandler.clsWSClientHostRouter
    Public ReadOnly Property WasRouter As Boolean
    ''' <summary>
    ''' The only settable property, so the answer can be replaced after construction.
    ''' </summary>
    Public Property MyAnswer As JObject
End Class
