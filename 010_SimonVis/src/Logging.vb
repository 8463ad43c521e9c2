''' <summary>
''' Routes error and info messages through one module-level logger, and GetGlobalViewerLogger
''' returns that same instance so other code can log to it.
''' </summary>
Friend Module Logging
    Private _Logger As SiMon_Classes.ILogger = New SiMon_Classes.clsSimpleLogger("SiMonViewerLibrary", True, True, SiMon_Logging.clsMainLogger.LoggerPlatform.Windows, SiMon_Logging.SimonLogLevel.Basic)

    Public Function GetGlobalViewerLogger() As SiMon_Classes.ILogger
        Return _Logger
    End Function

    Public Sub LogError(ex As Exception)
        _Logger.LogError(ex)
    End Sub

    Public Sub LogInfo(info As String)
        _Logger.LogInfo(info)
    End Sub
End Module
