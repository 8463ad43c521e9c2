''' <summary>
''' Async calls for reloading the host and for loading or unloading it for redundancy.
''' </summary>
Public Interface IHostReloadService
    Function ReloadHost() As Task
    Function FullReloadForRedundanz(Optional unloadAllModules As Boolean = False) As Task
    Function UnloadForRedundanz() As Task
End Interface
