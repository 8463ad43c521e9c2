' Contract for one websocket connection wrapper: InitConnection starts it, and incoming data
' arrives both as raw text frames and as parsed JObjects. SendWebSocket reports success as a
' Boolean. State changes are published both as enum values and as a connected flag.
Imports Newtonsoft.Json.Linq
Imports WebSockets.Common
Imports WebSockets.Events

Public Interface IWebsocket

    Sub InitConnection()

    Event TextReceived(sender As Object, e As TextFrameEventArgs)

    Event JObjectReceived(sender As Object, e As JObject)

    Function SendWebSocket(websocketmessage As JObject) As Boolean

    Function GetActiveClient() As WebSocketBase
    Function GetWSBase() As clsWSBase

    Sub ManuallyClose()

    Property ConnectionInformationEnumValue As enumConnectionInformation

    Event ConnectionInformationAsEnumChanged(sender As Object, e As enumConnectionInformation)
    Event ConnectionStateChanged(sender As Object, isConnected As Boolean)

    Property ConnectionUsable As Boolean

    Property WasManuallyKilled As Boolean
    Property LastReceivedPing As Double
End Interface
