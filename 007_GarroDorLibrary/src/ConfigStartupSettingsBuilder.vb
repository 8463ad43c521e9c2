' Turns values from an IConfiguration into HostStartupSettings by evaluating the configuration
' into the protected fields of the base builder and then letting the base class copy those fields
' into a new settings object. Debug switches under "DebuggingOptions" are folded into one bit-flag
' value, web values under "HostWebSettings" only override the base defaults when present, and four
' top-level booleans are read directly. Build must run the evaluation before generation, because
' generation only reads the fields.
Imports SiMon_Classes
Imports Microsoft.Extensions.Configuration

''' <summary>
'''   The <see cref="ConfigStartupSettingsBuilder"/> class. Building the HostStartupSettings from values set in the <see cref="IConfiguration"/>.
'''   This covers the SiMon configuration files.
''' </summary>
Public Class ConfigStartupSettingsBuilder
    Inherits HostStartupSettingsBuilder

    Private ReadOnly _Config As IConfiguration

    Public Sub New(config As IConfiguration)
        _Config = config
    End Sub

    ''' <summary>
    ''' Evaluation fills the inherited fields first; GenerateSettings reads them afterwards, so
    ''' swapping these two calls would build settings from the base defaults.
    ''' </summary>
    Public Overrides Function Build() As HostStartupSettings
        EvaluateConfiguration()
        Return GenerateSettings()
    End Function

    Private Sub EvaluateConfiguration()

        Dim debugSection = _Config.GetSection("DebuggingOptions")

        If debugSection IsNot Nothing Then
            EvaluateDebuggingOptions(debugSection)
        End If

        Dim webSection = _Config.GetSection("HostWebSettings")

        If webSection IsNot Nothing Then
            EvaluateHostWebSettings(webSection)
        End If

        ' GetValue(Of Boolean) yields False for a missing key, so each of these options is off
        ' unless the configuration sets it to true.
        _NoHistory = _Config.GetValue(Of Boolean)("DisableHistory")
        _LocalIni = _Config.GetValue(Of Boolean)("UseLocalIni")
        _Silent = _Config.GetValue(Of Boolean)("Silent")
        ' Either spelling of the key enables the option; if both are present, one true value is
        ' enough.
        _IgnoreDBMismatch = _Config.GetValue(Of Boolean)("IgnoreDBMissmatch") OrElse
                            _Config.GetValue(Of Boolean)("IgnoreDBMismatch")
    End Sub

    Private Sub EvaluateDebuggingOptions(section As IConfigurationSection)
        ' Each key set to true adds its flags to the global debug mode, and false or missing keys
        ' add nothing. For example, Debug and KNX true give GENERAL Or IO_KNX. "Console" adds two
        ' flags at once.
        CheckForDebugOptionSetFlag(section, "Debug", DebugModule.GENERAL)
        CheckForDebugOptionSetFlag(section, "Console", DebugModule.SHOWCONSOLE Or DebugModule.CONSOLEONLY)
        CheckForDebugOptionSetFlag(section, "Macros", DebugModule.SHOWMAKROS)
        CheckForDebugOptionSetFlag(section, "TA", DebugModule.IO_TA)
        CheckForDebugOptionSetFlag(section, "TAUDPRead", DebugModule.IO_TAUDPREAD)
        CheckForDebugOptionSetFlag(section, "TAUDPWrite", DebugModule.IO_TAUDPWRITE)
        CheckForDebugOptionSetFlag(section, "TACGIRead", DebugModule.IO_TACGIREAD)
        CheckForDebugOptionSetFlag(section, "KNX", DebugModule.IO_KNX)
        CheckForDebugOptionSetFlag(section, "ModBus", DebugModule.IO_MODBUS)
        CheckForDebugOptionSetFlag(section, "Beckhoff", DebugModule.IO_BECKHOFF)
        CheckForDebugOptionSetFlag(section, "BACNet", DebugModule.IO_BACNET)
        CheckForDebugOptionSetFlag(section, "UDP", DebugModule.UDP)
        CheckForDebugOptionSetFlag(section, "DBStack", DebugModule.DBSTACK)
    End Sub

    Private Sub CheckForDebugOptionSetFlag(section As IConfigurationSection, settingsFlag As String, debugModule As DebugModule)
        Dim debugOptionSet = section.GetValue(Of Boolean)(settingsFlag)

        ' A false or missing flag leaves the accumulated mode unchanged.
        If Not debugOptionSet Then
            Exit Sub
        End If

        SetGlobalDebugFlag(debugModule)
    End Sub

    Private Sub SetGlobalDebugFlag(debugModule As DebugModule)
        ' Bitwise Or only adds bits, so options can turn flags on but never clear bits set
        ' earlier.
        _GlobalDebugMode = _GlobalDebugMode Or debugModule
    End Sub

    Private Sub EvaluateHostWebSettings(section As IConfigurationSection)
        Dim ipString = section.GetValue(Of String)("IP")
        Dim portNumber = section.GetValue(Of Integer)("Port")
        Dim bindingIPs = section.GetSection("BindingIPs").Get(Of List(Of String))()

        ' A blank IP or a port of 0 (also the result for a missing port) keeps the base class
        ' default.
        If Not String.IsNullOrWhiteSpace(ipString) Then
            _WebIP = ipString
        End If

        If portNumber <> 0 Then
            _WebPort = portNumber
        End If

        If bindingIPs IsNot Nothing Then
            ' The list is flattened into one pipe-separated string, so ["a","b"] becomes "a|b".
            _BindingIPs = String.Join("|"c, bindingIPs)
        End If
    End Sub

End Class
