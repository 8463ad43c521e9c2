Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Xml.Serialization

''' <summary>
''' A data point ("DK"): its configuration and its last value. The value is kept once, as text in
''' LastValue (current culture); the lastvalue* properties convert it to their type and give
''' defaultwert when the text does not convert. Setting with IsInitialData = False sets the value without trigger and marks it
''' changed (the write pipeline's SetLastValueWithoutTrigger); IsInitialData = True sets it as stored and raises ValueChanged
''' (while LastValueTriggerEnabled), and only through the property of the DK's valuetyp (a typed DK loaded from its
''' lastvaluebool/int/numeric/text columns keeps the value of its own column); `(True, Nothing) = Nothing` (defaultwert 0) keeps the
''' value and only raises ValueChanged (the pipeline's TriggerLastValue).
''' </summary>
Public Class clsDataKonfig
    Implements INotifyPropertyChanged
    Implements IDevOpsChangeable(Of clsDataKonfig)

    ''' <summary>One write check of the write pipeline; False stops the write.</summary>
    Public Delegate Function DelegateCheckNoType(ByRef dk As clsDataKonfig, ByRef input As clsWriteAction_Input) As Boolean

    ''' <summary>Value type of a data point (column VALUETYP).</summary>
    Public Enum DataKonfigTyp
        _nix = 0
        _Bool = 1
        _Integer = 2
        _Numeric = 3
        _String = 4
        _XAML = 5
        _DateTime = 6
    End Enum

    ''' <summary>Values of history: history and last value written or not (see GenerateHistoryIntFromInfo).</summary>
    Public Enum enumHistory
        NoHistory = 0
        HistoryAndLastValue = 1
        HistoryOnly = 2
        NoHistoryNoLastValue = 3
    End Enum

    Public Enum enumEventTrigger
        None = 0
        Cache = 1
        DB_Update = 2
    End Enum

    ''' <summary>The properties that DBWDKSetProperty can change.</summary>
    Public Enum enumDKProperties
        bez
        sName
        Einheit
        Dezimalen
        valuetyp
        history
        timePeriod
        FilterOUT
        onlyOnChange
        time2change
        onlyOnChangeLevel
        minValue
        maxValue
        valueChangeRange
        valueChangeTimeRange
        IgnoreValues
        RouterTargetNetwork
        MaxHistoryCount
        Revisionssicher
        TimeperiodHistory
        FallBackWert
        FallBackZeit
        InitWertVerwenden
        InitWert
        ViewerVariable
        [ReadOnly]
        IsConfig
    End Enum

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>Raised when a new value is set (not for initial data).</summary>
    Public Event ValueChanged As PropertyChangedEventHandler
    ''' <summary>Raised when the fallback value replaces a value that came too late.</summary>
    Public Event FallBackHit As PropertyChangedEventHandler

#Region "Configuration"
    Public Property ID As Integer
    <clsAttDKPropType(enumDKProperties.bez, enumParseType.stringParse), ShallowEqualProperty>
    Public Property bez As String = ""
    <clsAttDKPropType(enumDKProperties.sName, enumParseType.stringParse), ShallowEqualProperty>
    Public Property sName As String
    <clsAttDKPropType(enumDKProperties.Einheit, enumParseType.stringParse), ShallowEqualProperty>
    Public Property Einheit As String = ""
    <clsAttDKPropType(enumDKProperties.Dezimalen, enumParseType.intParse), ShallowEqualProperty>
    Public Property Dezimalen As Integer
    <clsAttDKPropType(enumDKProperties.valuetyp, enumParseType.intParse), ShallowEqualProperty>
    Public Property valuetyp As DataKonfigTyp
    <clsAttDKPropType(enumDKProperties.history, enumParseType.intParse), ShallowEqualProperty>
    Public Property history As Integer
    <clsAttDKPropType(enumDKProperties.timePeriod, enumParseType.intParse), ShallowEqualProperty>
    Public Property timePeriod As DataKonfigTimeperiod
    <clsAttDKPropType(enumDKProperties.FilterOUT, enumParseType.intParse), ShallowEqualProperty>
    Public Property FilterOUT As Integer
    <clsAttDKPropType(enumDKProperties.onlyOnChange, enumParseType.intParse), ShallowEqualProperty>
    Public Property onlyOnChange As Integer
    <clsAttDKPropType(enumDKProperties.time2change, enumParseType.intParse), ShallowEqualProperty>
    Public Property time2change As Integer
    <clsAttDKPropType(enumDKProperties.onlyOnChangeLevel, enumParseType.doubleParse), ShallowEqualProperty>
    Public Property onlyOnChangeLevel As Double
    <clsAttDKPropType(enumDKProperties.minValue, enumParseType.doubleParse), ShallowEqualProperty>
    Public Property minValue As Double
    <clsAttDKPropType(enumDKProperties.maxValue, enumParseType.doubleParse), ShallowEqualProperty>
    Public Property maxValue As Double
    <clsAttDKPropType(enumDKProperties.valueChangeRange, enumParseType.doubleParse), ShallowEqualProperty>
    Public Property valueChangeRange As Double
    <clsAttDKPropType(enumDKProperties.valueChangeTimeRange, enumParseType.longParse), ShallowEqualProperty>
    Public Property valueChangeTimeRange As Long
    <clsAttDKPropType(enumDKProperties.MaxHistoryCount, enumParseType.longParse), ShallowEqualProperty>
    Public Property MaxHistoryCount As Long
    <clsAttDKPropType(enumDKProperties.Revisionssicher, enumParseType.intParse), ShallowEqualProperty>
    Public Property Revisionssicher As Integer
    <clsAttDKPropType(enumDKProperties.TimeperiodHistory, enumParseType.intParse), ShallowEqualProperty>
    Public Property TimeperiodHistory As Integer
    <clsAttDKPropType(enumDKProperties.FallBackWert, enumParseType.doubleParse), ShallowEqualProperty>
    Public Property FallBackWert As Double
    <clsAttDKPropType(enumDKProperties.FallBackZeit, enumParseType.longParse), ShallowEqualProperty>
    Public Property FallBackZeit As Long
    ''' <summary>True when the DK has a fallback (FallBackZeit > 0).</summary>
    <Newtonsoft.Json.JsonIgnore>
    <XmlIgnore>
    Public ReadOnly Property _fallbackallowed As Boolean
        Get
            Return FallBackZeit > 0
        End Get
    End Property
    <clsAttDKPropType(enumDKProperties.InitWertVerwenden), ShallowEqualProperty>
    Public Property InitWertVerwenden As Boolean
    <clsAttDKPropType(enumDKProperties.InitWert, enumParseType.doubleParse), ShallowEqualProperty>
    Public Property InitWert As Double
    <clsAttDKPropType(enumDKProperties.ViewerVariable), ShallowEqualProperty>
    Public Property ViewerVariable As Boolean
    <clsAttDKPropType(enumDKProperties.ReadOnly), ShallowEqualProperty>
    Public Property [ReadOnly] As Boolean
    <clsAttDKPropType(enumDKProperties.IsConfig), ShallowEqualProperty>
    Public Property IsConfig As Boolean

    ''' <summary>1 = the DK is refreshed in views.</summary>
    Public Property ToRefresh As Integer
    ''' <summary>The date of the last value: lastvalueupdate, which the old-date checks, messages and date adjustment read under this name.</summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property Datum As Date
        Get
            Return _lastvalueupdate
        End Get
        Set(value As Date)
            _lastvalueupdate = value
        End Set
    End Property
    Public Property Uebertragung As Integer
    Public Property backup As Integer
    Public Property LastValueTriggerEnabled As Boolean = True
    <XmlIgnore>
    Public Property RuntimeGuid As Guid = Guid.NewGuid()

    <Newtonsoft.Json.JsonProperty("DezLoLaAenderung")>
    Private _DezLoLaÄnderung As Date

    ''' <summary>Time of the last change of the data point's configuration.</summary>
    Public Function GetDezLoLaÄnderung(IsInitialData As Boolean) As Date
        Return _DezLoLaÄnderung
    End Function

    Public Sub SetDezLoLaÄnderung(IsInitialData As Boolean, value As Date)
        _DezLoLaÄnderung = value
    End Sub

    ''' <summary>Values that are never written, as text separated by ";" (column IGNOREVALUES).</summary>
    <clsAttDKPropType(enumDKProperties.IgnoreValues, enumParseType.stringParse, "IgnoreValues"), ShallowEqualProperty>
    Public Property IgnoreValuesString As String
        Get
            Return String.Join(";", m_IgnoreValuesList)
        End Get
        Set(value As String)
            m_IgnoreValuesList = SplitList(value)
        End Set
    End Property
    <Newtonsoft.Json.JsonIgnore>
    <XmlIgnore>
    Public m_IgnoreValuesList As New List(Of String)

    ''' <summary>Router networks the DK is sent to, as text separated by ";" (column ROUTERTARGETNETWORK).</summary>
    <clsAttDKPropType(enumDKProperties.RouterTargetNetwork, enumParseType.stringParse, "RouterTargetNetwork"), ShallowEqualProperty>
    Public Property TargetNetworksString As String
        Get
            Return String.Join(";", ListOfTargetNetworks)
        End Get
        Set(value As String)
            ListOfTargetNetworks = SplitList(value)
        End Set
    End Property
    <Newtonsoft.Json.JsonIgnore>
    <XmlIgnore>
    Public Property ListOfTargetNetworks As New List(Of String)

    Private Shared Function SplitList(value As String) As List(Of String)
        If String.IsNullOrEmpty(value) Then Return New List(Of String)
        Return value.Split(";"c, StringSplitOptions.RemoveEmptyEntries).ToList()
    End Function
#End Region

#Region "Write pipeline"
    <Newtonsoft.Json.JsonIgnore>
    <XmlIgnore>
    Public Property WriteCheckList_Bool As List(Of DelegateCheckNoType)
    <Newtonsoft.Json.JsonIgnore>
    <XmlIgnore>
    Public Property WriteCheckList_Integer As List(Of DelegateCheckNoType)
    <Newtonsoft.Json.JsonIgnore>
    <XmlIgnore>
    Public Property WriteCheckList_Numeric As List(Of DelegateCheckNoType)
    <Newtonsoft.Json.JsonIgnore>
    <XmlIgnore>
    Public Property WriteCheckList_String As List(Of DelegateCheckNoType)
    <Newtonsoft.Json.JsonIgnore>
    <XmlIgnore>
    Public Property WriteCheckList_DateTime As List(Of DelegateCheckNoType)
    <Newtonsoft.Json.JsonIgnore>
    <XmlIgnore>
    Public Property WriteCheckList_Blob As List(Of DelegateCheckNoType)
    <Newtonsoft.Json.JsonIgnore>
    <XmlIgnore>
    Public ReadOnly Property WriteSemaphore As New SemaphoreSlim(1, 1)

    ''' <summary>history 1 or 2 writes history values.</summary>
    Public Function IsWriteHistory() As Boolean
        Return history = enumHistory.HistoryAndLastValue OrElse history = enumHistory.HistoryOnly
    End Function

    ''' <summary>history 2 and 3 do not write the last value.</summary>
    Public Function IsWriteLastValue() As Boolean
        Return history <> enumHistory.HistoryOnly AndAlso history <> enumHistory.NoHistoryNoLastValue
    End Function

    Public Shared Function GenerateHistoryIntFromInfo(history As Boolean, WriteLastValue As Boolean) As Integer
        If history Then Return If(WriteLastValue, enumHistory.HistoryAndLastValue, enumHistory.HistoryOnly)
        Return If(WriteLastValue, enumHistory.NoHistory, enumHistory.NoHistoryNoLastValue)
    End Function

    ''' <summary>Cuts lastvalueupdate to the start of the DK's time period.</summary>
    Public Sub CutDate()
        DataKonfigTimeperiodHelpers.CutDate(timePeriod, _lastvalueupdate)
    End Sub
#End Region

#Region "Value"
    <Newtonsoft.Json.JsonProperty("LastValue")>
    Private _LastValue As String = ""
    <Newtonsoft.Json.JsonProperty("lastvalueupdate")>
    Private _lastvalueupdate As Date
    Private _IsDirty As Boolean

    ''' <summary>The last value as stored text.</summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property LastValue As String
        Get
            Return _LastValue
        End Get
        Set(value As String)
            _LastValue = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>The value before the last change.</summary>
    Public Property BeforeLastValue As String

    ''' <summary>True after a value was set that is not initial data (not yet stored).</summary>
    <Newtonsoft.Json.JsonIgnore>
    <XmlIgnore>
    Public ReadOnly Property IsDirty As Boolean
        Get
            Return _IsDirty
        End Get
    End Property

    Private Sub SetValue(text As String, IsInitialData As Boolean)
        Dim changed As Boolean = Not String.Equals(_LastValue, text)
        If changed Then BeforeLastValue = _LastValue
        _LastValue = text
        _IsDirty = Not IsInitialData
        OnPropertyChanged(NameOf(LastValue))
        If IsInitialData AndAlso LastValueTriggerEnabled Then
            RaiseEvent ValueChanged(Me, New PropertyChangedEventArgs(NameOf(LastValue)))
        End If
    End Sub

    ''' <summary>The trigger form (IsInitialData with defaultwert 0): raises ValueChanged, keeps the value, returns True.</summary>
    Private Function TriggerOnly(IsInitialData As Boolean, defaultwert As Integer) As Boolean
        If Not IsInitialData OrElse defaultwert <> 0 Then Return False
        If LastValueTriggerEnabled Then RaiseEvent ValueChanged(Me, New PropertyChangedEventArgs(NameOf(LastValue)))
        Return True
    End Function

    ''' <summary>True for initial data of another type than valuetyp (unless valuetyp is _nix): such a write is skipped.</summary>
    Private Function SkipInitial(IsInitialData As Boolean, ParamArray types() As DataKonfigTyp) As Boolean
        Return IsInitialData AndAlso valuetyp <> DataKonfigTyp._nix AndAlso Array.IndexOf(types, valuetyp) < 0
    End Function

    Private Shared Function ToDouble(text As String, ByRef result As Double) As Boolean
        If text Is Nothing Then Return False
        Return Double.TryParse(text, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.CurrentCulture, result) _
            OrElse Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, result)
    End Function

    <Newtonsoft.Json.JsonIgnore>
    Public Property lastvaluetext(Optional IsInitialData As Boolean = False, Optional defaultwert As Integer = 1) As String
        Get
            Return _LastValue
        End Get
        Set(value As String)
            If TriggerOnly(IsInitialData, defaultwert) OrElse SkipInitial(IsInitialData, DataKonfigTyp._String, DataKonfigTyp._XAML, DataKonfigTyp._DateTime) Then Exit Property
            SetValue(value, IsInitialData)
        End Set
    End Property

    ''' <summary>0 or 1; "True"/"False" and numbers are converted (any number other than 0 is 1).</summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property lastvaluebool(Optional IsInitialData As Boolean = False, Optional defaultwert As Integer = 1) As Integer
        Get
            Dim b As Boolean
            If Boolean.TryParse(_LastValue, b) Then Return If(b, 1, 0)
            Dim d As Double
            If ToDouble(_LastValue, d) Then Return If(d <> 0, 1, 0)
            Return defaultwert
        End Get
        Set(value As Integer)
            If TriggerOnly(IsInitialData, defaultwert) OrElse SkipInitial(IsInitialData, DataKonfigTyp._Bool) Then Exit Property
            SetValue(If(value <> 0, 1, 0).ToString(), IsInitialData)
        End Set
    End Property

    <Newtonsoft.Json.JsonIgnore>
    Public Property lastvalueint(Optional IsInitialData As Boolean = False, Optional defaultwert As Integer = 1) As Long
        Get
            Dim l As Long
            If Long.TryParse(_LastValue, l) Then Return l
            Dim d As Double
            If ToDouble(_LastValue, d) AndAlso d >= Long.MinValue AndAlso d <= Long.MaxValue Then Return CLng(d)
            Return defaultwert
        End Get
        Set(value As Long)
            If TriggerOnly(IsInitialData, defaultwert) OrElse SkipInitial(IsInitialData, DataKonfigTyp._Integer) Then Exit Property
            SetValue(value.ToString(), IsInitialData)
        End Set
    End Property

    <Newtonsoft.Json.JsonIgnore>
    Public Property lastvaluenumeric(Optional IsInitialData As Boolean = False, Optional defaultwert As Integer = 1) As Double
        Get
            Dim d As Double
            If ToDouble(_LastValue, d) Then Return d
            Return defaultwert
        End Get
        Set(value As Double)
            If TriggerOnly(IsInitialData, defaultwert) OrElse SkipInitial(IsInitialData, DataKonfigTyp._Numeric) Then Exit Property
            SetValue(value.ToString(), IsInitialData)
        End Set
    End Property

    ''' <summary>The numeric value (lastvaluenumeric) as default property: dk(True, 1) = 2.5.</summary>
    <Newtonsoft.Json.JsonIgnore>
    Default Public Property NumericValue(IsInitialData As Boolean, defaultwert As Integer) As Double
        Get
            Return lastvaluenumeric(IsInitialData, defaultwert)
        End Get
        Set(value As Double)
            lastvaluenumeric(IsInitialData, defaultwert) = value
        End Set
    End Property

    ''' <summary>A text that is no date gives Date.MinValue.</summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property lastvaluedatetime(Optional IsInitialData As Boolean = False, Optional defaultwert As Integer = 1) As Date
        Get
            Dim d As Date
            If Date.TryParse(_LastValue, d) Then Return d
            Return Date.MinValue
        End Get
        Set(value As Date)
            If TriggerOnly(IsInitialData, defaultwert) OrElse SkipInitial(IsInitialData, DataKonfigTyp._DateTime) Then Exit Property
            SetValue(value.ToString(), IsInitialData)
        End Set
    End Property

    ''' <summary>Time of the last value.</summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property lastvalueupdate(Optional IsInitialData As Boolean = False, Optional defaultwert As Integer = 1) As Date
        Get
            Return _lastvalueupdate
        End Get
        Set(value As Date)
            _lastvalueupdate = value
            If Not IsInitialData Then _IsDirty = True
            OnPropertyChanged(NameOf(lastvalueupdate))
        End Set
    End Property

    Public ReadOnly Property beforelastvaluetext As String
        Get
            Return BeforeLastValue
        End Get
    End Property
    Public ReadOnly Property beforelastvaluebool As Integer
        Get
            Return New clsDataKonfig With {._LastValue = BeforeLastValue}.lastvaluebool(True, 0)
        End Get
    End Property
    Public ReadOnly Property beforelastvalueint As Long
        Get
            Return New clsDataKonfig With {._LastValue = BeforeLastValue}.lastvalueint(True, 0)
        End Get
    End Property
    Public ReadOnly Property beforelastvaluenumeric As Double
        Get
            Return New clsDataKonfig With {._LastValue = BeforeLastValue}.lastvaluenumeric(True, 0)
        End Get
    End Property
    ''' <summary>Course of the value: "+" rising, "-" falling, "=" unchanged against the value before (numeric).</summary>
    <Newtonsoft.Json.JsonIgnore>
    <XmlIgnore>
    Public ReadOnly Property course As String
        Get
            Dim current = lastvaluenumeric(True, 0)
            If current > beforelastvaluenumeric Then Return "+"
            If current < beforelastvaluenumeric Then Return "-"
            Return "="
        End Get
    End Property
    Public ReadOnly Property beforelastvaluedatetime As Date
        Get
            Return New clsDataKonfig With {._LastValue = BeforeLastValue}.lastvaluedatetime(True, 0)
        End Get
    End Property

    ''' <summary>Sets the fallback value as new value and raises FallBackHit.</summary>
    Public Sub SetFallBackValue()
        lastvaluenumeric(False) = FallBackWert
        RaiseEvent FallBackHit(Me, New PropertyChangedEventArgs(NameOf(FallBackWert)))
    End Sub
#End Region

#Region "Reflection"
    ''' <summary>The DK property that carries clsAttDKPropType with the given SQL field name (or property name).</summary>
    Public Shared Function GetAttDKPropTypeInfo(prop As enumDKProperties) As PropertyInfo
        Dim name = prop.ToString()
        For Each p In GetType(clsDataKonfig).GetProperties()
            Dim att = p.GetCustomAttribute(Of clsAttDKPropType)()
            If att Is Nothing Then Continue For
            If String.Equals(att._SQLName, name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase) Then Return p
        Next
        Return Nothing
    End Function

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return sName
    End Function

    ''' <summary>Only the first value is used; Nothing or an empty array leaves sName unchanged.</summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Exit Sub
        sName = identifierValues(0)
    End Sub

    ''' <summary>Compares the configuration properties (those with clsAttDKPropType), not the value.</summary>
    Public Function ShallowEquals(other As clsDataKonfig) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsDataKonfig).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Of clsDataKonfig)(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.Datakonfigs
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return New String() {"sName"}
    End Function

    Public Shared Function GetPropertyInfoByName(name As String) As PropertyInfo
        Return GetType(clsDataKonfig).GetProperties().Where(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase)).OrderBy(Function(p) p.GetIndexParameters().Length).FirstOrDefault()
    End Function
#End Region

    Protected Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
