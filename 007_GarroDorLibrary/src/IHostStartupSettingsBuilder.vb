' Produces a HostStartupSettings object through a single Build call.
Imports SiMon_Classes

Public Interface IHostStartupSettingsBuilder
    Function Build() As HostStartupSettings
End Interface
