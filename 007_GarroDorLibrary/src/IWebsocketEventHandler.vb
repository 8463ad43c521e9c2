' Events a websocket handler raises toward the host: restart and reload requests, environment
' variable changes, and export requests by item or by name.
Imports SiMon_Classes
Imports WebSockets.Common

''' <summary>
''' AnswerSocket is ByRef, so a handler may replace the socket reference the raiser holds;
''' IExportService's two methods have the same parameter lists.
''' </summary>
Public Delegate Sub ExportRequestedEventHandler(ByVal myExport As clsExport, ByRef AnswerSocket As WebSocketBase, ByVal CallbackID As String)
Public Delegate Sub ExportRequestedByNameEventHandler(ByVal myExport As String, ByRef AnswerSocket As WebSocketBase, ByVal CallbackID As String)

Public Interface IWebsocketEventHandler

#Region "Events"

    Event RestartHostRequested As EventHandler(Of EventArgs)
    Event ReloadHostRequested As EventHandler(Of EventArgs)
    Event SetEnvironmentVariableRequested As EventHandler(Of clsEnvironmentVariableArgs)

    ' Exportanfragen   '  normales behandeln, also mit Callbackfunktion, die vom aufrufer
    Event ExportRequested As ExportRequestedEventHandler    ' für Exportabfragen
    Event ExportByNameRequested As ExportRequestedByNameEventHandler    ' für Exportabfragen

#End Region
End Interface
