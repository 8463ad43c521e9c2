/*
 * Builds the lists of ready-made macro code snippets offered by category in a toolbox, each item
 * pairing a MacroToolboxHelperType with a caption and the snippet text. Each hand-written list is
 * assembled from the string fields declared just above it, while the DBW list is projected from
 * clsCacheBase.DBWGetAllDBWInfos(DBWFunctionType.Select). GetCategoryItems is the one entry point;
 * it maps a MacroToolboxHelperCategory to one of these prebuilt lists. The snippets are plain
 * VB-style text, and no token in them, such as <<sName>> or $NAME$, is replaced anywhere in this
 * class.
 */
using SiMon_Classes;
using RenreNo.WPF.Models;
using System.Data.Common;

namespace RenreNo.WPF.Business
{
    internal static class MacroToolboxHelper
    {
        // CacheID
        private static readonly string _CacheID = "__CACHE__";
        private static readonly string _NewLine = Environment.NewLine;
        /// <summary>
        /// Two line breaks in a row. Used only in _TriggerDK_Eval, where it leaves one blank line
        /// between Then and End If.
        /// </summary>
        private static readonly string _TagSeparator = _NewLine + _NewLine;

        // DataGet
        private static readonly string _CreateDatakonfigText_AllProperties = @"Dim dkValue = <<sName>>(Optional CreateDK As Boolean = True, Optional asTemp As Boolean = True, Optional history As Boolean = True, Optional timePeriod As Integer = 0, Optional valuetyp As Integer = 3, Optional einheit As String = """", Optional basicValue As String = """", Optional maxValue As Long = 0, Optional minValue As Long = 0,Optional valueChangeRange As Long = 0, Optional valueChangeTimeRange As Long = 0, Optional onlyOnChange As Boolean = True, Optional MaxHistoryCount As Long = 0, Optional bez As String = """", Optional dezimalen As Integer = 0)";
        private static readonly string _CreateDatakonfigText_Short = "Dim dkValue = <<sName>>(CreateDK:=True, asTemp:=False, history:=True, valuetyp:=3)";
        /// <summary>
        /// The get and set snippets use the same &lt;&lt;sName&gt;&gt; token and the same dkValue
        /// variable name, so a value read with one can be written back with the other without
        /// renaming.
        /// </summary>
        private static readonly string _GetDataGetDatakonfigValue =  "Dim dkValue = <<sName>>";
        private static readonly string _SetDataGetDatakonfigValue =  "<<sName>> = dkValue";
        /// <summary>
        /// Unlike the four snippets above, this one and the course snippet pass sName as a plain
        /// argument instead of the &lt;&lt;sName&gt;&gt; token.
        /// </summary>
        private static readonly string _GetDatakonfigBeforeLastValue = "Dim beforeLastValue = " + _CacheID + ".DKBeforeLastValue(sName)";
        private static readonly string _GetDatakonfigCourse = "Dim dkcourse = " + _CacheID + ".DKCourse(sName)";

        /// <summary>
        /// The position of each item in a list is the order in which GetCategoryItems returns it.
        /// The list instance itself is what callers receive.
        /// </summary>
        private static readonly List<MacroToolboxHelperItem> _DatakonfigItems = new()
        {
            new (MacroToolboxHelperType.CreateDatakonfig_AllProperties, "Create new datakonfig (showing all properties)", _CreateDatakonfigText_AllProperties),
            new (MacroToolboxHelperType.CreateDatakonfig_Short, "Create new datakonfig (only important properties)", _CreateDatakonfigText_Short),
            new (MacroToolboxHelperType.GetDatakonfigValue, "Get datakonfig value", _GetDataGetDatakonfigValue),
            new (MacroToolboxHelperType.SetDatakonfigValue, "Set datakonfig value", _SetDataGetDatakonfigValue),
            new (MacroToolboxHelperType.GetDatakonfigBeforeLastValue, "Get last datakonfig value before the current value", _GetDatakonfigBeforeLastValue),
            new (MacroToolboxHelperType.GetDatakonfigCourse, "Get datakonfig course", _GetDatakonfigCourse),
        };

        // Export
        private static readonly string _DefinedExport = _CacheID + ".MacroExport(sName des Exports)";
        /// <summary>
        /// The saved-export variant above takes a single argument, while this one spells out seven
        /// parameters ending in a string array of target datakonfigs.
        /// </summary>
        private static readonly string _UndefinedExport = _CacheID + ".MacroExport(sName As String, filename As String, pfad As String, singleFile As Long, von As String, bis As String, TargetDataKonfigs As String())";
        private static readonly string _WriteToFile = _CacheID + ".WriteToFile(mypath As String, value As String, Optional Override As Boolean = True)";
        private static readonly string _SendEmail = _CacheID + ".SendMacroMail(bodyText As String, [to] As String, Optional subject As String = \"Kein Betreff\")";

        private static readonly List<MacroToolboxHelperItem> _ExportItems = new()
        {
            new (MacroToolboxHelperType.UndefinedExport, "Create undefined export", _UndefinedExport),
            new (MacroToolboxHelperType.DefinedExport, "Create saved export", _DefinedExport),
            new (MacroToolboxHelperType.WriteToFile, "Write value to file", _WriteToFile),
            new (MacroToolboxHelperType.SendEmail, "Send email", _SendEmail),
        };

        // Logging
        private static readonly string _LogInfo = _CacheID + ".LogMacro(myS As String)";
        private static readonly string _LogError = _CacheID + ".ErrorLogForMacros(ex As Exception)";

        private static readonly List<MacroToolboxHelperItem> _LoggingItems = new()
        {
            new (MacroToolboxHelperType.LogInfo, "Log information string", _LogInfo),
            new (MacroToolboxHelperType.LogError, "Log error exception", _LogError),
        };

        // UDP
        private static readonly string _CreateUDPReceiver = _CacheID + ".UPDEmfaengerAnlegen(sname As String, ip As String, port As Integer, Optional refnames As String = \"\", Optional aktiv As Integer = 1, Optional crypt As Integer = 0)";
        private static readonly string _SendUDPUsingDB = _CacheID + ".UDPSend(stringToSend As String, targetip As String, sname As String)";
        private static readonly string _SendUDPWithoutUsingDB = _CacheID + ".UDPSend(stringToSend As String, targetport As Integer, targetIP As String, Optional LocalIP As String = \"255.255.255.255\", Optional Crypt As Integer = 0)";

        private static readonly List<MacroToolboxHelperItem> _UDPItems = new()
        {
            new (MacroToolboxHelperType.CreateUDPReceiver, "Create udp receiver", _CreateUDPReceiver),
            new (MacroToolboxHelperType.SendUDPUsingDB, "Send UDP message using DB", _SendUDPUsingDB),
            new (MacroToolboxHelperType.SendUDPWithoutUsingDB, "Send UDP message without using DB", _SendUDPWithoutUsingDB),
        };

        // Solar values
        private static readonly string _SolarSunrise = "Dim solarSunrise as DateTime = " + _CacheID + ".Sonnenaufgang(day as DateTime, longitude as Double, latitude as Double, optional timezone as TimeZoneInfo = Nothing)";
        private static readonly string _SolarSunset = "Dim solarSunset as DateTime = " + _CacheID + ".Sonnenuntergang(day as DateTime, longitude as Double, latitude as Double, optional timezone as TimeZoneInfo = Nothing)";
        private static readonly string _SolarNoon = "Dim solarNoon as DateTime = " + _CacheID + ".Mittagszeit(day as DateTime, longitude as Double, latitude as Double, optional timezone as TimeZoneInfo = Nothing)";
        private static readonly string _SolarDirectionAngle = "Dim solarDirectionAngle as Double = " + _CacheID + ".Sonnenrichtung(day as DateTime, longitude as Double, latitude as Double, optional timezone as TimeZoneInfo = Nothing)";
        private static readonly string _SolarHeightAngle = "Dim solarHeightAngle as Double = " + _CacheID + ".Sonnenhoehe(day as DateTime, longitude as Double, latitude as Double, optional timezone as TimeZoneInfo = Nothing)";

        private static readonly List<MacroToolboxHelperItem> _SolarItems = new()
        {
            new (MacroToolboxHelperType.SolarSunrise, "Get datetime of sunrise", _SolarSunrise),
            new (MacroToolboxHelperType.SolarSunset, "Get datetime of sunset", _SolarSunset),
            new (MacroToolboxHelperType.SolarNoon, "Get datetime of solar noon (sun at highest point)", _SolarNoon),
            new (MacroToolboxHelperType.SolarDirectionAngle, "Get solar direction angle", _SolarDirectionAngle),
            new (MacroToolboxHelperType.SolarHeightAngle, "Get solar height angle", _SolarHeightAngle),
        };

        // Load profile
        private static readonly string _LoadProfileCalculate = _CacheID + ".BerechneLastgang(lastgangSName As String)";
        /// <summary>
        /// The three ErzeugeLastgang snippets are identical apart from the default of mode:
        /// OneDay24HoursPerWeek here, ThreeDays24HoursPerWeek and SevenDays24HoursPerWeek in the
        /// next two. The 241/243/247 suffixes in the field names pair with those modes.
        /// </summary>
        private static readonly string _LoadProfileCreate241 = _CacheID + ".ErzeugeLastgang(lastgangSName As String, refSName As String, Optional bez As String = \"\", Optional mode As clsLastgang.CalculationMode = clsLastgang.CalculationMode.OneDay24HoursPerWeek,Optional von As Date = Nothing, Optional bis As Date = Nothing, Optional autocalc As Integer = 0)";
        private static readonly string _LoadProfileCreate243 = _CacheID + ".ErzeugeLastgang(lastgangSName As String, refSName As String, Optional bez As String = \"\", Optional mode As clsLastgang.CalculationMode = clsLastgang.CalculationMode.ThreeDays24HoursPerWeek,Optional von As Date = Nothing, Optional bis As Date = Nothing, Optional autocalc As Integer = 0)";
        private static readonly string _LoadProfileCreate247 = _CacheID + ".ErzeugeLastgang(lastgangSName As String, refSName As String, Optional bez As String = \"\", Optional mode As clsLastgang.CalculationMode = clsLastgang.CalculationMode.SevenDays24HoursPerWeek,Optional von As Date = Nothing, Optional bis As Date = Nothing, Optional autocalc As Integer = 0)";
        private static readonly string _LoadProfileSingleValue = "Dim singleValue as Double = " + _CacheID + ".LastgangWert(lastgangSName As String, abfrageDatum As Date)";
        private static readonly string _LoadProfileCreateDiagramDK = _CacheID + ".ErstelleDiagramm(lastgangSName As String, diagrammDKSName As String)";

        private static readonly List<MacroToolboxHelperItem> _LoadProfileItems = new()
        {
            new (MacroToolboxHelperType.LoadProfileCalculate, "(Re-)Calculate load profile", _LoadProfileCalculate),
            new (MacroToolboxHelperType.LoadProfileCreate241, "Create weekly load profile - 24 hours in one day", _LoadProfileCreate241),
            new (MacroToolboxHelperType.LoadProfileCreate243, "Create weekly load profile - 24 hours in three days (weekdays + saturday + sunday)", _LoadProfileCreate243),
            new (MacroToolboxHelperType.LoadProfileCreate247, "Create weekly load profile - 24 hours, each day on its own", _LoadProfileCreate247),
            new (MacroToolboxHelperType.LoadProfileSingleValue, "Get single value from load profile", _LoadProfileSingleValue),
            new (MacroToolboxHelperType.LoadProfileCreateDiagramDK, "Create diagram datakonfig for load profile", _LoadProfileCreateDiagramDK),
        };

        // Trigger DKs
        private static readonly string _TriggerDK_Header = "'TriggerDK:";
        /// <summary>
        /// Traced: the result is If Trigger = "TriggerDK" Then, a line break, an empty line, and
        /// End If. That gives three lines, with the quotes around TriggerDK kept literally.
        /// </summary>
        private static readonly string _TriggerDK_Eval = "If Trigger = " + "\"" + "TriggerDK" + "\"" + " Then " + _TagSeparator + "End If";
        /// <summary>
        /// From here on, each trigger entry is a bare @ token rather than a line of macro code. The
        /// startup variants append +seconds to the same base token.
        /// </summary>
        private static readonly string _TriggerDK_OnStartUp = "@OnStartUp";
        private static readonly string _TriggerDK_OnStartUp10 = "@OnStartUp+10";
        private static readonly string _TriggerDK_OnStartUp30 = "@OnStartUp+30";
        private static readonly string _TriggerDK_OnStartUp60 = "@OnStartUp+60";
        private static readonly string _TriggerDK_OnStartUp300 = "@OnStartUp+300";
        private static readonly string _TriggerDK_100MS = "@100Ms";
        private static readonly string _TriggerDK_1s = "@Sekunde";
        private static readonly string _TriggerDK_1min = "@Minute";
        private static readonly string _TriggerDK_1h = "@Stunde";
        private static readonly string _TriggerDK_1d = "@Tag";
        private static readonly string _TriggerDK_1m = "@Monat";
        private static readonly string _TriggerDK_1y = "@Jahr";
        /// <summary>
        /// Grouped as the header and the If condition first, then the startup tokens, then the
        /// fixed cyclic tokens from 100 ms up to one year.
        /// </summary>
        private static readonly List<MacroToolboxHelperItem> _TriggerDKItems = new()
        {
            new (MacroToolboxHelperType.TriggerDK_Header, "Header to set trigger dks for macros (needs to be in the first line)", _TriggerDK_Header),
            new (MacroToolboxHelperType.TriggerDK_Eval, "Condition to evaluate if a certain trigger dk has triggered the macro", _TriggerDK_Eval),

            // StartUp dks
            new (MacroToolboxHelperType.TriggerDK_OnStartUp, "Triggers at host startup and reload", _TriggerDK_OnStartUp),
            new (MacroToolboxHelperType.TriggerDK_OnStartUp10, "Triggers at host startup and reload + 10 seconds", _TriggerDK_OnStartUp10),
            new (MacroToolboxHelperType.TriggerDK_OnStartUp30, "Triggers at host startup and reload + 30 seconds", _TriggerDK_OnStartUp30),
            new (MacroToolboxHelperType.TriggerDK_OnStartUp60, "Triggers at host startup and reload + 1 minute", _TriggerDK_OnStartUp60),
            new (MacroToolboxHelperType.TriggerDK_OnStartUp300, "Triggers at host startup and reload + 5 minutes", _TriggerDK_OnStartUp300),

            // Fixed cyclic dks
            new (MacroToolboxHelperType.TriggerDK_100MS, "Triggers every 100 milliseconds", _TriggerDK_100MS),
            new (MacroToolboxHelperType.TriggerDK_1s, "Triggers every second", _TriggerDK_1s),
            new (MacroToolboxHelperType.TriggerDK_1min, "Triggers every minute", _TriggerDK_1min),
            new (MacroToolboxHelperType.TriggerDK_1h, "Triggers every hour", _TriggerDK_1h),
            new (MacroToolboxHelperType.TriggerDK_1d, "Triggers every day", _TriggerDK_1d),
            new (MacroToolboxHelperType.TriggerDK_1m, "Triggers every month", _TriggerDK_1m),
            new (MacroToolboxHelperType.TriggerDK_1y, "Triggers every year", _TriggerDK_1y),
        };

        // Macro name
        private static readonly string _CurrentMacroName = "$NAME$";
        /// <summary>
        /// The verbatim string doubles its quotes, so the tail is the literal text " &amp;
        /// "_EigenerInhalt" &amp; "&gt;&gt;. Traced, the whole snippet reads &lt;&lt;$NAME$" &amp;
        /// "_EigenerInhalt" &amp; "&gt;&gt;.
        /// </summary>
        private static readonly string _DataKonfigUsingMacroName = "<<" + "$NAME$" + @""" & ""_EigenerInhalt"" & "">>";

        private static readonly List<MacroToolboxHelperItem> _MacroNameItems = new()
        {
            new (MacroToolboxHelperType.CurrentMacroName, "Expression that will be replaced with the name of the macro", _CurrentMacroName),
            new (MacroToolboxHelperType.DataKonfigUsingMacroName, "Using a datakonfig that has the name of the current macro in the identifier (e.g. when creating datakonfigs specific to a certain macro)", _DataKonfigUsingMacroName),
        };

        // DBW
        private static readonly List<MacroToolboxHelperItem> _DBWItems =
            clsCacheBase.DBWGetAllDBWInfos(DBWFunctionType.Select)
            .Select(x => new MacroToolboxHelperItem(x.Item2.FunctionName, x.Item2.Description, x.Item2.CodeSample))
            .ToList();

        /// <summary>
        /// Returns the shared static list itself, not a copy, so any caller that adds or removes
        /// items changes what every later caller receives. An unknown category gets a new empty
        /// list on each call. All lists, including the DBW query, are built before this class is
        /// first used; if that query throws, every access to the class fails with
        /// TypeInitializationException.
        /// </summary>
        internal static List<MacroToolboxHelperItem> GetCategoryItems(MacroToolboxHelperCategory category)
        {
            return category switch
            {
                MacroToolboxHelperCategory.Datakonfig => _DatakonfigItems,
                MacroToolboxHelperCategory.Exports => _ExportItems,
                MacroToolboxHelperCategory.UDP => _UDPItems,
                MacroToolboxHelperCategory.Logging => _LoggingItems,
                MacroToolboxHelperCategory.Solar => _SolarItems,
                MacroToolboxHelperCategory.LoadProfiles => _LoadProfileItems,
                MacroToolboxHelperCategory.TriggerDKs => _TriggerDKItems,
                MacroToolboxHelperCategory.MacroName => _MacroNameItems,
                MacroToolboxHelperCategory.DBW => _DBWItems,
                _ => new(),
            };
        }

    }
}
