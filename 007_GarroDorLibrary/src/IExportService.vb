' Handles an export request, given either as a clsExport or by name. The answer goes out over the
' passed WebSocketBase, and the caller's callbackID is passed along with it.
Imports SiMon_Classes
Imports WebSockets.Common

#Disable Warning IDE1006 ' Naming Styles
public Interface IExportService

    '' export section
#Region "export"

    ' Methods
    Sub ExportRequest(ByVal exportItem As clsExport, ByRef AnswerSocket As WebSocketBase, ByVal callbackID As String)
    Sub ExportRequestByName(ByVal exportName As String, ByRef AnswerSocket As WebSocketBase, ByVal callbackID As String)
#End Region

    End Interface
#Enable Warning IDE1006 ' Naming Styles
