' Defines two data holders for a websocket server. One holds the startup settings: the listen port
' defaults to 80, and logging to the console and to a file are both on by default. The other holds
' the arguments passed to message handlers. WebsocketMessageArgs fixes the request data, callback
' ID, method name, socket and router details when it is constructed. Its answer stays settable, so
' a handler can replace it.
#Region "Imports"

Imports System.Net
Imports System.Net.Sockets
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports CryptoLib
Imports WebSockets.Common
Imports WebSockets.WebSocket.Server
Imports System.Collections.Concurrent
Imports Simon_MobileAppWebsocketVBHandler
Imports Novell.Directory.Ldap
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Configuration
Imports System.ComponentModel
Imports SiMon_Classes.CSharp

#End Region

''' <summary>
''' Init info for the webserver
''' </summary>
Public Class WebserverInitInfo

    ''' <summary>
    ''' get/set ip adress
    ''' </summary>
    Public Property IPAddress As IPAddress

    ''' <summary>
    ''' get/set listen port
    ''' </summary>
    Public Property ListenPort As Integer = 80

    ''' <summary>
    ''' get/set log to console or file
    ''' </summary>
    Public Property LogToConsole As Boolean = True
    Public Property LogToFile As Boolean = True

End Class

''' <summary>
''' arguments for websocket requests/answers
''' </summary>
Public Class WebsocketMessageArgs
    Public ReadOnly Property MyData As JObject
    Public Property MyAnswer As JObject
    Public ReadOnly Property CallBackID As JToken
    Public ReadOnly Property MyMethod As String
    Public ReadOnly Property MySocket As WebSocketBase
    Public ReadOnly Property RouterClient As clsWSClientHostRouter
    ''' <summary>
    ''' Stored exactly as passed; the constructor does not derive it from routerClient.
    ''' </summary>
    Public ReadOnly Property WasRouter As Boolean

    Public Sub New(myData As JObject, myAnswer As JObject, callBackID As JToken, myMethod As String, mySocket As WebSocketBase, routerClient As clsWSClientHostRouter, wasRouter As Boolean)
        _MyData = myData
        ' Assigned through the property because MyAnswer, unlike the other members, has a setter
        ' and may be replaced after construction.
        Me.MyAnswer = myAnswer
        _CallBackID = callBackID
        _MyMethod = myMethod
        _MySocket = mySocket
        _RouterClient = routerClient
        _WasRouter = wasRouter

    End Sub

End Class
