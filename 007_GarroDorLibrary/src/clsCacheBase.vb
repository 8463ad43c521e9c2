' Builds the host's built-in system data points and registers them in the data-point cache. Most
' are plain clsDataKonfig objects created in memory: each is stored in a class field and passed to
' DKCacheAdd. The others go through addRealDataKonfig and are then read back from
' NewDKCacheDictionary by name to fill their fields. Several of the read-back points get
' xNetDKChanged attached to ValueChanged, and that handler only logs the change. Every read-back
' must come after the add that creates its name, and every time-based value is taken once, when
' the method runs.
Option Strict On
Option Explicit On

Imports SiMon_Classes

Partial Public Class clsCache
    Inherits clsCacheBase
    ''' <summary>
    ''' Takes no arguments and returns nothing; its effect is the class fields it assigns plus
    ''' whatever DKCacheAdd and addRealDataKonfig record. Each field holds the same object that was
    ''' handed to the cache call, so later code can reach a point through the field without a
    ''' lookup. The blocks are independent except for the read-backs, which must follow their own
    ''' addRealDataKonfig call. Only the blocks wrapped in Try are protected, so an exception
    ''' anywhere else ends the method and skips every registration after it.
    ''' </summary>
    Public Sub LoadCacheAddSystemDKs()
        '----------------RealDatakonfig hier einfügen:
        '    add the following Datakonfigs directly to the cache
        '    key: DK-Name like '@...'; Bez: Beschreibung' lastvalue checked
        '-------------------------------

        xNetDKDateTime = New clsDataKonfig
        ' Every point built by hand in this method gets ID -999 and 0 for ToRefresh and history.
        ' The ID therefore never tells two of them apart, and the lookups in this method go by
        ' name instead.
        xNetDKDateTime.ID = -999
        xNetDKDateTime.ToRefresh = 0
        xNetDKDateTime.history = 0
        xNetDKDateTime.Bez = "DateTime"
        ' The leading @ is part of the name itself; the lookups later in this method pass the full
        ' string, for example "@ActivityLog", not the bare word.
        xNetDKDateTime.sName = "@DateTime" 'lokaler DK-Name" stellvertretend für das Datum so wie es hier in diesem DK-Namen eingestellt ist z.B. '@Datum', '@Minute', '@Uhrzeit'
        ' DateTime.Now.ToString uses the current culture's general date and time format, so the
        ' stored text differs between machines with different regional settings.
        xNetDKDateTime.lastvaluetext = DateTime.Now.ToString 'lastvalue" der Wert zu dem Zeitpunkt
        ' In this method valuetyp always matches the lastvalue field that was filled:
        ' lastvaluetext goes with _String, lastvalueint with _Integer, lastvaluebool with _Bool
        ' and lastvaluenumeric with _Numeric. Keep that pairing when adding a point.
        xNetDKDateTime.valuetyp = clsDataKonfig.DataKonfigTyp._String
        ' Every DKCacheAdd call in this method passes False as its second argument.
        DKCacheAdd(xNetDKDateTime, False)


        xNetDKToggleWebsocketPush = New clsDataKonfig
        xNetDKToggleWebsocketPush.ID = -999
        xNetDKToggleWebsocketPush.ToRefresh = 0
        xNetDKToggleWebsocketPush.history = 0
        xNetDKToggleWebsocketPush.Bez = "Toggle websocket push"
        xNetDKToggleWebsocketPush.sName = "@ToggleWebsocketPush"
        ' Boolean points hold 1 or 0 in lastvaluebool, not True or False; this one starts at 1.
        xNetDKToggleWebsocketPush.lastvaluebool = 1
        xNetDKToggleWebsocketPush.valuetyp = clsDataKonfig.DataKonfigTyp._Bool

        DKCacheAdd(xNetDKToggleWebsocketPush, False)


        xNetDKJahr = New clsDataKonfig
        xNetDKJahr.ID = -999
        xNetDKJahr.ToRefresh = 0
        xNetDKJahr.history = 0
        xNetDKJahr.Bez = "Jahr"
        xNetDKJahr.sName = "@Jahr"
        ' Year, month, day, hour, minute, second and millisecond are each read from a separate
        ' DateTime.Now call. A run that crosses a boundary, for example from 23:59:59.999 to
        ' 00:00:00.000, can therefore store parts taken from two different moments.
        xNetDKJahr.lastvalueint = DateTime.Now.Year
        xNetDKJahr.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        DKCacheAdd(xNetDKJahr, False)


        xNetDKPush = New clsDataKonfig
        xNetDKPush.ID = -999
        xNetDKPush.ToRefresh = 0
        xNetDKPush.history = 0
        xNetDKPush.Bez = "Push"
        ' Unlike most points here, this name has no leading @, so any lookup must use "Push"
        ' exactly. The same holds for the three error counters and xNetDKSiMonAlert.
        xNetDKPush.sName = "Push"
        xNetDKPush.lastvaluetext = ""
        xNetDKPush.valuetyp = clsDataKonfig.DataKonfigTyp._String
        DKCacheAdd(xNetDKPush, False)


        xNetDKMonat = New clsDataKonfig
        xNetDKMonat.ID = -999
        xNetDKMonat.ToRefresh = 0
        xNetDKMonat.history = 0
        xNetDKMonat.Bez = "Monat"
        xNetDKMonat.sName = "@Monat"
        ' The ranges follow DateTime: month 1 to 12, day 1 to 31, hour 0 to 23, minute and second
        ' 0 to 59.
        xNetDKMonat.lastvalueint = DateTime.Now.Month
        xNetDKMonat.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        DKCacheAdd(xNetDKMonat, False)


        xNetDKTag = New clsDataKonfig
        xNetDKTag.ID = -999
        xNetDKTag.ToRefresh = 0
        xNetDKTag.history = 0
        xNetDKTag.Bez = "Tag"
        xNetDKTag.sName = "@Tag"
        xNetDKTag.lastvalueint = DateTime.Now.Day
        xNetDKTag.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        DKCacheAdd(xNetDKTag, False)

        xNetDKStunde = New clsDataKonfig
        xNetDKStunde.ID = -999
        xNetDKStunde.ToRefresh = 0
        xNetDKStunde.history = 0
        xNetDKStunde.Bez = "Stunde"
        xNetDKStunde.sName = "@Stunde"
        xNetDKStunde.lastvalueint = DateTime.Now.Hour
        xNetDKStunde.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        DKCacheAdd(xNetDKStunde, False)


        xNetDKMinute = New clsDataKonfig
        xNetDKMinute.ID = -999
        xNetDKMinute.ToRefresh = 0
        xNetDKMinute.history = 0
        xNetDKMinute.Bez = "Minute"
        xNetDKMinute.sName = "@Minute"
        xNetDKMinute.lastvalueint = DateTime.Now.Minute
        xNetDKMinute.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        DKCacheAdd(xNetDKMinute, False)


        xNetDKSekunde = New clsDataKonfig
        xNetDKSekunde.ID = -999
        xNetDKSekunde.ToRefresh = 0
        xNetDKSekunde.history = 0
        xNetDKSekunde.Bez = "Sekunde"
        xNetDKSekunde.sName = "@Sekunde"
        xNetDKSekunde.lastvalueint = DateTime.Now.Second
        xNetDKSekunde.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        DKCacheAdd(xNetDKSekunde, False)


        xNetDK100Ms = New clsDataKonfig
        xNetDK100Ms.ID = -999
        xNetDK100Ms.ToRefresh = 0
        xNetDK100Ms.history = 0
        xNetDK100Ms.Bez = "100Ms"
        xNetDK100Ms.sName = "@100Ms"
        ' Stores the millisecond part of the current time, 0 to 999, under this name with no
        ' scaling. At 0.457 s past the second the stored value is 457.
        xNetDK100Ms.lastvalueint = DateTime.Now.Millisecond
        xNetDK100Ms.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        DKCacheAdd(xNetDK100Ms, False)


        xNetDKDatum = New clsDataKonfig
        xNetDKDatum.ID = -999
        xNetDKDatum.ToRefresh = 0
        xNetDKDatum.history = 0
        xNetDKDatum.Bez = "Datum"
        xNetDKDatum.sName = "@Datum"
        ' Date.Now.Date sets the time part to midnight. CStr of a Date whose time is midnight
        ' gives only the date, in the current culture's short date format.
        xNetDKDatum.lastvaluetext = CStr(Date.Now.Date)
        xNetDKDatum.valuetyp = clsDataKonfig.DataKonfigTyp._String
        DKCacheAdd(xNetDKDatum, False)


        xNetDKUhrzeitSekunde = New clsDataKonfig
        xNetDKUhrzeitSekunde.ID = -999
        xNetDKUhrzeitSekunde.ToRefresh = 0
        xNetDKUhrzeitSekunde.history = 0
        xNetDKUhrzeitSekunde.Bez = "UhrzeitSekunde"
        xNetDKUhrzeitSekunde.sName = "@UhrzeitSekunde"
        ' ToLongTimeString and ToShortTimeString follow the current culture; the long form
        ' includes seconds, and the short form stops at minutes.
        xNetDKUhrzeitSekunde.lastvaluetext = DateTime.Now.ToLongTimeString
        xNetDKUhrzeitSekunde.valuetyp = clsDataKonfig.DataKonfigTyp._String
        DKCacheAdd(xNetDKUhrzeitSekunde, False)


        xNetDKUhrzeitMinute = New clsDataKonfig
        xNetDKUhrzeitMinute.ID = -999
        xNetDKUhrzeitMinute.ToRefresh = 0
        xNetDKUhrzeitMinute.history = 0
        xNetDKUhrzeitMinute.Bez = "UhrzeitMinute"
        xNetDKUhrzeitMinute.sName = "@UhrzeitMinute"
        xNetDKUhrzeitMinute.lastvaluetext = DateTime.Now.ToShortTimeString
        xNetDKUhrzeitMinute.valuetyp = clsDataKonfig.DataKonfigTyp._String
        DKCacheAdd(xNetDKUhrzeitMinute, False)


        xNetDKTicks = New clsDataKonfig
        xNetDKTicks.ID = -999
        xNetDKTicks.ToRefresh = 0
        xNetDKTicks.history = 0
        xNetDKTicks.Bez = "Ticks"
        xNetDKTicks.sName = "@Ticks"
        ' Ticks is a Long counting 100-nanosecond intervals since DateTime.MinValue. With Option
        ' Strict On this assignment compiles only because lastvalueint is wide enough for a Long.
        xNetDKTicks.lastvalueint = DateTime.Now.Ticks
        xNetDKTicks.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        DKCacheAdd(xNetDKTicks, False)


        xNetDKTicksMinuten = New clsDataKonfig
        xNetDKTicksMinuten.ID = -999
        xNetDKTicksMinuten.ToRefresh = 0
        xNetDKTicksMinuten.history = 0
        xNetDKTicksMinuten.Bez = "TicksMinuten"
        xNetDKTicksMinuten.sName = "@TicksMinuten"
        ' One minute is 600,000,000 ticks. For a tick count of 3,300,000,000, TotalMinutes is 5.5,
        ' Fix cuts it to 5 and CLng stores 5. Ticks are never negative, so Fix gives the same
        ' result as rounding down.
        xNetDKTicksMinuten.lastvalueint = CLng(Fix(TimeSpan.FromTicks(DateTime.Now.Ticks).TotalMinutes))
        xNetDKTicksMinuten.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        DKCacheAdd(xNetDKTicksMinuten, False)


        xNetDKOnStartUp = New clsDataKonfig
        xNetDKOnStartUp.ID = -999
        xNetDKOnStartUp.ToRefresh = 0
        xNetDKOnStartUp.history = 0
        xNetDKOnStartUp.Bez = "OnStartUp"
        xNetDKOnStartUp.sName = "@OnStartUp"
        ' All five OnStartUp points are Integer points that start at 0. They differ only in the
        ' suffix of their name and Bez.
        xNetDKOnStartUp.lastvalueint = 0
        xNetDKOnStartUp.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        DKCacheAdd(xNetDKOnStartUp, False)


        xNetDKOnStartUp10 = New clsDataKonfig
        xNetDKOnStartUp10.ID = -999
        xNetDKOnStartUp10.ToRefresh = 0
        xNetDKOnStartUp10.history = 0
        xNetDKOnStartUp10.Bez = "OnStartUp+10"
        xNetDKOnStartUp10.sName = "@OnStartUp+10"
        xNetDKOnStartUp10.lastvalueint = 0
        xNetDKOnStartUp10.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        DKCacheAdd(xNetDKOnStartUp10, False)


        xNetDKOnStartUp30 = New clsDataKonfig
        xNetDKOnStartUp30.ID = -999
        xNetDKOnStartUp30.ToRefresh = 0
        xNetDKOnStartUp30.history = 0
        xNetDKOnStartUp30.Bez = "OnStartUp+30"
        xNetDKOnStartUp30.sName = "@OnStartUp+30"
        xNetDKOnStartUp30.lastvalueint = 0
        xNetDKOnStartUp30.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        DKCacheAdd(xNetDKOnStartUp30, False)


        xNetDKOnStartUp60 = New clsDataKonfig
        xNetDKOnStartUp60.ID = -999
        xNetDKOnStartUp60.ToRefresh = 0
        xNetDKOnStartUp60.history = 0
        xNetDKOnStartUp60.Bez = "OnStartUp+60"
        xNetDKOnStartUp60.sName = "@OnStartUp+60"
        xNetDKOnStartUp60.lastvalueint = 0
        xNetDKOnStartUp60.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        DKCacheAdd(xNetDKOnStartUp60, False)


        xNetDKOnStartUp300 = New clsDataKonfig
        xNetDKOnStartUp300.ID = -999
        xNetDKOnStartUp300.ToRefresh = 0
        xNetDKOnStartUp300.history = 0
        xNetDKOnStartUp300.Bez = "OnStartUp+300"
        xNetDKOnStartUp300.sName = "@OnStartUp+300"
        xNetDKOnStartUp300.lastvalueint = 0
        xNetDKOnStartUp300.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        DKCacheAdd(xNetDKOnStartUp300, False)

        xNetDKHostStatus = New clsDataKonfig
        xNetDKHostStatus.ID = -999
        xNetDKHostStatus.ToRefresh = 0
        xNetDKHostStatus.history = 0
        xNetDKHostStatus.Bez = "HostStatus"
        xNetDKHostStatus.sName = "@HostStatus"
        xNetDKHostStatus.lastvaluebool = 1 'Service should be running without dbaccess (depending on access mode)
        xNetDKHostStatus.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
        DKCacheAdd(xNetDKHostStatus, False)

        'UserPropertyChanged
        xNetDKUserPropertyChanged = New clsDataKonfig
        ' The lastvaluetext starts as an empty string.
        xNetDKUserPropertyChanged.ID = -999
        xNetDKUserPropertyChanged.ToRefresh = 0
        xNetDKUserPropertyChanged.history = 0
        xNetDKUserPropertyChanged.Bez = "UserPropertyChanged"
        xNetDKUserPropertyChanged.sName = "@UserPropertyChanged"
        xNetDKUserPropertyChanged.lastvaluetext = ""
        xNetDKUserPropertyChanged.valuetyp = clsDataKonfig.DataKonfigTyp._String
        DKCacheAdd(xNetDKUserPropertyChanged, False)

        'xNetDKAllowIOs
        xNetDKAllowIOs = New clsDataKonfig
        xNetDKAllowIOs.ID = -999
        xNetDKAllowIOs.ToRefresh = 0
        xNetDKAllowIOs.history = 0
        xNetDKAllowIOs.Bez = "xNetDKAllowIOs"
        xNetDKAllowIOs.sName = "@xNetDKAllowIOs"
        ' Starts at 1. Its Bez and sName reuse the field name instead of a short label.
        xNetDKAllowIOs.lastvaluebool = 1
        xNetDKAllowIOs.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
        DKCacheAdd(xNetDKAllowIOs, False)


        xNetDKWartungAll = New clsDataKonfig
        xNetDKWartungAll.ID = -999
        xNetDKWartungAll.ToRefresh = 0
        xNetDKWartungAll.history = 0
        xNetDKWartungAll.Bez = "WartungAll"
        xNetDKWartungAll.sName = "@WartungAll"
        ' The four Wartung points are all Boolean and all start at 0.
        xNetDKWartungAll.lastvaluebool = 0
        xNetDKWartungAll.valuetyp = clsDataKonfig.DataKonfigTyp._Bool

        DKCacheAdd(xNetDKWartungAll, False)


        xNetDKWartungRegeln = New clsDataKonfig
        xNetDKWartungRegeln.ID = -999
        xNetDKWartungRegeln.ToRefresh = 0
        xNetDKWartungRegeln.history = 0
        xNetDKWartungRegeln.Bez = "WartungRegeln"
        xNetDKWartungRegeln.sName = "@WartungRegeln"
        xNetDKWartungRegeln.lastvaluebool = 0
        xNetDKWartungRegeln.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
        DKCacheAdd(xNetDKWartungRegeln, False)


        xNetDKWartungMacros = New clsDataKonfig
        xNetDKWartungMacros.ID = -999
        xNetDKWartungMacros.ToRefresh = 0
        xNetDKWartungMacros.history = 0
        xNetDKWartungMacros.Bez = "WartungMacros"
        xNetDKWartungMacros.sName = "@WartungMacros"
        xNetDKWartungMacros.lastvaluebool = 0
        xNetDKWartungMacros.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
        DKCacheAdd(xNetDKWartungMacros, False)


        xNetDKWartungFormeln = New clsDataKonfig
        xNetDKWartungFormeln.ID = -999
        xNetDKWartungFormeln.ToRefresh = 0
        xNetDKWartungFormeln.history = 0
        xNetDKWartungFormeln.Bez = "WartungFormeln"
        xNetDKWartungFormeln.sName = "@WartungFormeln"
        xNetDKWartungFormeln.lastvaluebool = 0
        xNetDKWartungFormeln.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
        DKCacheAdd(xNetDKWartungFormeln, False)


        'xNetDKRedundanzIsMaster:

        xNetDKRedundanzIsMaster = New clsDataKonfig
        xNetDKRedundanzIsMaster.ID = -999
        xNetDKRedundanzIsMaster.ToRefresh = 0
        xNetDKRedundanzIsMaster.history = 0
        xNetDKRedundanzIsMaster.Bez = "RedundanzIsMaster"
        xNetDKRedundanzIsMaster.sName = "@RedundanzIsMaster"
        ' Starts at 0.
        xNetDKRedundanzIsMaster.lastvaluebool = 0
        xNetDKRedundanzIsMaster.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
        DKCacheAdd(xNetDKRedundanzIsMaster, False)

        xNetDKBWCountFormeln = New clsDataKonfig
        xNetDKBWCountFormeln.ID = -999
        xNetDKBWCountFormeln.ToRefresh = 0
        xNetDKBWCountFormeln.history = 0
        xNetDKBWCountFormeln.Bez = "BWCountFormeln"
        xNetDKBWCountFormeln.sName = "@BWCountFormeln"
        ' The three BWCount counters, the UDP list count and the DB stack count all start at 0.
        xNetDKBWCountFormeln.lastvalueint = 0
        xNetDKBWCountFormeln.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        DKCacheAdd(xNetDKBWCountFormeln, False)

        xNetDKBWCountMacros = New clsDataKonfig
        xNetDKBWCountMacros.ID = -999
        xNetDKBWCountMacros.ToRefresh = 0
        xNetDKBWCountMacros.history = 0
        xNetDKBWCountMacros.Bez = "BWCountMacros"
        xNetDKBWCountMacros.sName = "@BWCountMacros"
        xNetDKBWCountMacros.lastvalueint = 0
        xNetDKBWCountMacros.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        DKCacheAdd(xNetDKBWCountMacros, False)


        xNetDKBWCountRegeln = New clsDataKonfig
        xNetDKBWCountRegeln.ID = -999
        xNetDKBWCountRegeln.ToRefresh = 0
        xNetDKBWCountRegeln.history = 0
        xNetDKBWCountRegeln.Bez = "BWCountRegeln"
        xNetDKBWCountRegeln.sName = "@BWCountRegeln"
        xNetDKBWCountRegeln.lastvalueint = 0
        xNetDKBWCountRegeln.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        DKCacheAdd(xNetDKBWCountRegeln, False)


        xNetDKUDPListCount = New clsDataKonfig
        xNetDKUDPListCount.ID = -999
        xNetDKUDPListCount.ToRefresh = 0
        xNetDKUDPListCount.history = 0
        xNetDKUDPListCount.Bez = "UDPListCountHost"
        xNetDKUDPListCount.sName = "@UDPListCountHost"
        xNetDKUDPListCount.lastvalueint = 0
        xNetDKUDPListCount.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        DKCacheAdd(xNetDKUDPListCount, False)

        xNetDKDBStackCount = New clsDataKonfig
        xNetDKDBStackCount.ID = -999
        xNetDKDBStackCount.ToRefresh = 0
        xNetDKDBStackCount.history = 0
        xNetDKDBStackCount.Bez = "DBStackCount"
        xNetDKDBStackCount.sName = "@DBStackCount"
        xNetDKDBStackCount.lastvalueint = 0
        xNetDKDBStackCount.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        DKCacheAdd(xNetDKDBStackCount, False)

        xNetDKRegelFehler = New clsDataKonfig
        xNetDKRegelFehler.ID = -999
        xNetDKRegelFehler.ToRefresh = 0
        xNetDKRegelFehler.history = 0
        xNetDKRegelFehler.Bez = "FehlerRegel"
        xNetDKRegelFehler.sName = "FehlerRegel"
        xNetDKRegelFehler.lastvalueint = 0
        xNetDKRegelFehler.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        ' FilterOUT is set to 1 on exactly five points: the three error counters,
        ' @HostAssemblyVersion and @TimerDateRun. Every other point keeps whatever value
        ' clsDataKonfig gives FilterOUT by default.
        xNetDKRegelFehler.FilterOUT = 1
        DKCacheAdd(xNetDKRegelFehler, False)

        xNetDKMacroFehler = New clsDataKonfig
        xNetDKMacroFehler.ID = -999
        xNetDKMacroFehler.ToRefresh = 0
        xNetDKMacroFehler.history = 0
        xNetDKMacroFehler.Bez = "FehlerMacro"
        xNetDKMacroFehler.sName = "FehlerMacro"
        xNetDKMacroFehler.lastvalueint = 0
        xNetDKMacroFehler.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        xNetDKMacroFehler.FilterOUT = 1
        DKCacheAdd(xNetDKMacroFehler, False)

        xNetDKFormelFehler = New clsDataKonfig
        xNetDKFormelFehler.ID = -999
        xNetDKFormelFehler.ToRefresh = 0
        xNetDKFormelFehler.history = 0
        xNetDKFormelFehler.Bez = "FehlerFormel"
        xNetDKFormelFehler.sName = "FehlerFormel"
        xNetDKFormelFehler.lastvalueint = 0
        xNetDKFormelFehler.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
        xNetDKFormelFehler.FilterOUT = 1
        DKCacheAdd(xNetDKFormelFehler, False)

        ' GetExecutingAssembly returns the assembly that contains this code, which is not
        ' necessarily the program's entry executable. Version.ToString yields the version's four
        ' dot-separated parts.
        Dim hostAssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
        xNetDKHostAssemblyVersion = New clsDataKonfig
        xNetDKHostAssemblyVersion.ID = -999
        xNetDKHostAssemblyVersion.ToRefresh = 0
        xNetDKHostAssemblyVersion.history = 0
        xNetDKHostAssemblyVersion.Bez = "HostAssemblyVersion"
        xNetDKHostAssemblyVersion.sName = "@HostAssemblyVersion"
        xNetDKHostAssemblyVersion.lastvaluetext = hostAssemblyVersion
        xNetDKHostAssemblyVersion.valuetyp = clsDataKonfig.DataKonfigTyp._String
        xNetDKHostAssemblyVersion.FilterOUT = 1
        DKCacheAdd(xNetDKHostAssemblyVersion, False)


        ''''=======================Ausgabedebug von bestimmten Funktionen

        ' The settings are Boolean, but lastvaluebool takes 1 or 0. The If maps True to 1. A plain
        ' CInt(True) would give -1 in VB, and Option Strict On would not allow the Boolean to be
        ' assigned directly. Each debug point below follows the same rule.
        xNetDKDebuggerVersion = New clsDataKonfig
        xNetDKDebuggerVersion.ID = -999
        xNetDKDebuggerVersion.ToRefresh = 0
        xNetDKDebuggerVersion.history = 0
        xNetDKDebuggerVersion.Bez = "DebuggerVersion"
        xNetDKDebuggerVersion.sName = "@DebuggerVersion"
        xNetDKDebuggerVersion.lastvaluebool = If(HostSettings.DebuggerVersion = True, 1, 0)
        xNetDKDebuggerVersion.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
        DKCacheAdd(xNetDKDebuggerVersion, False)

        xNetDKDebuggerShowMacros = New clsDataKonfig
        xNetDKDebuggerShowMacros.ID = -999
        xNetDKDebuggerShowMacros.ToRefresh = 0
        xNetDKDebuggerShowMacros.history = 0
        xNetDKDebuggerShowMacros.Bez = "DebuggerShowMacros"
        xNetDKDebuggerShowMacros.sName = "@DebuggerShowMacros"
        xNetDKDebuggerShowMacros.lastvaluebool = If(HostSettings.DebugShowMacros = True, 1, 0)
        xNetDKDebuggerShowMacros.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
        DKCacheAdd(xNetDKDebuggerShowMacros, False)

        xNetDKDebuggerTA = New clsDataKonfig
        xNetDKDebuggerTA.ID = -999
        xNetDKDebuggerTA.ToRefresh = 0
        xNetDKDebuggerTA.history = 0
        xNetDKDebuggerTA.Bez = "DebuggerTA"
        xNetDKDebuggerTA.sName = "@DebuggerTA"
        xNetDKDebuggerTA.lastvaluebool = If(HostSettings.DebugTA = True, 1, 0)
        xNetDKDebuggerTA.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
        DKCacheAdd(xNetDKDebuggerTA, False)


        xNetDKDebuggerKNX = New clsDataKonfig
        xNetDKDebuggerKNX.ID = -999
        xNetDKDebuggerKNX.ToRefresh = 0
        xNetDKDebuggerKNX.history = 0
        xNetDKDebuggerKNX.Bez = "DebuggerKNX"
        xNetDKDebuggerKNX.sName = "@DebuggerKNX"
        xNetDKDebuggerKNX.lastvaluebool = If(HostSettings.DebugKNX = True, 1, 0)
        xNetDKDebuggerKNX.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
        DKCacheAdd(xNetDKDebuggerKNX, False)

        xNetDKDebuggerModBus = New clsDataKonfig
        xNetDKDebuggerModBus.ID = -999
        xNetDKDebuggerModBus.ToRefresh = 0
        xNetDKDebuggerModBus.history = 0
        xNetDKDebuggerModBus.Bez = "DebuggerModBus"
        xNetDKDebuggerModBus.sName = "@DebuggerModBus"
        xNetDKDebuggerModBus.lastvaluebool = If(HostSettings.DebugModBus = True, 1, 0)
        xNetDKDebuggerModBus.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
        DKCacheAdd(xNetDKDebuggerModBus, False)

        xNetDKDebuggerDBStack = New clsDataKonfig
        xNetDKDebuggerDBStack.ID = -999
        xNetDKDebuggerDBStack.ToRefresh = 0
        xNetDKDebuggerDBStack.history = 0
        xNetDKDebuggerDBStack.Bez = "DebuggerDBStack"
        xNetDKDebuggerDBStack.sName = "@DebuggerDBStack"
        xNetDKDebuggerDBStack.lastvaluebool = If(HostSettings.DebugDBStack = True, 1, 0)
        xNetDKDebuggerDBStack.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
        DKCacheAdd(xNetDKDebuggerDBStack, False)

        xNetDKDebuggerUDP = New clsDataKonfig
        xNetDKDebuggerUDP.ID = -999
        xNetDKDebuggerUDP.ToRefresh = 0
        xNetDKDebuggerUDP.history = 0
        xNetDKDebuggerUDP.Bez = "DebuggerUDP"
        xNetDKDebuggerUDP.sName = "@DebuggerUDP"
        xNetDKDebuggerUDP.lastvaluebool = If(HostSettings.DebugUDP = True, 1, 0)
        xNetDKDebuggerUDP.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
        DKCacheAdd(xNetDKDebuggerUDP, False)

        xNetDKDebuggerBeckhoff = New clsDataKonfig
        xNetDKDebuggerBeckhoff.ID = -999
        xNetDKDebuggerBeckhoff.ToRefresh = 0
        xNetDKDebuggerBeckhoff.history = 0
        xNetDKDebuggerBeckhoff.Bez = "DebuggerBeckhoff"
        xNetDKDebuggerBeckhoff.sName = "@DebuggerBeckhoff"
        xNetDKDebuggerBeckhoff.lastvaluebool = If(HostSettings.DebugBeckhoff = True, 1, 0)
        xNetDKDebuggerBeckhoff.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
        DKCacheAdd(xNetDKDebuggerBeckhoff, False)

        xNetDKDebuggerBacNet = New clsDataKonfig
        xNetDKDebuggerBacNet.ID = -999
        xNetDKDebuggerBacNet.ToRefresh = 0
        xNetDKDebuggerBacNet.history = 0
        xNetDKDebuggerBacNet.Bez = "DebuggerBacNet"
        xNetDKDebuggerBacNet.sName = "@DebuggerBacNet"
        xNetDKDebuggerBacNet.lastvaluebool = If(HostSettings.DebugBACnet = True, 1, 0)
        xNetDKDebuggerBacNet.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
        DKCacheAdd(xNetDKDebuggerBacNet, False)

        ' Unlike the other debug points, this one is a local variable. After the method returns,
        ' no class field refers to this object.
        Dim xNetDKDebuggerMQTT As New clsDataKonfig
        xNetDKDebuggerMQTT.ID = -999
        xNetDKDebuggerMQTT.ToRefresh = 0
        xNetDKDebuggerMQTT.history = 0
        xNetDKDebuggerMQTT.Bez = "DebuggerMQTT"
        xNetDKDebuggerMQTT.sName = "@DebuggerMQTT"
        xNetDKDebuggerMQTT.lastvaluebool = If(HostSettings.DebugMQTT = True, 1, 0)
        xNetDKDebuggerMQTT.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
        DKCacheAdd(xNetDKDebuggerMQTT, False)

        '#Date-Time-Trigger 
        xNetTimerDateRun = New clsDataKonfig

        xNetTimerDateRun.ID = -999
        xNetTimerDateRun.ToRefresh = 0
        xNetTimerDateRun.history = 0
        xNetTimerDateRun.Bez = "Timer Trigger aktiv ja/nein"
        xNetTimerDateRun.sName = "@TimerDateRun"
        ' Starts at 1, so the flag reads as set as soon as it is registered.
        xNetTimerDateRun.lastvaluebool = 1
        xNetTimerDateRun.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
        xNetTimerDateRun.FilterOUT = 1
        DKCacheAdd(xNetTimerDateRun, False)

        'xNetDKActivityLog:
        NewDKCacheDictionary.TryGetValue("@ActivityLog", xNetDKActivityLog)
        ' The point is looked up first and created only on a miss. If the name is already in
        ' NewDKCacheDictionary, the existing object is kept and assigned to the field. After
        ' addRealDataKonfig the second TryGetValue fills the field, and if that lookup also
        ' misses, the field stays Nothing because a failed TryGetValue writes the default value.
        If PortingFromFramework.IsNothing(xNetDKActivityLog) Then
            ' Every addRealDataKonfig call in this method passes 0, 1, a type, an empty string and
            ' 0 in the same positions; only the name, the text and the type change.
            addRealDataKonfig("@ActivityLog", "", 0, 1, clsDataKonfig.DataKonfigTyp._String, "", 0)
            NewDKCacheDictionary.TryGetValue("@ActivityLog", xNetDKActivityLog)
        End If


        'xNetDKPushIds:
        NewDKCacheDictionary.TryGetValue("@PushTokens", xNetDKPushIds)
        If PortingFromFramework.IsNothing(xNetDKPushIds) Then
            ' Same look-up-then-create pattern, here with a Bez of "PushTokens" filled in.
            addRealDataKonfig("@PushTokens", "PushTokens", 0, 1, clsDataKonfig.DataKonfigTyp._String, "", 0)
            NewDKCacheDictionary.TryGetValue("@PushTokens", xNetDKPushIds)
        End If

        'xNetDKLoggingViewer:
        NewDKCacheDictionary.TryGetValue("@LoggingViewer", xNetDKLoggingViewer)
        If PortingFromFramework.IsNothing(xNetDKLoggingViewer) Then
            addRealDataKonfig("@LoggingViewer", "LoggingViewer", 0, 1, clsDataKonfig.DataKonfigTyp._String, "", 0)
            NewDKCacheDictionary.TryGetValue("@LoggingViewer", xNetDKLoggingViewer)
        End If

        'xNetDKLoggingViewerAktiv:
        NewDKCacheDictionary.TryGetValue("@LoggingViewerAktiv", xNetDKLoggingViewerAktiv)
        If PortingFromFramework.IsNothing(xNetDKLoggingViewerAktiv) Then
            ' The two Aktiv points are created as _Bool; the other logging points are _String.
            addRealDataKonfig("@LoggingViewerAktiv", "LoggingViewerAktiv", 0, 1, clsDataKonfig.DataKonfigTyp._Bool, "", 0)
            NewDKCacheDictionary.TryGetValue("@LoggingViewerAktiv", xNetDKLoggingViewerAktiv)
        End If

        'xNetDKLoggingConfig:
        NewDKCacheDictionary.TryGetValue("@LoggingConfig", xNetDKLoggingConfig)
        If PortingFromFramework.IsNothing(xNetDKLoggingConfig) Then
            addRealDataKonfig("@LoggingConfig", "LoggingConfig", 0, 1, clsDataKonfig.DataKonfigTyp._String, "", 0)
            NewDKCacheDictionary.TryGetValue("@LoggingConfig", xNetDKLoggingConfig)
        End If

        'xNetDKLoggingConfigAktiv:
        NewDKCacheDictionary.TryGetValue("@LoggingConfigAktiv", xNetDKLoggingConfigAktiv)
        If PortingFromFramework.IsNothing(xNetDKLoggingConfigAktiv) Then
            addRealDataKonfig("@LoggingConfigAktiv", "LoggingConfigAktiv", 0, 1, clsDataKonfig.DataKonfigTyp._Bool, "", 0)
            NewDKCacheDictionary.TryGetValue("@LoggingConfigAktiv", xNetDKLoggingConfigAktiv)
        End If


        xNetDKCPUUsage = New clsDataKonfig
        xNetDKCPUUsage.ID = -999
        xNetDKCPUUsage.ToRefresh = 0
        xNetDKCPUUsage.history = 0
        xNetDKCPUUsage.Bez = "CPUUsage"
        xNetDKCPUUsage.sName = "@CPUUsage"
        ' This is the only point in the method that uses lastvaluenumeric and _Numeric.
        xNetDKCPUUsage.lastvaluenumeric = 0
        xNetDKCPUUsage.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric
        DKCacheAdd(xNetDKCPUUsage, False)

        xNetCGIReadxNetSiMon = New clsDataKonfig
        xNetCGIReadxNetSiMon.ID = -999
        xNetCGIReadxNetSiMon.ToRefresh = 0
        xNetCGIReadxNetSiMon.history = 0
        xNetCGIReadxNetSiMon.Bez = "xNetCGIReadxNetSiMon"
        xNetCGIReadxNetSiMon.sName = "@xNetCGIReadxNetSiMon"
        xNetCGIReadxNetSiMon.lastvaluetext = ""
        xNetCGIReadxNetSiMon.valuetyp = clsDataKonfig.DataKonfigTyp._String
        ' The next three text and Boolean points start empty or 0. @xNetViewerDkNotFound is the
        ' exception: it starts with fixed text.
        DKCacheAdd(xNetCGIReadxNetSiMon, False)

        xNetDKCompilerFlags = New clsDataKonfig
        xNetDKCompilerFlags.ID = -999
        xNetDKCompilerFlags.ToRefresh = 0
        xNetDKCompilerFlags.history = 0
        xNetDKCompilerFlags.Bez = "xNetCompilerFlags"
        xNetDKCompilerFlags.sName = "@xNetCompilerFlags"
        xNetDKCompilerFlags.lastvaluetext = ""
        xNetDKCompilerFlags.valuetyp = clsDataKonfig.DataKonfigTyp._String
        DKCacheAdd(xNetDKCompilerFlags, False)

        '#Triggers
        xNetDKCancelMacros = New clsDataKonfig
        xNetDKCancelMacros.ID = -999
        xNetDKCancelMacros.ToRefresh = 0
        xNetDKCancelMacros.history = 0
        xNetDKCancelMacros.Bez = "xNetCancelMacros"
        xNetDKCancelMacros.sName = "@xNetCancelMacros"
        ' The cancel, reload and invoke points start empty or 0 and are registered with
        ' DKCacheAdd, like the other in-memory points.
        xNetDKCancelMacros.lastvaluebool = 0
        xNetDKCancelMacros.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
        DKCacheAdd(xNetDKCancelMacros, False)

        xNetDKCancelSingleMacro = New clsDataKonfig
        xNetDKCancelSingleMacro.ID = -999
        xNetDKCancelSingleMacro.ToRefresh = 0
        xNetDKCancelSingleMacro.history = 0
        xNetDKCancelSingleMacro.Bez = "xNetCancelSingleMacro"
        xNetDKCancelSingleMacro.sName = "@xNetCancelSingleMacro"
        xNetDKCancelSingleMacro.lastvaluetext = ""
        xNetDKCancelSingleMacro.valuetyp = clsDataKonfig.DataKonfigTyp._String
        DKCacheAdd(xNetDKCancelSingleMacro, False)

        xNetDKReloadMacros = New clsDataKonfig
        xNetDKReloadMacros.ID = -999
        xNetDKReloadMacros.ToRefresh = 0
        xNetDKReloadMacros.history = 0
        xNetDKReloadMacros.Bez = "xNetReloadMacros"
        xNetDKReloadMacros.sName = "@xNetReloadMacros"
        xNetDKReloadMacros.lastvaluetext = ""
        xNetDKReloadMacros.valuetyp = clsDataKonfig.DataKonfigTyp._String
        DKCacheAdd(xNetDKReloadMacros, False)

        xNetDKManualMacroInvoke = New clsDataKonfig
        xNetDKManualMacroInvoke.ID = -999
        xNetDKManualMacroInvoke.ToRefresh = 0
        xNetDKManualMacroInvoke.history = 0
        xNetDKManualMacroInvoke.Bez = "xNetManualMacroInvoke"
        xNetDKManualMacroInvoke.sName = "@xNetManualMacroInvoke"
        xNetDKManualMacroInvoke.lastvaluetext = ""
        xNetDKManualMacroInvoke.valuetyp = clsDataKonfig.DataKonfigTyp._String
        DKCacheAdd(xNetDKManualMacroInvoke, False)

        xNetDKViewerDkNotFound = New clsDataKonfig
        xNetDKViewerDkNotFound.ID = -999
        xNetDKViewerDkNotFound.ToRefresh = 0
        xNetDKViewerDkNotFound.history = 0
        xNetDKViewerDkNotFound.Bez = "xNetViewerDkNotFound"
        xNetDKViewerDkNotFound.sName = "@xNetViewerDkNotFound"
        ' Starts with the text "DK NOT FOUND" instead of an empty string.
        xNetDKViewerDkNotFound.lastvaluetext = "DK NOT FOUND"
        xNetDKViewerDkNotFound.valuetyp = clsDataKonfig.DataKonfigTyp._String
        DKCacheAdd(xNetDKViewerDkNotFound, False)

        xNetDKDBStackExecute = New clsDataKonfig
        xNetDKDBStackExecute.ID = -999
        xNetDKDBStackExecute.ToRefresh = 0
        xNetDKDBStackExecute.history = 0
        xNetDKDBStackExecute.Bez = "xNetDBStackExecute"
        xNetDKDBStackExecute.sName = "@xNetDBStackExecute"
        xNetDKDBStackExecute.lastvaluebool = 0
        xNetDKDBStackExecute.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
        DKCacheAdd(xNetDKDBStackExecute, False)

        ' Unlike the @ActivityLog block, this calls addRealDataKonfig without checking first. The
        ' read-back on the next line fills xNetDKMacroImports, or leaves it Nothing on a miss.
        addRealDataKonfig("xNetMacroImports", "", 0, 1, clsDataKonfig.DataKonfigTyp._String, "", 0)
        NewDKCacheDictionary.TryGetValue("xNetMacroImports", xNetDKMacroImports)

        ' These two logon points are created, but no field is assigned and no handler is attached
        ' to them in this method.
        addRealDataKonfig("@UserLogonSuccess", "UserLogonSuccess", 0, 1, clsDataKonfig.DataKonfigTyp._String, "", 0)
        addRealDataKonfig("@UserLogonFailed", "UserLogonFailed", 0, 1, clsDataKonfig.DataKonfigTyp._String, "", 0)

        Try
            ' The Try keeps a failure here from stopping the rest of the registrations. The
            ' exception is logged with LogInfo and then LogError, and the method carries on.
            addRealDataKonfig("xSmartGrid", "", 0, 1, clsDataKonfig.DataKonfigTyp._String, "", 0)
        Catch ex As Exception
            LogInfo("Error on Eventregistration for xSmartGrid")
            LogError(ex)
        End Try

        Try
            addRealDataKonfig("xNetCommandLineExecute", "", 0, 1, clsDataKonfig.DataKonfigTyp._String, "", 0)
            Dim dkCommandLineExecute As clsDataKonfig = Nothing
            NewDKCacheDictionary.TryGetValue("xNetCommandLineExecute", dkCommandLineExecute)
            ' If the lookup missed, dkCommandLineExecute is Nothing and AddHandler throws a
            ' NullReferenceException. The Catch below logs it, so no handler is attached for this
            ' name.
            AddHandler dkCommandLineExecute.ValueChanged, AddressOf xNetDKChanged
        Catch ex As Exception
            LogInfo("Error on Eventregistration for xNetCommandLineExecute")
            LogError(ex)
        End Try


        Try
            addRealDataKonfig("xNetSqlExecute", "", 0, 1, clsDataKonfig.DataKonfigTyp._String, "", 0)
            Dim dkSqlExecute As clsDataKonfig = Nothing
            NewDKCacheDictionary.TryGetValue("xNetSqlExecute", dkSqlExecute)
            ' Same behaviour as the block above: a missed lookup leads to an exception in
            ' AddHandler, which is logged, and the method continues.
            AddHandler dkSqlExecute.ValueChanged, AddressOf xNetDKChanged
        Catch ex As Exception
            LogInfo("Error on Eventregistration for xNetSqlExecute")
            LogError(ex)
        End Try

        addRealDataKonfig("xNetMacroEditorConfig", "", 0, 1, clsDataKonfig.DataKonfigTyp._String, "", 0)

        Dim dkMacroEditorConfig As clsDataKonfig = Nothing
        ' Here the Boolean result of TryGetValue is checked instead of catching an exception. On a
        ' miss the method logs and leaves xNetMacroEditorConfig at its earlier value.
        If (Me.NewDKCacheDictionary.TryGetValue("xNetMacroEditorConfig", dkMacroEditorConfig)) Then
            AddHandler dkMacroEditorConfig.ValueChanged, AddressOf xNetDKChanged
            ' The field and the handler refer to the same object, so code that changes the value
            ' through the field raises the logging handler.
            xNetMacroEditorConfig = dkMacroEditorConfig
        Else
            LogInfo(String.Format("Error on event registration for {0}", "xNetMacroEditorConfig"))
        End If

        addRealDataKonfig("xNetPackageManagerConfig", "", 0, 1, clsDataKonfig.DataKonfigTyp._String, "", 0)

        Dim dkPackageManagerConfig As clsDataKonfig = Nothing
        If (Me.NewDKCacheDictionary.TryGetValue("xNetPackageManagerConfig", dkPackageManagerConfig)) Then
            AddHandler dkPackageManagerConfig.ValueChanged, AddressOf xNetDKChanged
            ' Same guarded pattern: the handler and the field are set only when the lookup
            ' succeeds.
            xNetPackageManagerConfig = dkPackageManagerConfig
        Else
            LogInfo(String.Format("Error on event registration for {0}", "xNetPackageManagerConfig"))
        End If


        addRealDataKonfig("xNetStartUpLog", "", 0, 1, clsDataKonfig.DataKonfigTyp._String, "", 0)

        Dim dk As clsDataKonfig = Nothing
        If (Me.NewDKCacheDictionary.TryGetValue("xNetStartUpLog", dk)) Then
            AddHandler dk.ValueChanged, AddressOf xNetDKChanged
            ' Reuses the guarded pattern for the startup log point.
            xNetStartUpLog = dk
        Else
            LogInfo(String.Format("Error on event registration for {0}", "xNetStartUpLog"))
        End If

        addRealDataKonfig("xNetPushHostLogs", "", 0, 1, clsDataKonfig.DataKonfigTyp._Bool, "", 0)

        Dim dk2 As clsDataKonfig = Nothing
        If (Me.NewDKCacheDictionary.TryGetValue("xNetPushHostLogs", dk2)) Then
            AddHandler dk2.ValueChanged, AddressOf xNetDKChanged
            xNetPushHostLogs = dk2
            ' SetPushLogDK receives the same object that carries the handler and is stored in
            ' xNetPushHostLogs. It is called only when the lookup succeeds.
            SetPushLogDK(dk2)
        Else
            LogInfo(String.Format("Error on event registration for {0}", "xNetPushHostLogs"))
        End If

        addRealDataKonfig("xNetMacroEditorPages", "", 0, 1, clsDataKonfig.DataKonfigTyp._String, "", 0)

        Dim dk3 As clsDataKonfig = Nothing
        If (Me.NewDKCacheDictionary.TryGetValue("xNetMacroEditorPages", dk3)) Then
            AddHandler dk3.ValueChanged, AddressOf xNetDKChanged
            ' The last of the guarded registrations; the handler and the field are set only on a
            ' successful lookup.
            xNetMacroEditorPages = dk3
        Else
            LogInfo(String.Format("Error on event registration for {0}", "xNetMacroEditorPages"))
        End If

        'xNetDebugLevel
        addRealDataKonfig($"@{NameOf(xNetDebugLevel)}",
                                "DebugLevel for DK-Pushes (0 = no debug, 1 = push errors/warnings, 2 = push info, 4 = push diagnostic, flag-combinations are possible",
                                0, 1, clsDataKonfig.DataKonfigTyp._Integer, "", 0
                               )

        ' TryGetValue writes straight into the field. On a miss the field becomes Nothing and only
        ' a log line records it.
        If Not NewDKCacheDictionary.TryGetValue($"@{NameOf(xNetDebugLevel)}", xNetDebugLevel) Then
            LogInfo($"Could not set {NameOf(xNetDebugLevel)}")
        End If

        'xNetSystemInfoMessage
        addRealDataKonfig($"@{NameOf(xNetSystemInfoMessage)}",
                                "Contains selected system information messages",
                                0, 1, clsDataKonfig.DataKonfigTyp._String, "", 0
                               )

        If Not NewDKCacheDictionary.TryGetValue($"@{NameOf(xNetSystemInfoMessage)}", xNetSystemInfoMessage) Then
            LogInfo($"Could not set {NameOf(xNetSystemInfoMessage)}")
        End If

        'xNetSystemErrorMessage
        addRealDataKonfig($"@{NameOf(xNetSystemErrorMessage)}",
                                "Contains selected system error/warning messages",
                                0, 1, clsDataKonfig.DataKonfigTyp._String, "", 0
                               )

        ' On a miss the field becomes Nothing and the method goes on.
        If Not NewDKCacheDictionary.TryGetValue($"@{NameOf(xNetSystemErrorMessage)}", xNetSystemErrorMessage) Then
            LogInfo($"Could not set {NameOf(xNetSystemErrorMessage)}")
        End If

        xNetDKSiMonAlert = New clsDataKonfig
        xNetDKSiMonAlert.ID = -999
        xNetDKSiMonAlert.ToRefresh = 0
        xNetDKSiMonAlert.history = 0
        xNetDKSiMonAlert.Bez = "xNetDKSiMonAlert"
        ' Bez and sName are both the field name, with no leading @.
        xNetDKSiMonAlert.sName = "xNetDKSiMonAlert"
        xNetDKSiMonAlert.lastvaluetext = ""
        xNetDKSiMonAlert.valuetyp = clsDataKonfig.DataKonfigTyp._String

        DKCacheAdd(xNetDKSiMonAlert, False)

    End Sub

    ''' <summary>
    ''' ValueChanged handler of the system points registered above; it records which point changed.
    ''' </summary>
    Private Sub xNetDKChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' TryCast returns Nothing for any sender that is not a clsDataKonfig, and such events are
        ' ignored without logging.
        Dim dk As clsDataKonfig = TryCast(sender, clsDataKonfig)
        ' Writes one log line per change event, naming the point by sName.
        If dk IsNot Nothing Then LogInfo($"System data point {dk.sName} changed")
    End Sub

    ''' <summary>
    ''' Logs when no XAML schema was loaded. The cache holds no Xamarin (mobile/UWP) schema
    ''' collection, so the two Xamarin checks have nothing to look at.
    ''' </summary>
    Private Sub CheckForXamlMainSchema()
        ' Checks only for an empty collection; a collection with any number of entries above zero
        ' logs nothing.
        If CachedSchemaXAML.Count = 0 Then LogInfo("No XAML schema loaded")
    End Sub

    ''' <summary>
    ''' The body is empty, so calling it has no effect.
    ''' </summary>
    Private Sub CheckForXamarinMobileMainSchema()
    End Sub

    ''' <summary>
    ''' The body is empty, so calling it has no effect.
    ''' </summary>
    Private Sub CheckForXamarinUWPMainSchema()
    End Sub

End Class
