''' <summary>
''' Declares events by which a database handler asks its host to restart, reload, set an environment
''' variable or run exports.
''' </summary>
Public Interface IDBEvents
    Event RestartHostRequested As EventHandler(Of EventArgs)
    Event ReloadHostRequested As EventHandler(Of EventArgs)
    Event SetEnvironmentVariableRequested As EventHandler(Of SiMon_Classes.clsEnvironmentVariableArgs)
    Event ExportRequested As SQLDBHandlingBase.ExportRequestedEventHandler
    Event ExportByNameRequested As SQLDBHandlingBase.ExportRequestedByNameEventHandler
End Interface
