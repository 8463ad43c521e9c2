Imports System.ComponentModel
Imports SiMon_Classes.clsValueType

''' <summary>
''' Members are numbered implicitly in declaration order, so inserting or reordering entries changes
''' the numeric value of every later member.
''' </summary>
Public Enum MacroToolboxHelperType
    ''' <summary>
    ''' CreateDatakonfig_AllProperties is 0, so a default-initialised value reads as this member;
    ''' the enum has no separate unset member.
    ''' </summary>
    <Description("Create datakonfig full")> CreateDatakonfig_AllProperties
    <Description("Create datakonfig short")> CreateDatakonfig_Short
    <Description("Get datakonfig last value")> GetDatakonfigValue
    <Description("Set datakonfig value")> SetDatakonfigValue
    <Description("Get datakonfig before last value")> GetDatakonfigBeforeLastValue
    <Description("Get datakonfig course")> GetDatakonfigCourse

    ''' <summary>
    ''' Blank lines only group members visually and numbering runs straight across them, so
    ''' DefinedExport is 6 and LogInfo is 9.
    ''' </summary>
    <Description("Use defined export")> DefinedExport
    <Description("Use undefined export")> UndefinedExport
    <Description("Write to file")> WriteToFile

    <Description("Log info")> LogInfo
    <Description("Log error")> LogError

    <Description("Send email")> SendEmail

    <Description("Create UDP receiver")> CreateUDPReceiver
    <Description("Send UDP using DB")> SendUDPUsingDB
    <Description("Send UDP without using DB")> SendUDPWithoutUsingDB

    <Description("Solar - Get sunrise time")> SolarSunrise
    <Description("Solar - Get sunset time")> SolarSunset
    <Description("Solar - Get noon time")> SolarNoon
    <Description("Solar - Get height angle")> SolarHeightAngle
    <Description("Solar - Get direction angle")> SolarDirectionAngle

    <Description("Create load profile 24/7")> LoadProfileCreate247
    <Description("Create load profile 24/3")> LoadProfileCreate243
    <Description("Create load profile 24/1")> LoadProfileCreate241
    <Description("Calculate load profile")> LoadProfileCalculate
    <Description("Get single load profile value")> LoadProfileSingleValue
    <Description("Create diagram datakonfig")> LoadProfileCreateDiagramDK

    ''' <summary>
    ''' TriggerDK_Header is 26 and TriggerDK_Eval is 27, the last members with English labels.
    ''' </summary>
    <Description("Trigger DK macro header")> TriggerDK_Header
    <Description("Trigger DK evaluation")> TriggerDK_Eval

    ''' <summary>
    ''' From here on the descriptions are @-prefixed tokens instead of English labels; the OnStartUp
    ''' variants add a +N suffix.
    ''' </summary>
    <Description("@OnStartUp")> TriggerDK_OnStartUp
    <Description("@OnStartUp+10")> TriggerDK_OnStartUp10
    <Description("@OnStartUp+30")> TriggerDK_OnStartUp30
    <Description("@OnStartUp+60")> TriggerDK_OnStartUp60
    <Description("@OnStartUp+300")> TriggerDK_OnStartUp300

    <Description("@100MS")> TriggerDK_100MS
    <Description("@Sekunde")> TriggerDK_1s
    <Description("@Minute")> TriggerDK_1min
    <Description("@Stunde")> TriggerDK_1h
    <Description("@Tag")> TriggerDK_1d
    <Description("@Monat")> TriggerDK_1m
    <Description("@Jahr")> TriggerDK_1y

    ''' <summary>
    ''' CurrentMacroName (40) and DataKonfigUsingMacroName (41) end the list.
    ''' </summary>
    <Description("Current macro name")> CurrentMacroName
    <Description("Current macro name as part of dk name")> DataKonfigUsingMacroName

End Enum
