' Log severity levels from Trace to Fatal, with implicit values 0 to 5. Each level carries a
' three-letter EnumShortcut code and a lowercase Description text.
Imports System.ComponentModel
Imports SiMon_Classes

Public Enum PushLogLevel
    <EnumShortcut("TRC")>
    <Description("trace")>
    Trace

    <EnumShortcut("DBG")>
    <Description("debug")>
    Debug

    <EnumShortcut("INF")>
    <Description("info")>
    Info

    <EnumShortcut("WRN")>
    <Description("warning")>
    Warning

    <EnumShortcut("ERR")>
    <Description("error")>
    [Error]

    <EnumShortcut("FTL")>
    <Description("fatal")>
    Fatal
End Enum
