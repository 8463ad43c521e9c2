''' <summary>
''' Declares the shared enumerations the program switches on: XAML dialects and placeholder kinds,
''' export formats and targets, database backends, parse modes, zoom steps and a three-state answer.
''' Two enums tag each member with a string through an attribute, so each of their members carries a
''' text key alongside its name and integer value.
''' </summary>
Public Enum XamlType
    WPFXaml
    Xamarin
    Avalonia
End Enum

Public Enum XamlReplaceType
    ViewerVersion
    ViewerVersionElse
    SiMonDK
    SiMonDKBinding
    UserTag
End Enum

Public Enum enumExportDateiTypen
    CSV
    XLS
End Enum

Public Enum enumExportTyp

    ''' <summary>
    ''' None is 0, so an enumExportTyp that has not been assigned holds None.
    ''' </summary>
    None
    Festplatte
    Email

End Enum

''' <summary>
''' unknown is 0 and is what an unset enumDBType holds. The members after it take 1 through 5 in
''' declaration order, so inserting a member shifts the values of every member after it.
''' </summary>
Public Enum enumDBType
    unknown
    firebird
    sqlserver
    file
    memory
    sqlite
End Enum

''' <summary>
''' Each attribute string repeats its member name exactly; for example, wetter_interval is tagged
''' "wetter_interval". A member added without the attribute carries no key.
''' </summary>
Public Enum XNSystemValue
    <XNSystemInfoAttribute("version")> version
    <XNSystemInfoAttribute("tdb")> tdb
    <XNSystemInfoAttribute("iname")> iname
    <XNSystemInfoAttribute("tudp")> tudp
    <XNSystemInfoAttribute("sms_user")> sms_user
    <XNSystemInfoAttribute("sms_pwd")> sms_pwd
    <XNSystemInfoAttribute("wetter_istaktiv")> wetter_istaktiv
    <XNSystemInfoAttribute("wetter_interval")> wetter_interval
    <XNSystemInfoAttribute("wetter_longitude")> wetter_longitude
    <XNSystemInfoAttribute("wetter_latitude")> wetter_latitude
    <XNSystemInfoAttribute("cancmiread_aktiv")> cancmiread_aktiv
    <XNSystemInfoAttribute("cancmiread_port")> cancmiread_port
    <XNSystemInfoAttribute("cancmiwrite_aktiv")> cancmiwrite_aktiv
    <XNSystemInfoAttribute("cancmiwrite_port")> cancmiwrite_port
    <XNSystemInfoAttribute("fehlerprotokoll")> fehlerprotokoll
    <XNSystemInfoAttribute("udplisten")> udplisten
    <XNSystemInfoAttribute("targetrouter")> targetrouter
    <XNSystemInfoAttribute("routerport")> routerport
    <XNSystemInfoAttribute("router_istaktiv")> router_istaktiv
    <XNSystemInfoAttribute("DBCleaner_istaktiv")> DBCleaner_istaktiv
    <XNSystemInfoAttribute("email_host")> email_host
    <XNSystemInfoAttribute("email_user")> email_user
    <XNSystemInfoAttribute("email_pass")> email_pass
    <XNSystemInfoAttribute("email_port")> email_port
    <XNSystemInfoAttribute("email_box")> email_box
    <XNSystemInfoAttribute("email_ssl")> email_ssl
    <XNSystemInfoAttribute("router_allowednetworks")> router_allowednetworks
    <XNSystemInfoAttribute("redundanz_ip")> redundanz_ip
    <XNSystemInfoAttribute("macrocode")> macrocode
    <XNSystemInfoAttribute("CPUUsageInterval")> CPUUsageInterval
    <XNSystemInfoAttribute("AllowedCrossNetworks")> AllowedCrossNetworks
End Enum

''' <summary>
''' Maybe is declared first, so it is 0 and is what a fresh YesNoMaybe holds until Yes or No is
''' assigned.
''' </summary>
Public Enum YesNoMaybe
    Maybe
    Yes
    No
End Enum

''' <summary>
''' The values run 0 to 3 in declaration order, with HalfZoom as 0 and FourTimes as 3. They are
''' positions, not the zoom factors themselves.
''' </summary>
Public Enum ZoomControlFixedValue
    HalfZoom
    NoZoom
    TwoTimes
    FourTimes
End Enum

''' <summary>
''' dontParse is 0, so an unset enumParseType selects no parsing.
''' </summary>
Public Enum enumParseType
    dontParse
    stringParse
    intParse
    doubleParse
    longParse
End Enum

''' <summary>
''' Some tags are shared. Diagram2 and Diagram2WithStyle both carry simonDiagramm2, Gauge and
''' GaugeWithStyle carry simonGauge, and Label and LabelWithStyles carry simonLabel, so a lookup
''' from tag to member cannot tell those pairs apart.
''' </summary>
Public Enum XamlControlType
    <SimonControlName("simonBrowser")> Browser
    <SimonControlName("simonButton")> Button
    <SimonControlName("simonComboBox")> ComboBox
    <SimonControlName("simonContainer")> Container
    <SimonControlName("simonControl")> Control
    <SimonControlName("simonDashboard")> Dashboard
    <SimonControlName("simonDataDisplay")> DataDisplay
    <SimonControlName("simonDiagramm")> Diagram
    <SimonControlName("simonDiagramm2")> Diagram2
    <SimonControlName("simonDiagramm2")> Diagram2WithStyle
    <SimonControlName("simonExport")> Export
    <SimonControlName("simonGauge")> Gauge
    <SimonControlName("simonGauge")> GaugeWithStyle
    <SimonControlName("simonHorizontalSlider")> HorizontalSlider
    <SimonControlName("simonImage")> Image
    <SimonControlName("simonInclude")> Include
    <SimonControlName("simonJogButton")> JogButton
    <SimonControlName("simonLabel")> Label
    <SimonControlName("simonLabel")> LabelWithStyles
    <SimonControlName("simonList")> List
    <SimonControlName("simonText")> Text
    <SimonControlName("simonTextBox")> TextBox
    <SimonControlName("simonTimeout")> Timeout
    <SimonControlName("simonRangeSliderHorizontal")> RangeSliderHorizontal
    <SimonControlName("simonRangeSliderVertical")> RangeSliderVertical
    <SimonControlName("simonPasswordChange")> PasswordChange
    <SimonControlName("simonRefreshXAML")> RefreshXAML
    <SimonControlName("simonControlToggle")> Toggle
    <SimonControlName("simonValueBar")> ValueBar
    <SimonControlName("simonValueList")> ValueList
    <SimonControlName("simonValueViewerDash")> ValueViewerDash
    <SimonControlName("simonValueViewerMeter")> ValueViewerMeter
    <SimonControlName("simonVerticalSlider")> VerticalSlider
    <SimonControlName("simonZoom")> ZoomBox
End Enum
