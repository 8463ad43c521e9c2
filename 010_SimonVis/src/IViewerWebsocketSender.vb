Imports System.Threading
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Classes

''' <summary>
''' What the viewer sends to its host: the common requests of IWebsocketSender plus the viewer's
''' own (password change, macros, schema and version requests, exports, value lists).
''' </summary>
Public Interface IViewerWebsocketSender
    Inherits IWebsocketSender

    Sub SendPasswordChange(username As String, password As String)
    Sub SendViewerMacro(macro As clsMacro)
    Sub RequestXamls()
    Sub RequestHostVersion()
    Function RequestExportByNameAndWaitForAnswer(exportName As String, exportFilePath As String, token As CancellationToken, Optional waitingInterval As Double = 60) As String
    Function RequestExportAndWaitForAnswer(export As clsExport, exportFilePath As String, token As CancellationToken, Optional waitingInterval As Double = 60) As String
    Function RequestValueListAndWaitForAnswer(datakonfigSName As String, numberOfRequestValues As Integer, token As CancellationToken, Optional waitingInterval As Double = 60) As List(Of clsWertMig)
    Function RequestPWChangeLoginAndWaitForAnswer(username As String, password As String, token As CancellationToken, Optional waitingInterval As Double = 60) As Integer
End Interface
