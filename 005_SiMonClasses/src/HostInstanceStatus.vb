''' <summary>
''' Lifecycle states of a host instance, explicitly numbered from zero (Offline) to seven
''' (Reloading).
''' </summary>
Public Enum HostInstanceStatus
    Offline = 0
    Created = 1
    Started = 2
    Running = 3
    ShuttingDown = 4
    Shutdown = 5
    [Error] = 6
    Reloading = 7

End Enum
