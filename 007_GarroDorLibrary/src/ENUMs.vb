''' <summary>
''' HostTimeType names the time parts from year down to millisecond, plus date, clock-time and tick
''' forms, in the same order as IHostTimeService's DK properties. DebugModule values are distinct
''' powers of two, so they combine with Or, e.g. IO_MQTT Or UDP = 131072 + 2048 = 133120.
''' </summary>
Public Enum HostTimeType
    Jahr
    Monat
    Tag
    Stunde
    Minute
    Sekunde
    Millisekunde
    Datum
    UhrzeitMinute
    UhrzeitSekunde
    Ticks
    MinutenTicks
End Enum

Public Enum DebugModule
    NONE = 0
    GENERAL = 1
    SHOWMAKROS = 2
    SHOWCONSOLE = 4
    IO_MODBUS = 8
    IO_BECKHOFF = 16
    IO_BACNET = 32
    IO_TA = 64
    IO_KNX = 128
    IO_TAUDPREAD = 256
    IO_TAUDPWRITE = 512
    IO_TACGIREAD = 1024
    UDP = 2048
    IO_PLACEHOLDER_B = 4096
    IO_PLACEHOLDER_C = 8192
    IO_PLACEHOLDER_D = 16384
    IO_PLACEHOLDER_E = 32768
    DBSTACK = 65536
    IO_MQTT = 131072
    DC = 262144
    CONSOLEONLY = 524288
End Enum
