' Provides the shared state and output step for start-up settings builders: subclasses fill the
' protected fields in their Build and then call GenerateSettings, which copies every field into a
' new HostStartupSettings together with the executing assembly's version. Fields a subclass never
' sets keep the defaults: empty strings, False, and a debug mode of zero.
Imports SiMon_Classes

Public MustInherit Class HostStartupSettingsBuilder
    Implements IHostStartupSettingsBuilder

    ''' <summary>
    ''' Holds debug module bits; subclasses combine flags into it with Or.
    ''' </summary>
    Protected _GlobalDebugMode As Int64
    Protected _WebIP As String = String.Empty
    Protected _WebPort As String = String.Empty
    Protected _BindingIPs As String = String.Empty
    Protected _DBCleaner As String = String.Empty

    Protected _CallVS As Boolean = False
    Protected _NoHistory As Boolean = False
    Protected _LocalIni As Boolean = False
    Protected _Silent As Boolean = False
    Protected _IgnoreDBMismatch As Boolean = False

    ''' <summary>
    ''' Each builder decides where its values come from; GenerateSettings only copies them.
    ''' </summary>
    Public MustOverride Function Build() As HostStartupSettings Implements IHostStartupSettingsBuilder.Build

    Protected Overridable Function GenerateSettings() As HostStartupSettings
        ' The version comes from the assembly containing this class, not from the settings source.
        Dim hostVersion = Reflection.Assembly.GetExecutingAssembly.GetName.Version

        Dim settings As New HostStartupSettings With {
            .LocalIni = _LocalIni,
            .Silent = _Silent,
            .NoHistory = _NoHistory,
            .CallVS = _CallVS,
            .IgnoreDBMismatch = _IgnoreDBMismatch,
            .GlobalDebugMode = _GlobalDebugMode,
            .BindingIPs = _BindingIPs,
            .WebIP = _WebIP,
            .WebPort = _WebPort,
            .DBCleaner = _DBCleaner,
            .HostVersion = hostVersion
        }

        Return settings
    End Function

End Class
