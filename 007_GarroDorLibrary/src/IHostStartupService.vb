' Starts the host and returns success as a Boolean; a settable callback receives HostLoggingItem
' entries.
Imports SiMon_Classes

Public Interface IHostStartupService
    Sub SetLoggingCallback(callback As Action(Of HostLoggingItem))
    Function Start() As Boolean
End Interface
