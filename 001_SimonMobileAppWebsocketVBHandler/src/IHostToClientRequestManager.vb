' Contract for sending cancellable asynchronous whois requests to one client websocket or to every
' client connection.
Imports System.Threading
Imports WebSockets.Common

Public Interface IHostToClientRequestManager

    Function SendWhoisToClientConnection(websocket As WebSocketBase, token As CancellationToken) As Task
    Function SendWhoisToAllClientConnections(token As CancellationToken) As Task

End Interface
