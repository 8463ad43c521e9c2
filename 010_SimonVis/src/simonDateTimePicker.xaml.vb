' Wraps a MahApps DateTimePicker named Picker in a control that mirrors one value of a
' clsDataKonfig object and posts edits back through the websocket sender. Each display setting is
' a dependency property whose change callback copies the new value onto Picker. On Loaded the
' control resolves its clsDataKonfig, either given directly or looked up in the cache by the
' TargetDataKonfig key, subscribes to its ValueChanged, parses its LastValue with the de-DE
' culture into CurrentValue, and only then listens to its own PropertyChanged. From then on a
' change of CurrentValue is compared with the stored value and sent only when the two differ.
' Unloaded removes both handlers again.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports MahApps.Metro.Controls

''' <summary>
''' Interaktionslogik für simonDateTimePicker.xaml
''' </summary>
Public Class simonDateTimePicker
    Inherits SimonControlBase

#Region "Fields"
    ''' <summary>
    ''' Key into CacheInstance.NewDKCacheDictionary. Loaded reads it only while
    ''' TargetDataKonfigObject is still Nothing, so once an object is resolved, setting a different
    ''' key leaves the bound object as it was.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty = DependencyProperty.Register("TargetDataKonfig", GetType(String), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.SubPropertiesDoNotAffectRender, New PropertyChangedCallback(AddressOf TargetDataKonfigChanged)))
    ''' <summary>
    ''' The change callback copies every new value into the plain _TargetDataKonfigObjectForThreads
    ''' field, and that field is what ParseDKObjValue and SendChangeIfNeeded read.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigObjectProperty As DependencyProperty = DependencyProperty.Register("TargetDataKonfigObject", GetType(SiMon_Classes.clsDataKonfig), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.SubPropertiesDoNotAffectRender, New PropertyChangedCallback(AddressOf TargetDataKonfigObjectChanged)))
    ''' <summary>
    ''' Each registration from here on mirrors the Picker setting of the same name. WPF does not run
    ''' a PropertyChangedCallback for a registered default, so these defaults stay on this control
    ''' and Picker keeps its own values until the property is actually set.
    ''' </summary>
    Public Shared ReadOnly CalendarStyleProperty As DependencyProperty = DependencyProperty.Register("CalendarStyle", GetType(Style), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf CalendarStyleChanged)))
    Public Shared ReadOnly CultureProperty As DependencyProperty = DependencyProperty.Register("Culture", GetType(CultureInfo), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf CultureChanged)))
    Public Shared ReadOnly DisplayDateProperty As DependencyProperty = DependencyProperty.Register("DisplayDate", GetType(DateTime?), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf DisplayDateChanged)))
    Public Shared ReadOnly DisplayDateEndProperty As DependencyProperty = DependencyProperty.Register("DisplayDateEnd", GetType(DateTime?), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf DisplayDateEndChanged)))
    Public Shared ReadOnly DisplayDateStartProperty As DependencyProperty = DependencyProperty.Register("DisplayDateStart", GetType(DateTime?), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf DisplayDateStartChanged)))
    ''' <summary>
    ''' The Monday default describes this control only and reaches Picker only after FirstDayOfWeek
    ''' is explicitly assigned.
    ''' </summary>
    Public Shared ReadOnly FirstDayOfWeekProperty As DependencyProperty = DependencyProperty.Register("FirstDayOfWeek", GetType(System.DayOfWeek), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(DayOfWeek.Monday, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf FirstDayOfWeekChanged)))
    Public Shared ReadOnly HandVisibilityProperty As DependencyProperty = DependencyProperty.Register("HandVisibility", GetType(TimePartVisibility), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(TimePartVisibility.HourMinute, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf HandVisibilityChanged)))
    Public Shared ReadOnly HoursItemStringFormatProperty As DependencyProperty = DependencyProperty.Register("HoursItemStringFormat", GetType(String), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf HoursItemStringFormatChanged)))
    Public Shared ReadOnly IsClockVisibleProperty As DependencyProperty = DependencyProperty.Register("IsClockVisible", GetType(Boolean), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf IsClockVisibleChanged)))
    Public Shared ReadOnly IsDropDownOpenProperty As DependencyProperty = DependencyProperty.Register("IsDropDownOpen", GetType(Boolean), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf IsDropDownOpenChanged)))
    Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty = DependencyProperty.Register("IsReadOnly", GetType(Boolean), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf IsReadOnlyChanged)))
    Public Shared ReadOnly IsTodayHighlightedProperty As DependencyProperty = DependencyProperty.Register("IsTodayHighlighted", GetType(Boolean), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf IsTodayHighlightedChanged)))
    Public Shared ReadOnly MinutesItemStringFormatProperty As DependencyProperty = DependencyProperty.Register("MinutesItemStringFormat", GetType(String), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf MinutesItemStringFormatChanged)))
    ''' <summary>
    ''' The default is whichever member of SiMon_Classes.Orientation has the underlying value 0.
    ''' </summary>
    Public Shared ReadOnly OrientationProperty As DependencyProperty = DependencyProperty.Register("Orientation", GetType(SiMon_Classes.Orientation), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(CType(0, SiMon_Classes.Orientation), FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OrientationChanged)))
    Public Shared ReadOnly PickerVisibilityProperty As DependencyProperty = DependencyProperty.Register("PickerVisibility", GetType(TimePartVisibility), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(TimePartVisibility.HourMinute, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf PickerVisibilityChanged)))
    Public Shared ReadOnly SecondsItemStringFormatProperty As DependencyProperty = DependencyProperty.Register("SecondsItemStringFormat", GetType(String), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf SecondsItemStringFormatChanged)))
    Public Shared ReadOnly SelectedDateFormatProperty As DependencyProperty = DependencyProperty.Register("SelectedDateFormat", GetType(DatePickerFormat), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(DatePickerFormat.Long, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf SelectedDateFormatChanged)))
    ''' <summary>
    ''' DateTime.Now is evaluated once, when this shared field is initialized, so every instance
    ''' reports that same moment as its default rather than its own creation time.
    ''' </summary>
    Public Shared ReadOnly SelectedDateTimeProperty As DependencyProperty = DependencyProperty.Register("SelectedDateTime", GetType(DateTime?), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(DateTime.Now, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf SelectedDateTimeChanged)))
    Public Shared ReadOnly SelectedTimeFormatProperty As DependencyProperty = DependencyProperty.Register("SelectedTimeFormat", GetType(TimePickerFormat), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(TimePickerFormat.Long, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf SelectedTimeFormatChanged)))
    ''' <summary>
    ''' Defaults to Nothing. A sequence assigned later is passed to Picker as the hour items, and
    ''' SourceMinutes and SourceSeconds below work the same way.
    ''' </summary>
    Public Shared ReadOnly SourceHoursProperty As DependencyProperty = DependencyProperty.Register("SourceHours", GetType(IEnumerable(Of Integer)), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf SourceHoursChanged)))
    Public Shared ReadOnly SourceMinutesProperty As DependencyProperty = DependencyProperty.Register("SourceMinutes", GetType(IEnumerable(Of Integer)), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf SourceMinutesChanged)))
    Public Shared ReadOnly SourceSecondsProperty As DependencyProperty = DependencyProperty.Register("SourceSeconds", GetType(IEnumerable(Of Integer)), GetType(simonDateTimePicker), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf SourceSecondsChanged)))
#End Region 'Fields

#Region "Constructors"
    ''' <summary>
    ''' InitializeComponent builds the XAML tree that contains Picker, so it must run before any
    ''' property callback can reach Picker.
    ''' </summary>
    Public Sub New()
        Me.InitializeComponent()
    End Sub
#End Region 'Constructors


    ' --> nur für Threaded DataKonfig Werte
    Private _TargetDataKonfigObjectForThreads As SiMon_Classes.clsDataKonfig
    ''' <summary>
    ''' Date.MaxValue marks that no stored value has been parsed yet. It is replaced by the first
    ''' successful parse in ParseDKObjValue.
    ''' </summary>
    Private _CurrentValue As Date = Date.MaxValue

#Region "Methods"
    ''' <summary>
    ''' Resolves the clsDataKonfig and wires the two-way sync. If neither an object nor a key is
    ''' given, or the key is not in the cache, it returns before subscribing, and the control then
    ''' neither shows nor sends stored values.
    ''' </summary>
    Private Sub simonDateTimePicker_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            If SiMon_Classes.PortingFromFramework.IsNothing(TargetDataKonfigObject) Then
                If String.IsNullOrEmpty(TargetDataKonfig) Then Exit Sub

                ' Aus dem Cache versuchen laden
                If Not CacheInstance.NewDKCacheDictionary.TryGetValue(TargetDataKonfig, TargetDataKonfigObject) Then
                    Exit Sub
                End If
            End If

            ' Later changes of the stored value re-run ParseDKObjValue. Unloaded removes this
            ' handler, so loading the control again does not subscribe twice.
            AddHandler TargetDataKonfigObject.ValueChanged, AddressOf TargetDataKonfigObject_ValueChanged

            ' Parsing happens before the PropertyChanged handler below is attached, so loading the
            ' initial stored value into CurrentValue is not treated as an edit and sends nothing.
            ParseDKObjValue()

            AddHandler PropertyChanged, AddressOf simonDateTimePicker_PropertyChanged

        Catch ex As Exception
            ' Failures here are only logged. The control stays usable, but it may be left without
            ' one or both handlers attached.
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Bridges local edits to the store. Only the CurrentValue name is acted on, and notifications
    ''' for every other property name fall through the Select Case.
    ''' </summary>
    Private Sub simonDateTimePicker_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Try
            Select Case e.PropertyName
                Case "CurrentValue"
                    SendChangeIfNeeded()
            End Select

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Guards on the dependency property rather than the thread field. If Loaded returned early the
    ''' object is Nothing and no handler was attached, so there is nothing to remove.
    ''' </summary>
    Private Sub simonDateTimePicker_Unloaded(sender As Object, e As RoutedEventArgs)
        Try
            If SiMon_Classes.PortingFromFramework.IsNothing(TargetDataKonfigObject) Then Exit Sub

            RemoveHandler TargetDataKonfigObject.ValueChanged, AddressOf TargetDataKonfigObject_ValueChanged

            ' Removing this handler stops CurrentValue edits from being posted while the control
            ' is unloaded, even if CurrentValue is still assigned from code.
            RemoveHandler PropertyChanged, AddressOf simonDateTimePicker_PropertyChanged

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs whenever the bound clsDataKonfig reports a change. It re-reads LastValue through
    ''' ParseDKObjValue instead of using the event arguments.
    ''' </summary>
    Private Sub TargetDataKonfigObject_ValueChanged(sender As Object, e As PropertyChangedEventArgs)
        Try
            ParseDKObjValue()

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the stored text into CurrentValue. LastValue must be date text in de-DE form,
    ''' day.month.year followed by the time. Text that does not parse leaves CurrentValue unchanged,
    ''' so it keeps Date.MaxValue until a first valid value arrives.
    ''' </summary>
    Private Sub ParseDKObjValue()
        Try
            If SiMon_Classes.PortingFromFramework.IsNothing(TargetDataKonfigObjectForThreads) Then Exit Sub

            ' Nothing for a Date is Date.MinValue. That value is never used here, because
            ' CurrentValue is only assigned when TryParse succeeds and overwrites it.
            Dim TempDateTime As Date = Nothing

            ' A fixed de-DE culture is used instead of the current culture, so the same text
            ' parses the same way on every machine. SendChangeIfNeeded formats with the same
            ' culture, so values written and read back match.
            If Date.TryParse(TargetDataKonfigObjectForThreads.LastValue, CultureInfo.GetCultureInfo("de-DE"), Globalization.DateTimeStyles.None, TempDateTime) Then
                ' If this assignment raises PropertyChanged for CurrentValue after Loaded,
                ' SendChangeIfNeeded parses the same LastValue and finds the two equal, so a value
                ' that came from the store is not posted back.
                CurrentValue = TempDateTime
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Posts CurrentValue only when it differs from the value currently held by the clsDataKonfig.
    ''' This keeps an unchanged value from being re-sent on every notification.
    ''' </summary>
    Private Sub SendChangeIfNeeded()
        Try
            Dim CheckTempDateTime As Date = Nothing
            Dim SetTempDateTime As Date = CurrentValue

            ' The TryParse result is ignored. If LastValue does not parse, CheckTempDateTime stays
            ' Date.MinValue, so any other CurrentValue counts as different and is sent.
            Date.TryParse(TargetDataKonfigObjectForThreads.LastValue, CultureInfo.GetCultureInfo("de-DE"), Globalization.DateTimeStyles.None, CheckTempDateTime)

            ' The comparison uses Date values down to the tick, not text. Two LastValue spellings
            ' of the same moment therefore compare equal and cause no send.
            If CheckTempDateTime = SetTempDateTime Then Exit Sub

            ' Sends the de-DE general date and time form of the value, the format ParseDKObjValue
            ' reads back with the same culture.
            CacheInstance.WebsocketSender.PostDKToWebsocket(TargetDataKonfigObjectForThreads, SetTempDateTime.ToString(CultureInfo.GetCultureInfo("de-DE")), "")

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property TargetDataKonfig As String
        Get
            ' GetValue returns Object. It is converted to String implicitly, as in every getter of
            ' this class.
            Return Me.GetValue(TargetDataKonfigProperty)
        End Get
        Set(value As String)
            Me.SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property

    Private Shared Sub TargetDataKonfigChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An ordinary CLR property, not a dependency property. Getting and setting touch only the
    ''' backing field and raise no change notification here.
    ''' </summary>
    Public Property TargetDataKonfigObjectForThreads As SiMon_Classes.clsDataKonfig
        Get
            Return _TargetDataKonfigObjectForThreads
        End Get
        Set(value As SiMon_Classes.clsDataKonfig)
            _TargetDataKonfigObjectForThreads = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning this from code or a binding runs TargetDataKonfigObjectChanged. It does not
    ''' subscribe to ValueChanged, which only happens in Loaded.
    ''' </summary>
    Public Property TargetDataKonfigObject As SiMon_Classes.clsDataKonfig
        Get
            Return Me.GetValue(TargetDataKonfigObjectProperty)
        End Get
        Set(value As SiMon_Classes.clsDataKonfig)
            Me.SetValue(TargetDataKonfigObjectProperty, value)
        End Set
    End Property

    Private Shared Sub TargetDataKonfigObjectChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' d is cast to this control because the property was registered with
            ' simonDateTimePicker as owner. e.NewValue is converted implicitly, and a Nothing
            ' value clears the thread field as well.
            DirectCast(d, simonDateTimePicker).TargetDataKonfigObjectForThreads = e.NewValue

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Plain property backed by _CurrentValue, not a dependency property. Storing goes through
    ''' SetProperty from SimonControlBase, and the PropertyChanged handler attached in Loaded reacts
    ''' to the name CurrentValue.
    ''' </summary>
    Public Property CurrentValue As DateTime
        Get
            Return _CurrentValue
        End Get
        Set(value As DateTime)
            ' SetProperty receives the backing field ByRef, so it can both compare and overwrite
            ' _CurrentValue.
            SetProperty(_CurrentValue, value)
        End Set
    End Property

    Public Property CalendarStyle As Style
        Get
            Return Me.GetValue(CalendarStyleProperty)
        End Get
        Set(value As Style)
            Me.SetValue(CalendarStyleProperty, value)
        End Set
    End Property

    Private Shared Sub CalendarStyleChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' Every callback from here on follows one pattern. It casts d to the owning control,
            ' assigns e.NewValue to the same-named Picker property, and logs rather than rethrows
            ' any exception, such as a failed conversion. A bad value then leaves Picker unchanged
            ' without disturbing the caller.
            DirectCast(d, simonDateTimePicker).Picker.CalendarStyle = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property Culture As CultureInfo
        Get
            Return Me.GetValue(CultureProperty)
        End Get
        Set(value As CultureInfo)
            Me.SetValue(CultureProperty, value)
        End Set
    End Property

    Private Shared Sub CultureChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' This culture affects only how Picker displays values. ParseDKObjValue and
            ' SendChangeIfNeeded always use de-DE regardless of it.
            DirectCast(d, simonDateTimePicker).Picker.Culture = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property DisplayDate As DateTime?
        Get
            Return Me.GetValue(DisplayDateProperty)
        End Get
        Set(value As DateTime?)
            Me.SetValue(DisplayDateProperty, value)
        End Set
    End Property

    Private Shared Sub DisplayDateChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' DisplayDate, DisplayDateStart and DisplayDateEnd are nullable, and Nothing is
            ' forwarded to Picker as Nothing.
            DirectCast(d, simonDateTimePicker).Picker.DisplayDate = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property DisplayDateEnd As DateTime?
        Get
            Return Me.GetValue(DisplayDateEndProperty)
        End Get
        Set(value As DateTime?)
            Me.SetValue(DisplayDateEndProperty, value)
        End Set
    End Property

    Private Shared Sub DisplayDateEndChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' Start and end are forwarded independently, with no check here that start precedes
            ' end. If Picker rejects an inconsistent range by throwing, the catch below only logs
            ' it.
            DirectCast(d, simonDateTimePicker).Picker.DisplayDateEnd = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property DisplayDateStart As DateTime?
        Get
            Return Me.GetValue(DisplayDateStartProperty)
        End Get
        Set(value As DateTime?)
            Me.SetValue(DisplayDateStartProperty, value)
        End Set
    End Property

    Private Shared Sub DisplayDateStartChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            DirectCast(d, simonDateTimePicker).Picker.DisplayDateStart = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property FirstDayOfWeek As DayOfWeek
        Get
            Return Me.GetValue(FirstDayOfWeekProperty)
        End Get
        Set(value As DayOfWeek)
            Me.SetValue(FirstDayOfWeekProperty, value)
        End Set
    End Property

    Private Shared Sub FirstDayOfWeekChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' The DayOfWeek value is forwarded without conversion.
            DirectCast(d, simonDateTimePicker).Picker.FirstDayOfWeek = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property HandVisibility As TimePartVisibility
        Get
            Return Me.GetValue(HandVisibilityProperty)
        End Get
        Set(value As TimePartVisibility)
            Me.SetValue(HandVisibilityProperty, value)
        End Set
    End Property

    Private Shared Sub HandVisibilityChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' HandVisibility and PickerVisibility share the TimePartVisibility type and the
            ' HourMinute default, but they are forwarded to two separate Picker properties.
            DirectCast(d, simonDateTimePicker).Picker.HandVisibility = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property HoursItemStringFormat As String
        Get
            Return Me.GetValue(HoursItemStringFormatProperty)
        End Get
        Set(value As String)
            Me.SetValue(HoursItemStringFormatProperty, value)
        End Set
    End Property

    Private Shared Sub HoursItemStringFormatChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' The format strings for hours, minutes and seconds default to Nothing, and Picker
            ' receives a format only once one is assigned.
            DirectCast(d, simonDateTimePicker).Picker.HoursItemStringFormat = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property IsClockVisible As Boolean
        Get
            Return Me.GetValue(IsClockVisibleProperty)
        End Get
        Set(value As Boolean)
            Me.SetValue(IsClockVisibleProperty, value)
        End Set
    End Property

    Private Shared Sub IsClockVisibleChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' IsClockVisible and IsTodayHighlighted default to True on this control only,
            ' following the note on the registrations.
            DirectCast(d, simonDateTimePicker).Picker.IsClockVisible = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property IsDropDownOpen As Boolean
        Get
            Return Me.GetValue(IsDropDownOpenProperty)
        End Get
        Set(value As Boolean)
            Me.SetValue(IsDropDownOpenProperty, value)
        End Set
    End Property

    Private Shared Sub IsDropDownOpenChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' Setting this to True from code opens Picker's drop-down through this callback. Only
            ' this direction, from the control to Picker, is handled in this class.
            DirectCast(d, simonDateTimePicker).Picker.IsDropDownOpen = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property IsReadOnly As Boolean
        Get
            Return Me.GetValue(IsReadOnlyProperty)
        End Get
        Set(value As Boolean)
            Me.SetValue(IsReadOnlyProperty, value)
        End Set
    End Property

    Private Shared Sub IsReadOnlyChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' Affects only Picker's input. SendChangeIfNeeded still posts if CurrentValue is
            ' changed from code while IsReadOnly is True.
            DirectCast(d, simonDateTimePicker).Picker.IsReadOnly = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property IsTodayHighlighted As Boolean
        Get
            Return Me.GetValue(IsTodayHighlightedProperty)
        End Get
        Set(value As Boolean)
            Me.SetValue(IsTodayHighlightedProperty, value)
        End Set
    End Property

    Private Shared Sub IsTodayHighlightedChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            DirectCast(d, simonDateTimePicker).Picker.IsTodayHighlighted = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property MinutesItemStringFormat As String
        Get
            Return Me.GetValue(MinutesItemStringFormatProperty)
        End Get
        Set(value As String)
            Me.SetValue(MinutesItemStringFormatProperty, value)
        End Set
    End Property

    Private Shared Sub MinutesItemStringFormatChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            DirectCast(d, simonDateTimePicker).Picker.MinutesItemStringFormat = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property Orientation As SiMon_Classes.Orientation
        Get
            Return Me.GetValue(OrientationProperty)
        End Get
        Set(value As SiMon_Classes.Orientation)
            Me.SetValue(OrientationProperty, value)
        End Set
    End Property

    Private Shared Sub OrientationChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' Picker.Orientation takes the SiMon_Classes.Orientation value through an implicit
            ' conversion. A value Picker cannot accept ends in the catch and is only logged.
            DirectCast(d, simonDateTimePicker).Picker.Orientation = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property PickerVisibility As TimePartVisibility
        Get
            Return Me.GetValue(PickerVisibilityProperty)
        End Get
        Set(value As TimePartVisibility)
            Me.SetValue(PickerVisibilityProperty, value)
        End Set
    End Property

    Private Shared Sub PickerVisibilityChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            DirectCast(d, simonDateTimePicker).Picker.PickerVisibility = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property SecondsItemStringFormat As String
        Get
            Return Me.GetValue(SecondsItemStringFormatProperty)
        End Get
        Set(value As String)
            Me.SetValue(SecondsItemStringFormatProperty, value)
        End Set
    End Property

    Private Shared Sub SecondsItemStringFormatChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            DirectCast(d, simonDateTimePicker).Picker.SecondsItemStringFormat = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property SelectedDateFormat As DatePickerFormat
        Get
            Return Me.GetValue(SelectedDateFormatProperty)
        End Get
        Set(value As DatePickerFormat)
            Me.SetValue(SelectedDateFormatProperty, value)
        End Set
    End Property

    Private Shared Sub SelectedDateFormatChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' SelectedDateFormat and SelectedTimeFormat both default to Long on this control.
            DirectCast(d, simonDateTimePicker).Picker.SelectedDateFormat = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property SelectedDateTime As DateTime?
        Get
            Return Me.GetValue(SelectedDateTimeProperty)
        End Get
        Set(value As DateTime?)
            Me.SetValue(SelectedDateTimeProperty, value)
        End Set
    End Property

    Private Shared Sub SelectedDateTimeChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' Forwards to Picker only. It does not assign CurrentValue, so setting
            ' SelectedDateTime from code does not by itself lead to a websocket send.
            DirectCast(d, simonDateTimePicker).Picker.SelectedDateTime = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property SelectedTimeFormat As TimePickerFormat
        Get
            Return Me.GetValue(SelectedTimeFormatProperty)
        End Get
        Set(value As TimePickerFormat)
            Me.SetValue(SelectedTimeFormatProperty, value)
        End Set
    End Property

    Private Shared Sub SelectedTimeFormatChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            DirectCast(d, simonDateTimePicker).Picker.SelectedTimeFormat = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property SourceHours As IEnumerable(Of Integer)
        Get
            Return Me.GetValue(SourceHoursProperty)
        End Get
        Set(value As IEnumerable(Of Integer))
            Me.SetValue(SourceHoursProperty, value)
        End Set
    End Property

    Private Shared Sub SourceHoursChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' The sequence object is handed to Picker as is. Later changes to its contents do not
            ' come through this callback, which only runs when the property is given a different
            ' object.
            DirectCast(d, simonDateTimePicker).Picker.SourceHours = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property SourceMinutes As IEnumerable(Of Integer)
        Get
            Return Me.GetValue(SourceMinutesProperty)
        End Get
        Set(value As IEnumerable(Of Integer))
            Me.SetValue(SourceMinutesProperty, value)
        End Set
    End Property

    Private Shared Sub SourceMinutesChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            DirectCast(d, simonDateTimePicker).Picker.SourceMinutes = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property SourceSeconds As IEnumerable(Of Integer)
        Get
            Return Me.GetValue(SourceSecondsProperty)
        End Get
        Set(value As IEnumerable(Of Integer))
            Me.SetValue(SourceSecondsProperty, value)
        End Set
    End Property

    Private Shared Sub SourceSecondsChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' Handled the same way as hours and minutes, and a Nothing value is forwarded to
            ' Picker too.
            DirectCast(d, simonDateTimePicker).Picker.SourceSeconds = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
#End Region 'Methods
End Class
