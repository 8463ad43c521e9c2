' Holds one diagram's settings as change-notifying properties and forwards changes in its data
' configurations as a change of DatakonfigCollection. Properties carry a DiagramPropertySetting
' attribute giving the kind of update a change needs and whether Clone copies them, and a
' JsonProperty mark deciding whether they are saved. A hash over a chosen subset of settings is
' stored in SettingsHash and compared by HashEqualTo, so a saved baseline can be told apart from
' later edits. InitDatakonfigs must run after the collection is filled from outside, so items are
' hooked and a baseline hash exists. DiagramUpdateRequestEventArgs packages a settings object with
' the update kind and a date range, taking missing dates from the settings.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Media
Imports Newtonsoft.Json
Imports SiMon
Imports SiMon_Classes
Imports PelroVan.WPF.Business
Imports SiMon_Languages

''' <summary>
''' With opt-in serialization only properties marked JsonProperty are written or read, so
''' SettingsVersion, Filename, SettingsHash, LastDataUpdate and all derived Date and Color
''' properties never reach the JSON.
''' </summary>
<JsonObjectAttribute(MemberSerialization:=MemberSerialization.OptIn)>
Public Class clsDiagramSettings
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Not marked JsonProperty, so a deserialized instance keeps the default 0 unless code sets it.
    ''' </summary>
    Public Property SettingsVersion As Integer
        Set(value As Integer)
            _SettingsVersion = value
            RaisePropertyChanged(NameOf(SettingsVersion))
        End Set
        Get
            Return _SettingsVersion
        End Get
    End Property
    Private _SettingsVersion As Integer

    ''' <summary>
    ''' Cloned but not saved to JSON. It is also one of the inputs of CreateSettingsHash, so
    ''' renaming a diagram changes its hash.
    ''' </summary>
    <DiagramPropertySetting(CloneProperty:=True)>
    Public Property Filename As String
        Set(value As String)
            _Filename = value
            RaisePropertyChanged(NameOf(Filename))
        End Set
        Get
            Return _Filename
        End Get
    End Property
    Private _Filename As String

    ''' <summary>
    ''' Holds the value last stored by UpdateDiagramSettingsHash, not a live value. Edits made since
    ''' then are not reflected until that method runs again.
    ''' </summary>
    Public Property SettingsHash As Integer
        Set(value As Integer)
            _SettingsHash = value
            RaisePropertyChanged(NameOf(SettingsHash))
        End Set
        Get
            Return _SettingsHash
        End Get
    End Property
    Private _SettingsHash As Integer


#Region "Diagram Properties"

    ''' <summary>
    ''' Stored independently of MaxYAxisLimitSet. Nothing in this class checks the flag before the
    ''' limit is read, and neither value feeds the settings hash.
    ''' </summary>
    <JsonPropertyAttribute()>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property MaxYAxisLimit As Double
        Set(value As Double)
            _MaxYAxisLimit = value
            RaisePropertyChanged(NameOf(MaxYAxisLimit))
        End Set
        Get
            Return _MaxYAxisLimit
        End Get
    End Property
    Private _MaxYAxisLimit As Double

    <JsonPropertyAttribute()>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property MaxYAxisLimitSet As Boolean
        Set(value As Boolean)
            _MaxYAxisLimitSet = value
            RaisePropertyChanged(NameOf(MaxYAxisLimitSet))
        End Set
        Get
            Return _MaxYAxisLimitSet
        End Get
    End Property
    Private _MaxYAxisLimitSet As Boolean

    <JsonPropertyAttribute()>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property MinYAxisLimit As Double
        Set(value As Double)
            _MinYAxisLimit = value
            RaisePropertyChanged(NameOf(MinYAxisLimit))
        End Set
        Get
            Return _MinYAxisLimit
        End Get
    End Property
    Private _MinYAxisLimit As Double

    <JsonPropertyAttribute()>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property MinYAxisLimitSet As Boolean
        Set(value As Boolean)
            _MinYAxisLimitSet = value
            RaisePropertyChanged(NameOf(MinYAxisLimitSet))
        End Set
        Get
            Return _MinYAxisLimitSet
        End Get
    End Property
    Private _MinYAxisLimitSet As Boolean


    ''' <summary>
    ''' Kept as the raw string and parsed on demand by FromDate. The string, not the flag, feeds the
    ''' settings hash, so toggling FromDateHasBeenSet alone leaves the hash unchanged.
    ''' </summary>
    <JsonPropertyAttribute()>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Data, CloneProperty:=True)>
    Public Property FromDateString As String
        Set(value As String)
            _FromDateString = value
            RaisePropertyChanged(NameOf(FromDateString))
        End Set
        Get
            Return _FromDateString
        End Get
    End Property
    Private _FromDateString As String

    <JsonPropertyAttribute()>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Data, CloneProperty:=True)>
    Public Property FromDateHasBeenSet As Boolean
        Set(value As Boolean)
            _FromDateHasBeenSet = value
            RaisePropertyChanged(NameOf(FromDateHasBeenSet))
        End Set
        Get
            Return _FromDateHasBeenSet
        End Get
    End Property
    Private _FromDateHasBeenSet As Boolean

    ''' <summary>
    ''' Parsed again on every read and never cached, and no PropertyChanged is raised for it. When
    ''' the flag is false it returns Date.MinValue, an open lower bound, whatever FromDateString
    ''' holds.
    ''' </summary>
    Public ReadOnly Property FromDate As Date
        Get
            If FromDateHasBeenSet Then
                Return DiagramSettingsParser.ParseDateStringToDate(FromDateString, DateIdentifier.FromDate)
            Else
                Return Date.MinValue
            End If
        End Get
    End Property


    <JsonPropertyAttribute()>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Data, CloneProperty:=True)>
    Public Property ToDateString As String
        Set(value As String)
            _ToDateString = value
            RaisePropertyChanged(NameOf(ToDateString))
        End Set
        Get
            Return _ToDateString
        End Get
    End Property
    Private _ToDateString As String

    <JsonPropertyAttribute()>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Data, CloneProperty:=True)>
    Public Property ToDateHasBeenSet As Boolean
        Set(value As Boolean)
            _ToDateHasBeenSet = value
            RaisePropertyChanged(NameOf(ToDateHasBeenSet))
        End Set
        Get
            Return _ToDateHasBeenSet
        End Get
    End Property
    Private _ToDateHasBeenSet As Boolean

    ''' <summary>
    ''' Mirrors FromDate, but an unset end falls back to Date.MaxValue, so an unset pair covers the
    ''' full date range.
    ''' </summary>
    Public ReadOnly Property ToDate As Date
        Get
            If ToDateHasBeenSet Then
                Return DiagramSettingsParser.ParseDateStringToDate(ToDateString, DateIdentifier.ToDate)
            Else
                Return Date.MaxValue
            End If
        End Get
    End Property

    ''' <summary>
    ''' Tagged DataAndBehaviour, so listeners reading the attribute treat a change as needing both a
    ''' data reload and a behaviour change. It is not part of the hash.
    ''' </summary>
    <JsonPropertyAttribute()>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.DataAndBehaviour, CloneProperty:=True)>
    Public Property OnlyLastValue As Boolean
        Set(value As Boolean)
            _OnlyLastValue = value
            RaisePropertyChanged(NameOf(OnlyLastValue))
        End Set
        Get
            Return _OnlyLastValue
        End Get
    End Property
    Private _OnlyLastValue As Boolean


    ''' <summary>
    ''' Not part of the settings hash, so changing the limit or its flag does not make HashEqualTo
    ''' report a difference.
    ''' </summary>
    <JsonPropertyAttribute()>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Data, CloneProperty:=True)>
    Public Property MaxDataLimit As Integer
        Set(value As Integer)
            _MaxDataLimit = value
            RaisePropertyChanged(NameOf(MaxDataLimit))
        End Set
        Get
            Return _MaxDataLimit
        End Get
    End Property
    Private _MaxDataLimit As Integer

    <JsonPropertyAttribute()>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Data, CloneProperty:=True)>
    Public Property MaxDataLimitHasBeenSet As Boolean
        Set(value As Boolean)
            _MaxDataLimitHasBeenSet = value
            RaisePropertyChanged(NameOf(MaxDataLimitHasBeenSet))
        End Set
        Get
            Return _MaxDataLimitHasBeenSet
        End Get
    End Property
    Private _MaxDataLimitHasBeenSet As Boolean

    ''' <summary>
    ''' A plain auto-property: setting it raises no PropertyChanged and it is not saved to JSON,
    ''' though Clone copies it.
    ''' </summary>
    <DiagramPropertySetting(CloneProperty:=True)>
    Public Property LastDataUpdate As Date

    ''' <summary>
    ''' A view of RefreshTimerValue in seconds that is not stored or saved itself. A value of 0 or
    ''' less reads as TimeSpan.Zero. The setter goes through CInt, which rounds to the nearest whole
    ''' number with ties to even: 90.6 s stores 91 and 2.5 s stores 2. A span above Integer.MaxValue
    ''' seconds throws OverflowException. Change notification comes only from RefreshTimerValue.
    ''' </summary>
    Public Property RefreshTimerTimespan As TimeSpan
        Get
            If RefreshTimerValue > 0 Then
                Return TimeSpan.FromSeconds(RefreshTimerValue)
            Else
                Return TimeSpan.Zero
            End If
        End Get
        Set(value As TimeSpan)
            RefreshTimerValue = CInt(value.TotalSeconds)
        End Set
    End Property

    ''' <summary>
    ''' Seconds between refreshes. It feeds the settings hash, so changing the interval counts as a
    ''' change to the settings.
    ''' </summary>
    <JsonPropertyAttribute()>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Behaviour, CloneProperty:=True)>
    Public Property RefreshTimerValue As Integer
        Set(value As Integer)
            _RefreshTimerValue = value
            RaisePropertyChanged(NameOf(RefreshTimerValue))
        End Set
        Get
            Return _RefreshTimerValue
        End Get
    End Property
    Private _RefreshTimerValue As Integer

    <JsonPropertyAttribute()>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Behaviour, CloneProperty:=True)>
    Public Property RefreshTimerBehaviour As RefreshBehaviour
        Set(value As RefreshBehaviour)
            _RefreshTimerBehaviour = value
            RaisePropertyChanged(NameOf(RefreshTimerBehaviour))
        End Set
        Get
            Return _RefreshTimerBehaviour
        End Get
    End Property
    Private _RefreshTimerBehaviour As RefreshBehaviour

    <JsonPropertyAttribute()>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Behaviour, CloneProperty:=True)>
    Public Property RefreshTimerHasBeenSet As Boolean
        Set(value As Boolean)
            _RefreshTimerHasBeenSet = value
            RaisePropertyChanged(NameOf(RefreshTimerHasBeenSet))
        End Set
        Get
            Return _RefreshTimerHasBeenSet
        End Get
    End Property
    Private _RefreshTimerHasBeenSet As Boolean

    ''' <summary>
    ''' Explicitly excluded from JSON, so it lasts only for the session. Clone still copies it.
    ''' </summary>
    <JsonIgnoreAttribute()>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Behaviour, CloneProperty:=True)>
    Public Property DisableRefreshTimer As Boolean
        Set(value As Boolean)
            _DisableRefreshTimer = value
            RaisePropertyChanged(NameOf(DisableRefreshTimer))
        End Set
        Get
            Return _DisableRefreshTimer
        End Get
    End Property
    Private _DisableRefreshTimer As Boolean

    ''' <summary>
    ''' Part of the settings hash.
    ''' </summary>
    <JsonPropertyAttribute()>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Behaviour, CloneProperty:=True)>
    Public Property ShowLiveChanges As Boolean
        Set(value As Boolean)
            _ShowLiveChanges = value
            RaisePropertyChanged(NameOf(ShowLiveChanges))
        End Set
        Get
            Return _ShowLiveChanges
        End Get
    End Property
    Private _ShowLiveChanges As Boolean

    <JsonPropertyAttribute()>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Behaviour, CloneProperty:=True)>
    Public Property OverwriteFromAndToDateRanges As Boolean
        Set(value As Boolean)
            _OverwriteFromAndToDateRanges = value
            RaisePropertyChanged(NameOf(OverwriteFromAndToDateRanges))
        End Set
        Get
            Return _OverwriteFromAndToDateRanges
        End Get
    End Property
    Private _OverwriteFromAndToDateRanges As Boolean

    ''' <summary>
    ''' Saved and cloned like the other behaviour settings, but FromDate and ToDate never read it.
    ''' It is separate from FromDateString.
    ''' </summary>
    <JsonPropertyAttribute()>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Behaviour, CloneProperty:=True)>
    Public Property OverwrittenFromDate As Date
        Set(value As Date)
            _OverwrittenFromDate = value
            RaisePropertyChanged(NameOf(OverwrittenFromDate))
        End Set
        Get
            Return _OverwrittenFromDate
        End Get
    End Property
    Private _OverwrittenFromDate As Date

    <JsonPropertyAttribute()>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.Behaviour, CloneProperty:=True)>
    Public Property OverwrittenToDate As Date
        Set(value As Date)
            _OverwrittenToDate = value
            RaisePropertyChanged(NameOf(OverwrittenToDate))
        End Set
        Get
            Return _OverwrittenToDate
        End Get
    End Property
    Private _OverwrittenToDate As Date


    <JsonPropertyAttribute()>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property ShowXAxis As Boolean
        Set(value As Boolean)
            _ShowXAxis = value
            RaisePropertyChanged(NameOf(ShowXAxis))
        End Set
        Get
            Return _ShowXAxis
        End Get
    End Property
    Private _ShowXAxis As Boolean

    <JsonPropertyAttribute()>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property ShowYAxis As Boolean
        Set(value As Boolean)
            _ShowYAxis = value
            RaisePropertyChanged(NameOf(ShowYAxis))
        End Set
        Get
            Return _ShowYAxis
        End Get
    End Property
    Private _ShowYAxis As Boolean

    <JsonPropertyAttribute()>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property FontColorString As String
        Set(value As String)
            _FontColorString = value
            RaisePropertyChanged(NameOf(FontColorString))
        End Set
        Get
            Return _FontColorString
        End Get
    End Property
    Private _FontColorString As String
    ''' <summary>
    ''' Derived from FontColorString and not saved itself. An unparsable or missing string reads as
    ''' black. Assigning Nothing is ignored and leaves the string as it was. A value is stored as
    ''' hex, and notification is raised for FontColorString only.
    ''' </summary>
    Public Property FontColor As Color?
        Get
            Return If(ColorParser.ParseStringColorToColor(FontColorString), Colors.Black)
        End Get
        Set(value As Color?)
            If value Is Nothing Then Return
            FontColorString = ColorParser.ParseColorToHex(value.Value)
        End Set
    End Property

    <JsonPropertyAttribute()>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property AxisLineColorString As String
        Set(value As String)
            _AxisLineColorString = value
            RaisePropertyChanged(NameOf(AxisLineColorString))
        End Set
        Get
            Return _AxisLineColorString
        End Get
    End Property
    Private _AxisLineColorString As String
    ''' <summary>
    ''' Same pattern as FontColor: unparsable strings read as black and Nothing is ignored on
    ''' assignment.
    ''' </summary>
    Public Property AxisLineColor As Color?
        Get
            Return If(ColorParser.ParseStringColorToColor(AxisLineColorString), Colors.Black)
        End Get
        Set(value As Color?)
            If value Is Nothing Then Return
            AxisLineColorString = ColorParser.ParseColorToHex(value.Value)
        End Set
    End Property

    <JsonPropertyAttribute()>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property ShowZoomBar As Boolean
        Set(value As Boolean)
            _ShowZoomBar = value
            RaisePropertyChanged(NameOf(ShowZoomBar))
        End Set
        Get
            Return _ShowZoomBar
        End Get
    End Property
    Private _ShowZoomBar As Boolean


    <JsonPropertyAttribute()>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property LegendFontColorString As String
        Set(value As String)
            _LegendFontColorString = value
            RaisePropertyChanged(NameOf(LegendFontColorString))
        End Set
        Get
            Return _LegendFontColorString
        End Get
    End Property
    Private _LegendFontColorString As String
    ''' <summary>
    ''' Same pattern as FontColor, falling back to black when the string cannot be parsed.
    ''' </summary>
    Public Property LegendFontColor As Color?
        Get
            Return If(ColorParser.ParseStringColorToColor(LegendFontColorString), Colors.Black)
        End Get
        Set(value As Color?)
            If value Is Nothing Then Return
            LegendFontColorString = ColorParser.ParseColorToHex(value.Value)
        End Set
    End Property

    <JsonPropertyAttribute()>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property LegendBackgroundColorString As String
        Set(value As String)
            _LegendBackgroundColorString = value
            RaisePropertyChanged(NameOf(LegendBackgroundColorString))
        End Set
        Get
            Return _LegendBackgroundColorString
        End Get
    End Property
    Private _LegendBackgroundColorString As String
    ''' <summary>
    ''' Also falls back to black when the string cannot be parsed, as the text colour properties do.
    ''' </summary>
    Public Property LegendBackgroundColor As Color?
        Get
            Return If(ColorParser.ParseStringColorToColor(LegendBackgroundColorString), Colors.Black)
        End Get
        Set(value As Color?)
            If value Is Nothing Then Return
            LegendBackgroundColorString = ColorParser.ParseColorToHex(value.Value)
        End Set
    End Property

    <JsonPropertyAttribute()>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property ShowLegend As Boolean
        Set(value As Boolean)
            _ShowLegend = value
            RaisePropertyChanged(NameOf(ShowLegend))
        End Set
        Get
            Return _ShowLegend
        End Get
    End Property
    Private _ShowLegend As Boolean

    <JsonPropertyAttribute()>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property LegendPlacement As LegendPlacement
        Set(value As LegendPlacement)
            _LegendPlacement = value
            RaisePropertyChanged(NameOf(LegendPlacement))
        End Set
        Get
            Return _LegendPlacement
        End Get
    End Property
    Private _LegendPlacement As LegendPlacement

    <JsonPropertyAttribute()>
    <DiagramPropertySetting(OnlyUIChange:=True, CloneProperty:=True)>
    Public Property LegendWidth As Double
        Set(value As Double)
            _LegendWidth = value
            RaisePropertyChanged(NameOf(LegendWidth))
        End Set
        Get
            Return _LegendWidth
        End Get
    End Property
    Private _LegendWidth As Double


    ''' <summary>
    ''' Excluded from reflective cloning. Clone copies the entries one by one through AddDK, so the
    ''' clone gets its own collection holding the same item objects. Assigning a new collection here
    ''' attaches no item handlers; call InitDatakonfigs afterwards.
    ''' </summary>
    <JsonPropertyAttribute()>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.DataAndBehaviour, CloneProperty:=False)>
    Public Property DatakonfigCollection As ObjectModel.ObservableCollection(Of clsDiagramDataKonfig)
        Set(value As ObjectModel.ObservableCollection(Of clsDiagramDataKonfig))
            _DatakonfigCollection = value
            RaisePropertyChanged(NameOf(DatakonfigCollection))
        End Set
        Get
            Return _DatakonfigCollection
        End Get
    End Property
    ''' <summary>
    ''' Starts as an empty collection, so AddDK and ClearDKs work on a fresh instance before any
    ''' assignment.
    ''' </summary>
    Private _DatakonfigCollection As New ObjectModel.ObservableCollection(Of clsDiagramDataKonfig)


    ''' <summary>
    ''' Part of the settings hash, so switching diagram type counts as a settings change.
    ''' </summary>
    <JsonPropertyAttribute()>
    <DiagramPropertySetting(DataUpdateBehaviour:=DiagramDataUpdateBehaviour.DataAndBehaviour, CloneProperty:=True)>
    Public Property SelectedDiagramType As DiagramType
        Set(value As DiagramType)
            _SelectedDiagramType = value
            RaisePropertyChanged(NameOf(SelectedDiagramType))
        End Set
        Get
            Return _SelectedDiagramType
        End Get
    End Property
    Private _SelectedDiagramType As DiagramType

#End Region

#Region "NotifyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Every setter passes NameOf explicitly, so the CallerMemberName default is only a fallback.
    ''' </summary>
    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

    ''' <summary>
    ''' Entries are unique by DK. A configuration whose DK equals an existing one is silently
    ''' skipped and gets no handler. The stored hash is not updated, so call
    ''' UpdateDiagramSettingsHash when the new set should become the baseline.
    ''' </summary>
    Public Sub AddDK(diagdk As clsDiagramDataKonfig)
        If DatakonfigCollection.Any(Function(x) x.DK.Equals(diagdk.DK)) = True Then Return
        DatakonfigCollection.Add(diagdk)
        AddHandler diagdk.PropertyChanged, AddressOf DiagDKPropertyChangedHandler
    End Sub

    ''' <summary>
    ''' Handlers are detached before clearing, so removed items stop forwarding changes to this
    ''' object. Clear raises the collection's own change event, not this class's PropertyChanged.
    ''' </summary>
    Public Sub ClearDKs()
        For Each dk As clsDiagramDataKonfig In DatakonfigCollection
            RemoveHandler dk.PropertyChanged, AddressOf DiagDKPropertyChangedHandler
        Next
        DatakonfigCollection.Clear()
    End Sub

    ''' <summary>
    ''' Updates the hash code of the diagrams settings. Can be usefule, if settings are chaged by the user, 
    ''' which are not part of the hash or to recognizes if changes have been discarded.
    ''' </summary>
    Public Function UpdateDiagramSettingsHash(Optional printInfo As Boolean = True) As Integer
        ' The old value is read before the new one is stored so both can be printed. Storing
        ' through the property raises PropertyChanged for SettingsHash.
        Dim oldHash As Integer = SettingsHash
        Dim newhash = CreateSettingsHash()
        If printInfo Then Console.WriteLine(String.Format(Resources.update_old_hash, oldHash, newhash))
        SettingsHash = newhash
        Return newhash
    End Function


    ''' <summary>
    ''' Attaches the forwarding handler to items already in the collection, such as those filled by
    ''' JSON deserialization, then records the baseline hash. Calling it twice on the same items
    ''' attaches the handler twice, so run it once per set of items.
    ''' </summary>
    Public Sub InitDatakonfigs()
        For Each dk In DatakonfigCollection
            AddHandler dk.PropertyChanged, AddressOf DiagDKPropertyChangedHandler
        Next
        UpdateDiagramSettingsHash()
    End Sub

    ''' <summary>
    ''' Detaches every item handler and empties the collection.
    ''' </summary>
    Public Sub CleanUp()
        ClearDKs()
    End Sub


    ''' <summary>
    ''' Returns a clone of the this instance.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>If a new property is added instead of cloning it by reflection, please add the clone in this function</remarks>
    Public Function Clone() As clsDiagramSettings
        ' Each property's value is set on the new instance by reflection, with no deep copy, so
        ' reference-typed values are shared with the original. Every set raises PropertyChanged on
        ' the clone before anyone can listen to it.
        Dim newClone = New clsDiagramSettings

        For Each prop In Me.GetType().GetProperties()
            ' Properties for which the helper reports no setting, or one with CloneProperty false,
            ' are skipped. DatakonfigCollection falls here and is copied by the loop below.
            Dim propSettingInfo = DiagramSettingAttributeHelper.GetDiagramPropertySetting(Me.GetType(), prop.Name)
            If propSettingInfo IsNot Nothing AndAlso propSettingInfo.CloneProperty = True Then
                Dim value = prop.GetValue(Me)
                newClone.GetType().InvokeMember(prop.Name, Reflection.BindingFlags.SetProperty, Nothing, newClone, New Object() {value})
            End If

        Next

        ' AddDK attaches the clone's own handler to each shared item. A later change in one item
        ' therefore raises PropertyChanged on both the original and the clone.
        For Each dk In DatakonfigCollection
            newClone.AddDK(dk)
        Next

        ' Gives the clone a stored hash computed from its copied values. It prints the old and new
        ' hash because printInfo defaults to true.
        newClone.UpdateDiagramSettingsHash()

        Return newClone
    End Function

    ''' <summary>
    ''' Any property change in any item is reported as a change of DatakonfigCollection. The stored
    ''' hash is not recomputed here.
    ''' </summary>
    Private Sub DiagDKPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        RaisePropertyChanged(NameOf(DatakonfigCollection))
    End Sub

    ''' <summary>
    ''' Only the item names, both date strings, the refresh interval, ShowLiveChanges, Filename and
    ''' the diagram type feed the hash. Colours, axis limits, the HasBeenSet flags, OnlyLastValue
    ''' and MaxDataLimit do not.
    ''' </summary>
    Private Function CreateSettingsHash() As Integer
        Dim separator = 124
        ' Names are sorted before being joined with character 124, the vertical bar, so the item
        ' order does not matter. Items named B and A both give "A|B".
        Dim dkNames As String = String.Join(ChrW(separator), DatakonfigCollection.OrderBy(Function(x) x.DKSName).Select(Function(x) x.DKSName))
        Dim settings = New With {Key .dkHash = dkNames,
         Key .vonHash = FromDateString, Key .bisHash = ToDateString, Key .refreshTimerHash = RefreshTimerValue,
         Key .liveChangeHash = ShowLiveChanges, Key .diagramname = Filename,
         Key .diagramType = SelectedDiagramType}
        ' A VB anonymous type with Key fields builds its hash from those key values. Equal inputs
        ' give equal hashes, but different inputs can collide.
        Return settings.GetHashCode
    End Function

    ''' <summary>
    ''' Compares the stored hashes, not freshly computed ones, so both objects must have been hashed
    ''' after their last relevant edit. other must not be Nothing.
    ''' </summary>
    Public Function HashEqualTo(other As clsDiagramSettings) As Boolean
        Return SettingsHash = other.SettingsHash
    End Function
End Class

''' <summary>
''' Carries one diagram update request: the settings, which kind of update is needed and the date
''' range to load.
''' </summary>
Public Class DiagramUpdateRequestEventArgs
    Inherits EventArgs

    Public Sub New(diagramSettings As clsDiagramSettings, updateBehaviour As DiagramDataUpdateBehaviour, Optional fromDate As Date? = Nothing, Optional toDate As Date? = Nothing)
        _DiagramSettings = diagramSettings
        _UpdateBehaviour = updateBehaviour
        ' The If operator evaluates only the chosen branch, so diagramSettings is read only when a
        ' date is omitted. A missing date takes the settings' FromDate or ToDate at construction
        ' time, Date.MinValue or Date.MaxValue when unset, and later edits to the settings do not
        ' change it.
        _UpdateFromDate = If(fromDate.HasValue, fromDate.Value, diagramSettings.FromDate)
        _UpdateToDate = If(toDate.HasValue, toDate.Value, diagramSettings.ToDate)
    End Sub

    ''' <summary>
    ''' Read-only auto-properties whose backing fields are assigned only in the constructor.
    ''' </summary>
    Public ReadOnly Property UpdateToDate As DateTime

    Public ReadOnly Property UpdateFromDate As DateTime

    Public ReadOnly Property DiagramSettings As clsDiagramSettings

    Public ReadOnly Property UpdateBehaviour As DiagramDataUpdateBehaviour

End Class
