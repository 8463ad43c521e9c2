' Holds the host's startup settings and copies them into module-wide properties that the rest of
' the library reads. InitSettingProperties takes plain switches straight from Settings and derives
' each debug Boolean by masking Settings.GlobalDebugMode with a DebugModule flag through
' IsDebugFlagSet. It must therefore run after Settings has been filled. The properties are
' snapshots and do not follow later changes to Settings. SetCacheProperties copies the binding IPs
' into a given cache in the same way.
Imports SiMon_Classes
Imports SiMon_Classes.SiMonModule

Public Module HostSettings

    Public Property Settings As New HostStartupSettings 'Simon local startup settings

    Public Sub InitSettingProperties()

        DebuggerVersion = IsDebugFlagSet(DebugModule.GENERAL)
        GlobalDebugMode = Settings.GlobalDebugMode
        DebugCallVS = Settings.CallVS
        DisableHistory = Settings.NoHistory
        SearchLocalIni = Settings.LocalIni
        SilentMode = Settings.Silent

        IgnoreDBVersionMismatch = Settings.IgnoreDBMismatch

        'IO module Debug levels
        DebugMQTT = IsDebugFlagSet(DebugModule.IO_MQTT)
        DebugBACnet = IsDebugFlagSet(DebugModule.IO_BACNET)
        DebugBeckhoff = IsDebugFlagSet(DebugModule.IO_BECKHOFF)
        DebugDBStack = IsDebugFlagSet(DebugModule.DBSTACK)
        DebugKNX = IsDebugFlagSet(DebugModule.IO_KNX)
        DebugModBus = IsDebugFlagSet(DebugModule.IO_MODBUS)
        DebugShowConsole = IsDebugFlagSet(DebugModule.SHOWCONSOLE)
        DebugShowMacros = IsDebugFlagSet(DebugModule.SHOWMAKROS)
        DebugTA = IsDebugFlagSet(DebugModule.IO_TA)
        DebugTACGIREAD = IsDebugFlagSet(DebugModule.IO_TACGIREAD)
        DebugTAUDPREAD = IsDebugFlagSet(DebugModule.IO_TAUDPREAD)
        DebugTAUDPWRITE = IsDebugFlagSet(DebugModule.IO_TAUDPWRITE)

        DebugUDP = IsDebugFlagSet(DebugModule.UDP)
    End Sub

    Public Sub SetCacheProperties(cache As clsCache)
        cache.BindingIPs = Settings.BindingIPs
    End Sub

    Public Property GlobalVersionNumber As Version
    Public Property DebuggerVersion As Boolean
    Public Property GlobalDebugMode As Long
    Public Property DisableHistory As Boolean
    Public Property SearchLocalIni As Boolean
    Public Property SilentMode As Boolean
    Public Property IgnoreDBVersionMismatch As Boolean

    'All IO module Debug levels
    Public Property DebugMQTT As Boolean
    Public Property DebugBACnet As Boolean
    Public Property DebugBeckhoff As Boolean
    Public Property DebugCallVS As Boolean
    Public Property DebugDBStack As Boolean
    Public Property DebugKNX As Boolean
    Public Property DebugModBus As Boolean
    Public Property DebugShowConsole As Boolean
    Public Property DebugShowMacros As Boolean
    Public Property DebugTA As Boolean
    Public Property DebugTACGIREAD As Boolean
    Public Property DebugTAUDPREAD As Boolean
    Public Property DebugTAUDPWRITE As Boolean

    Public Property DebugUDP As Boolean

    Friend Function IsDebugFlagSet(flagToCheck As DebugModule) As Boolean
        ' Every bit of flagToCheck must be present: with GlobalDebugMode 6 and a flag of 2, 6 And
        ' 2 gives 2, so the result is True, and a zero flag always yields True.
        Dim result As Boolean = (Settings.GlobalDebugMode And flagToCheck) = flagToCheck
        Return result
    End Function

    Friend Function IsAnyFileFlagSet(setFlags As DebugModule) As Boolean
        ' Masking with -5 clears only the bit of value 4, so 4 gives 0 and False while 6 gives 2
        ' and True, and a value with the sign bit set stays negative and gives False.
        Dim result As Boolean = (CInt(setFlags) And -5) > 0
        Return result
    End Function

    ''' <summary>
    ''' Same all-bits test as IsDebugFlagSet, but against the given set instead of the global mode.
    ''' </summary>
    Friend Function AreFlagsSet(setFlags As DebugModule, flagToCheck As DebugModule) As Boolean
        Dim result As Boolean = (setFlags And flagToCheck) = flagToCheck
        Return result
    End Function

End Module
