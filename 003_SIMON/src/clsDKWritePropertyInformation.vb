' Defines fixed lists that map upper-case database column names to clsDataKonfig property names
' for the data-config write code. The shared constructor builds all four lists once, before any
' shared member is first used. Each TDataKonfigColumnInfo resolves its PropertyInfo by name when
' it is created, so the reflection lookup is stored with the mapping. The lists are independent
' literals that differ only in which columns they include and in their order. SNAME appears in
' every list.
Imports SiMon_Classes
Imports System.Reflection

Public Class clsDKWritePropertyInformation
    Public Shared test As New List(Of (String, PropertyInfo))
    ''' <summary>
    ''' All 32 mapped columns, including the five LASTVALUE* columns.
    ''' </summary>
    Public Shared FullPropertyInfo As List(Of TDataKonfigColumnInfo)
    ''' <summary>
    ''' The 27 columns of FullPropertyInfo without the five LASTVALUE* columns, in the same relative
    ''' order.
    ''' </summary>
    Public Shared WithoutLastValueAndDatePropertyInfo As List(Of TDataKonfigColumnInfo)
    ''' <summary>
    ''' SNAME plus the five LASTVALUE* columns, six entries in all.
    ''' </summary>
    Public Shared OnlyLastValueAndDatePropertyInfo As List(Of TDataKonfigColumnInfo)
    ''' <summary>
    ''' Five columns; unlike the other lists, this one places SNAME first.
    ''' </summary>
    Public Shared MinimalPropertyInfo As List(Of TDataKonfigColumnInfo)
    ''' <summary>
    ''' Runs once, when the type is initialized; an exception thrown here by a property lookup
    ''' becomes a TypeInitializationException on this and every later access to the class.
    ''' </summary>
    Shared Sub New()

        ' Property names must match clsDataKonfig spelling exactly, as in "FilterOUT" or
        ' "IgnoreValuesString", because each one is passed to GetPropertyInfoByName.
        FullPropertyInfo = New List(Of TDataKonfigColumnInfo) From
        {
            New TDataKonfigColumnInfo("BEZ", "bez"),
            New TDataKonfigColumnInfo("DEZIMALEN", "Dezimalen"),
            New TDataKonfigColumnInfo("EINHEIT", "Einheit"),
            New TDataKonfigColumnInfo("VALUETYP", "valuetyp"),
            New TDataKonfigColumnInfo("LASTVALUENUMERIC", "lastvaluenumeric"),
            New TDataKonfigColumnInfo("LASTVALUEBOOL", "lastvaluebool"),
            New TDataKonfigColumnInfo("LASTVALUEINT", "lastvalueint"),
            New TDataKonfigColumnInfo("LASTVALUETEXT", "lastvaluetext", AddressOf WriteActionCollection.CutLastValueText),
            New TDataKonfigColumnInfo("LASTVALUEUPDATE", "lastvalueupdate"),
            New TDataKonfigColumnInfo("TIMEPERIOD", "timePeriod"),
            New TDataKonfigColumnInfo("SNAME", "sName"),
            New TDataKonfigColumnInfo("HISTORY", "history"),
            New TDataKonfigColumnInfo("FILTEROUT", "FilterOUT"),
            New TDataKonfigColumnInfo("ONLYONCHANGE", "onlyOnChange"),
            New TDataKonfigColumnInfo("TIME2CHANGE", "time2change"),
            New TDataKonfigColumnInfo("ONLYONCHANGELEVEL", "onlyOnChangeLevel"),
            New TDataKonfigColumnInfo("MINVALUE", "minValue"),
            New TDataKonfigColumnInfo("MAXVALUE", "maxValue"),
            New TDataKonfigColumnInfo("VALUECHANGERANGE", "valueChangeRange"),
            New TDataKonfigColumnInfo("VALUECHANGETIMERANGE", "valueChangeTimeRange"),
            New TDataKonfigColumnInfo("IGNOREVALUES", "IgnoreValuesString"),
            New TDataKonfigColumnInfo("ROUTERTARGETNETWORK", "TargetNetworksString"),
            New TDataKonfigColumnInfo("MAXHISTORYCOUNT", "MaxHistoryCount"),
            New TDataKonfigColumnInfo("REVISIONSSICHER", "Revisionssicher"),
            New TDataKonfigColumnInfo("TIMEPERIODHISTORY", "TimeperiodHistory"),
            New TDataKonfigColumnInfo("FALLBACKWERT", "FallBackWert"),
            New TDataKonfigColumnInfo("FALLBACKZEIT", "FallBackZeit"),
            New TDataKonfigColumnInfo("INITWERTVERWENDEN", "InitWertVerwenden"),
            New TDataKonfigColumnInfo("INITWERT", "InitWert"),
            New TDataKonfigColumnInfo("VIEWERVARIABLE", "ViewerVariable"),
            New TDataKonfigColumnInfo("READONLY", "ReadOnly"),
            New TDataKonfigColumnInfo("ISCONFIG", "IsConfig")
        }

        ' Because the lists are separate literals, a column added to FullPropertyInfo must also be
        ' added here by hand if it is not a LASTVALUE* column.
        WithoutLastValueAndDatePropertyInfo = New List(Of TDataKonfigColumnInfo) From
        {
            New TDataKonfigColumnInfo("BEZ", "bez"),
            New TDataKonfigColumnInfo("DEZIMALEN", "Dezimalen"),
            New TDataKonfigColumnInfo("EINHEIT", "Einheit"),
            New TDataKonfigColumnInfo("VALUETYP", "valuetyp"),
            New TDataKonfigColumnInfo("TIMEPERIOD", "timePeriod"),
            New TDataKonfigColumnInfo("SNAME", "sName"),
            New TDataKonfigColumnInfo("HISTORY", "history"),
            New TDataKonfigColumnInfo("FILTEROUT", "FilterOUT"),
            New TDataKonfigColumnInfo("ONLYONCHANGE", "onlyOnChange"),
            New TDataKonfigColumnInfo("TIME2CHANGE", "time2change"),
            New TDataKonfigColumnInfo("ONLYONCHANGELEVEL", "onlyOnChangeLevel"),
            New TDataKonfigColumnInfo("MINVALUE", "minValue"),
            New TDataKonfigColumnInfo("MAXVALUE", "maxValue"),
            New TDataKonfigColumnInfo("VALUECHANGERANGE", "valueChangeRange"),
            New TDataKonfigColumnInfo("VALUECHANGETIMERANGE", "valueChangeTimeRange"),
            New TDataKonfigColumnInfo("IGNOREVALUES", "IgnoreValuesString"),
            New TDataKonfigColumnInfo("ROUTERTARGETNETWORK", "TargetNetworksString"),
            New TDataKonfigColumnInfo("MAXHISTORYCOUNT", "MaxHistoryCount"),
            New TDataKonfigColumnInfo("REVISIONSSICHER", "Revisionssicher"),
            New TDataKonfigColumnInfo("TIMEPERIODHISTORY", "TimeperiodHistory"),
            New TDataKonfigColumnInfo("FALLBACKWERT", "FallBackWert"),
            New TDataKonfigColumnInfo("FALLBACKZEIT", "FallBackZeit"),
            New TDataKonfigColumnInfo("INITWERTVERWENDEN", "InitWertVerwenden"),
            New TDataKonfigColumnInfo("INITWERT", "InitWert"),
            New TDataKonfigColumnInfo("VIEWERVARIABLE", "ViewerVariable"),
            New TDataKonfigColumnInfo("READONLY", "ReadOnly"),
            New TDataKonfigColumnInfo("ISCONFIG", "IsConfig")
        }

        OnlyLastValueAndDatePropertyInfo = New List(Of TDataKonfigColumnInfo) From
        {
            New TDataKonfigColumnInfo("SNAME", "sName"),
            New TDataKonfigColumnInfo("LASTVALUENUMERIC", "lastvaluenumeric"),
            New TDataKonfigColumnInfo("LASTVALUEBOOL", "lastvaluebool"),
            New TDataKonfigColumnInfo("LASTVALUEINT", "lastvalueint"),
            New TDataKonfigColumnInfo("LASTVALUETEXT", "lastvaluetext", AddressOf WriteActionCollection.CutLastValueText),
            New TDataKonfigColumnInfo("LASTVALUEUPDATE", "lastvalueupdate")
        }

        MinimalPropertyInfo = New List(Of TDataKonfigColumnInfo) From
        {
            New TDataKonfigColumnInfo("SNAME", "sName"),
            New TDataKonfigColumnInfo("BEZ", "bez"),
            New TDataKonfigColumnInfo("DEZIMALEN", "Dezimalen"),
            New TDataKonfigColumnInfo("EINHEIT", "Einheit"),
            New TDataKonfigColumnInfo("VALUETYP", "valuetyp")
        }

    End Sub
End Class
''' <summary>
''' One column mapping: database column name, property name, the resolved PropertyInfo and an
''' optional extra write action.
''' </summary>
Public Class TDataKonfigColumnInfo
    Property DBName As String = ""
    Property PropertyName As String = ""
    Property MPropertyInfo As PropertyInfo = Nothing
    ''' <summary>
    ''' Stays Nothing for every column built without the optional argument.
    ''' </summary>
    Property AdditionalAction As SQLDBHandlingBase.WriteDKValueAction = Nothing

    Public Sub New(dBName As String, propertyName As String, Optional additionalAction As SQLDBHandlingBase.WriteDKValueAction = Nothing)
        Me.DBName = dBName
        Me.PropertyName = propertyName
        ' Reads Me.PropertyName, which the line above has just set, so this lookup must follow
        ' that assignment.
        MPropertyInfo = clsDataKonfig.GetPropertyInfoByName(Me.PropertyName)
        Me.AdditionalAction = additionalAction
    End Sub

End Class
