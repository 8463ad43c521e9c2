' Holds the webserver instance, its bind address (any interface by default), its port (80 by
' default) and its connected clients.
Imports WebSockets.Server.Shared
Imports System.Net

Public Class WebserverInformation
    Public Sub New()
    End Sub

    Public Property Server As IWebServer
    Public Property IP As IPAddress = IPAddress.Any
    Public Property Port As Integer = 80
    Public ReadOnly Property Clients As New WebsocketClientCollection
End Class
