' A WPF range slider that ties its lower and upper thumbs to two groups of data configurations
' held in the shared cache. On first load it parses the text bounds MinValue and MaxValue into the
' numeric range and resolves the pipe-separated TargetDataKonfigsStart and TargetDataKonfigsEnd
' names into lists. It also picks a theme style and subscribes to the first entry of each list.
' When either watched entry changes, UpdateSliderValue reads both latest values, clamps them into
' Minimum..Maximum and writes them to SliderValueLower and SliderValueUpper. User input flows the
' other way: the value-changed handlers record thumb positions, and DragAndDropHandler posts the
' lower value to every start entry and the upper value to every end entry through the websocket
' sender taken from the cache. The lists are only filled in Control_Loaded, so posting before a
' successful load sends nothing; Unloaded detaches the change handlers and a later Loaded
' re-attaches them.
Imports System.ComponentModel
Imports System.Reflection.Metadata.Ecma335
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports MahApps.Metro.Controls
Imports SiMon_Classes
Imports SiMon_Classes.clsDataKonfig
Imports SiMon_Common

Public Class simonRangeSlider
    Inherits SimonControlBase

    ''' <summary>
    ''' Every DataKonfig resolved from TargetDataKonfigsStart. Each one receives the lower value
    ''' when the user commits, but only the first is watched for incoming changes. Filled only in
    ''' Control_Loaded, and only when both the start and end names resolve to at least one entry.
    ''' </summary>
    Private ReadOnly _DataKonfigsStart As New List(Of clsDataKonfig)()
    ''' <summary>
    ''' Counterpart list for TargetDataKonfigsEnd, receiving the upper value on commit.
    ''' </summary>
    Private ReadOnly _DataKonfigsEnd As New List(Of clsDataKonfig)()
    ''' <summary>
    ''' Taken from the cache during the first load and stays Nothing if no cache exists then; PostDK
    ''' calls it once per target entry.
    ''' </summary>
    Private _WebsocketSender As IViewerWebsocketSender

    ' reference values for the slider control
    Private _UpdateDataKonfig As clsDataKonfig
    ''' <summary>
    ''' First resolved start and end entries, whose PropertyChanged events drive UpdateSliderValue.
    ''' When both are set, Control_Loaded treats the load as a reload and takes its short re-attach
    ''' path.
    ''' </summary>
    Private _UpdateDataKonfigLower As clsDataKonfig
    Private _UpdateDataKonfigUpper As clsDataKonfig
    ''' <summary>
    ''' Last thumb positions reported by the slider's value-changed events. DragAndDropHandler uses
    ''' them to keep the opposite end when a min or max button is pressed. Both start at 0 until the
    ''' first event arrives.
    ''' </summary>
    Private _LatestSliderValueLower As Double
    Private _LatestSliderValueUpper As Double

    ''' <summary>
    ''' Resource keys bound in the constructor through SetResourceReference, so RegularStyle and
    ''' RegularAltStyle follow whatever style the resource lookup finds under these keys. FlatStyle
    ''' gets no key and stays Nothing unless assigned.
    ''' </summary>
    Private Const _RegularStyleKey As String = "MahApps.Styles.RangeSlider.Win10"
    Private Const _RegularAltStyleKey As String = "MahApps.Styles.RangeSlider"

    Public Sub New()
        AddHandler Me.PropertyChanged, AddressOf ControlPropertyChangedHandler
        AddHandler Me.Loaded, AddressOf Control_Loaded
        AddHandler Me.Unloaded, AddressOf Control_Unloaded
        SetResourceReference(RegularStyleProperty, _RegularStyleKey)
        SetResourceReference(RegularAltStyleProperty, _RegularAltStyleKey)
    End Sub

    ''' <summary>
    ''' Value of the slider
    ''' </summary>
    Public Property SliderValueUpper() As Double
        Get
            Return Me._SliderValueUpper
        End Get
        Set(ByVal value As Double)
            ' Plain field-backed property rather than a dependency property. The name string
            ' passed to SetProperty has to be kept in step with the property name when renaming.
            Me.SetProperty(Me._SliderValueUpper, value, "SliderValueUpper")
        End Set
    End Property

    Private _SliderValueUpper As Double

    ''' <summary>
    ''' Value of the slider
    ''' </summary>
    Public Property SliderValueLower() As Double
        Get
            Return Me._SliderValueLower
        End Get
        Set(ByVal value As Double)
            Me.SetProperty(Me._SliderValueLower, value, "SliderValueLower")
        End Set
    End Property

    Private _SliderValueLower As Double

    ''' <summary>
    ''' Minimum Value displayed on the slider
    ''' </summary>
    Public Property Minimum() As Double
        Get
            Return Me._Minimum
        End Get
        Set(ByVal value As Double)
            ' Minimum and Maximum hold the value range in normal order regardless of
            ' IsDirectionReversed. UpdateSliderValue clamps into this range and the min/max
            ' handlers jump to its ends.
            Me.SetProperty(Me._Minimum, value, "Minimum")
        End Set
    End Property

    Private _Minimum As Double

    ''' <summary>
    ''' Maximum Value displayed on the slider
    ''' </summary>
    Public Property Maximum() As Double
        Get
            Return Me._Maximum
        End Get
        Set(ByVal value As Double)
            Me.SetProperty(Me._Maximum, value, "Maximum")
        End Set
    End Property

    Private _Maximum As Double

    ''' <summary>
    ''' DisplayMinimum and DisplayMaximum are the range ends as shown. If IsDirectionReversed was
    ''' true when a bound was assigned, the parsed minimum went to DisplayMaximum and the parsed
    ''' maximum to DisplayMinimum.
    ''' </summary>
    Public Property DisplayMinimum() As Double
        Get
            Return Me._DisplayMinimum
        End Get
        Set(ByVal value As Double)
            Me.SetProperty(Me._DisplayMinimum, value, "DisplayMinimum")
        End Set
    End Property

    Private _DisplayMinimum As Double

    Public Property DisplayMaximum() As Double
        Get
            Return Me._DisplayMaximum
        End Get
        Set(ByVal value As Double)
            Me.SetProperty(Me._DisplayMaximum, value, "DisplayMaximum")
        End Set
    End Property

    Private _DisplayMaximum As Double

    ''' <summary>
    ''' A single read-only instance, so anything bound to it keeps the same object; TicksChanged
    ''' clears and refills it in place.
    ''' </summary>
    Public ReadOnly Property TickCollection As New DoubleCollection()

    Public Property SliderThemeStyle() As Style
        Get
            Return _SliderThemeStyle
        End Get
        Set(ByVal value As Style)
            ' Assigned only by Control_Loaded from the SliderTheme selection; the change is raised
            ' by hand because this is not a dependency property.
            _SliderThemeStyle = value
            RaisePropertyChanged("SliderThemeStyle")
        End Set
    End Property

    Private _SliderThemeStyle As Style

    Public Property StartValue As String
        Get
            Return CStr(GetValue(StartValueProperty))
        End Get
        Set(value As String)
            SetValue(StartValueProperty, value)
        End Set
    End Property

    Public Shared ReadOnly StartValueProperty As DependencyProperty = DependencyProperty.Register(
                "StartValue", GetType(String), GetType(simonRangeSlider),
                New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf StartValueChanged))

    Private Shared Sub StartValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property MinValue As String
        Get
            Return CStr(GetValue(MinValueProperty))
        End Get
        Set(value As String)
            SetValue(MinValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Range bounds arrive as text. MinValueChanged and MaxValueChanged parse each new value, and
    ''' Control_Loaded parses the current text again on first load.
    ''' </summary>
    Public Shared ReadOnly MinValueProperty As DependencyProperty = DependencyProperty.Register(
        "MinValue", GetType(String), GetType(simonRangeSlider),
        New FrameworkPropertyMetadata("0,0", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf MinValueChanged))

    Private Shared Sub MinValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf (d) IsNot simonRangeSlider Then Exit Sub
        Dim helper As simonRangeSlider = d
        Dim valuestring As String = e.NewValue
        Dim value As Double = 0.0
        ' An unparseable string leaves Minimum and both display bounds at their previous values.
        If Not modCultureExtensions.TryParseDoubleForViewerCulture(valuestring, value) Then Exit Sub
        helper.Minimum = value
        ' The reversal flag is read at this moment, and IsDirectionReversedChanged changes
        ' nothing. Toggling the flag later therefore moves no bound already assigned until
        ' MinValue changes or the first load re-parses it. Example: with the flag set, MinValue
        ' parsing to 10 gives Minimum = 10 and DisplayMaximum = 10, and DisplayMinimum is left as
        ' it was.
        If helper.IsDirectionReversed Then
            helper.DisplayMaximum = value
        Else
            helper.DisplayMinimum = value
        End If
    End Sub

    Public Property MaxValue As String
        Get
            Return CStr(GetValue(MaxValueProperty))
        End Get
        Set(value As String)
            SetValue(MaxValueProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MaxValueProperty As DependencyProperty = DependencyProperty.Register(
        "MaxValue", GetType(String), GetType(simonRangeSlider),
        New FrameworkPropertyMetadata("100,0", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf MaxValueChanged))

    Private Shared Sub MaxValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf (d) IsNot simonRangeSlider Then Exit Sub
        Dim helper As simonRangeSlider = d
        Dim valuestring As String = e.NewValue
        Dim value As Double = 0
        If Not modCultureExtensions.TryParseDoubleForViewerCulture(valuestring, value) Then Exit Sub
        ' Mirror of MinValueChanged: Maximum always receives the parsed value, and the display end
        ' it lands on flips with IsDirectionReversed. A failed parse changes nothing.
        helper.Maximum = value
        If helper.IsDirectionReversed Then
            helper.DisplayMinimum = value
        Else
            helper.DisplayMaximum = value
        End If
    End Sub


    ''' <summary>
    ''' Pipe-separated DataKonfig names for the lower end. They are resolved only on first load, so
    ''' changing them afterwards does not alter which entries are watched or posted to.
    ''' </summary>
    Public Property TargetDataKonfigsStart As String
        Get
            Return CStr(GetValue(TargetDataKonfigsStartProperty))
        End Get
        Set(value As String)
            SetValue(TargetDataKonfigsStartProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TargetDataKonfigsStartProperty As DependencyProperty = DependencyProperty.Register(
                "TargetDataKonfigsStart", GetType(String), GetType(simonRangeSlider),
                New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TargetDataKonfigsStartChanged))

    Private Shared Sub TargetDataKonfigsStartChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub


    ''' <summary>
    ''' Same format as TargetDataKonfigsStart, for the upper end.
    ''' </summary>
    Public Property TargetDataKonfigsEnd As String
        Get
            Return CStr(GetValue(TargetDataKonfigsEndProperty))
        End Get
        Set(value As String)
            SetValue(TargetDataKonfigsEndProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TargetDataKonfigsEndProperty As DependencyProperty = DependencyProperty.Register(
                "TargetDataKonfigsEnd", GetType(String), GetType(simonRangeSlider),
                New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TargetDataKonfigsEndChanged))

    Private Shared Sub TargetDataKonfigsEndChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub


    Public Property ShowMinMax As Boolean
        Get
            Return CBool(GetValue(ShowMinMaxProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowMinMaxProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowMinMaxProperty As DependencyProperty = DependencyProperty.Register(
                "ShowMinMax", GetType(Boolean), GetType(simonRangeSlider),
                New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ShowMinMaxChanged))

    Private Shared Sub ShowMinMaxChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf (d) IsNot simonRangeSlider Then Exit Sub
        Dim helper As simonRangeSlider = d

    End Sub

    Public Property IsDirectionReversed As Boolean
        Get
            Return CBool(GetValue(IsDirectionReversedProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsDirectionReversedProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsDirectionReversedProperty As DependencyProperty = DependencyProperty.Register(
        "IsDirectionReversed", GetType(Boolean), GetType(simonRangeSlider),
        New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf IsDirectionReversedChanged))

    Private Shared Sub IsDirectionReversedChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf (d) IsNot simonRangeSlider Then Exit Sub
        Dim helper As simonRangeSlider = d

    End Sub

    ''' <summary>
    ''' Available Ticks of the slider
    ''' </summary>
    Public Property Ticks As String
        Get
            Return CStr(GetValue(TicksProperty))
        End Get
        Set(value As String)
            SetValue(TicksProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TicksProperty As DependencyProperty = DependencyProperty.Register(
        "Ticks", GetType(String), GetType(simonRangeSlider),
        New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TicksChanged))

    Private Shared Sub TicksChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf (d) IsNot simonRangeSlider Then Exit Sub
        Dim helper As simonRangeSlider = d
        Dim valuestring As String = e.NewValue
        ' Null, empty or blank text leaves the current ticks in place.
        If String.IsNullOrWhiteSpace(valuestring) Then Exit Sub
        Dim list As New List(Of Double)
        ' Entries are split on single spaces. The empty parts produced by runs of spaces are
        ' dropped, and parts that fail to parse are skipped. Example: "10  abc 20" yields ticks 10
        ' and 20.
        For Each part In valuestring.Split((CChar(" ")), StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
            Dim value As Double = 0
            If Not modCultureExtensions.TryParseDoubleForViewerCulture(part, value) Then Continue For
            list.Add(value)
        Next
        ' The collection is replaced only when at least one value parsed, so a wholly invalid
        ' string keeps the existing ticks.
        If list.Count = 0 Then Exit Sub
        ' Cleared and refilled in place because TickCollection is read-only and cannot be
        ' reassigned.
        helper.TickCollection.Clear()
        For Each element In list
            helper.TickCollection.Add(element)
        Next
    End Sub

    ''' <summary>
    ''' Slider-Value is snapped to a tick, when enabled
    ''' </summary>
    Public Property IsSnapToTickEnabled As Boolean
        Get
            Return CBool(GetValue(IsSnapToTickEnabledProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsSnapToTickEnabledProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsSnapToTickEnabledProperty As DependencyProperty = DependencyProperty.Register(
        "IsSnapToTickEnabled", GetType(Boolean), GetType(simonRangeSlider),
        New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf IsSnapToTickEnabledChanged))

    Private Shared Sub IsSnapToTickEnabledChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf (d) IsNot simonRangeSlider Then Exit Sub
        Dim helper As simonRangeSlider = d

    End Sub

    ''' <summary>
    ''' Tickvisualisation
    ''' </summary>
    Public Property TickPlacement As Primitives.TickPlacement
        Get
            Return CInt(GetValue(TickPlacementProperty))
        End Get
        Set(value As Primitives.TickPlacement)
            SetValue(TickPlacementProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TickPlacementProperty As DependencyProperty = DependencyProperty.Register(
                "TickPlacement", GetType(Primitives.TickPlacement), GetType(simonRangeSlider),
                New FrameworkPropertyMetadata(Primitives.TickPlacement.None, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TickPlacementChanged))

    Private Shared Sub TickPlacementChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf (d) IsNot simonRangeSlider Then Exit Sub
        Dim helper As simonRangeSlider = d
    End Sub

    ''' <summary>
    ''' Frequency of the Ticks
    ''' </summary>
    Public Property TickFrequency As Double
        Get
            Return CDbl(GetValue(TickFrequencyProperty))
        End Get
        Set(value As Double)
            SetValue(TickFrequencyProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TickFrequencyProperty As DependencyProperty = DependencyProperty.Register(
                "TickFrequency", GetType(Double), GetType(simonRangeSlider),
                New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TickFrequencyChanged))

    Private Shared Sub TickFrequencyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf (d) IsNot simonRangeSlider Then Exit Sub
        Dim helper As simonRangeSlider = d

    End Sub

    ''' <summary>
    ''' Value Tooltip of current value
    ''' </summary>
    Public Property AutoToolTipPlacement As Primitives.AutoToolTipPlacement
        Get
            Return CType(GetValue(AutoToolTipPlacementProperty), Primitives.AutoToolTipPlacement)
        End Get
        Set(value As Primitives.AutoToolTipPlacement)
            SetValue(AutoToolTipPlacementProperty, value)
        End Set
    End Property

    Public Shared ReadOnly AutoToolTipPlacementProperty As DependencyProperty = DependencyProperty.Register(
                "AutoToolTipPlacement", GetType(Primitives.AutoToolTipPlacement), GetType(simonRangeSlider),
                New FrameworkPropertyMetadata(Primitives.AutoToolTipPlacement.TopLeft, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf AutoToolTipPlacementChanged))

    Private Shared Sub AutoToolTipPlacementChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf (d) IsNot simonRangeSlider Then Exit Sub
        Dim helper As simonRangeSlider = d

    End Sub

    ''' <summary>
    ''' Theme of the Slider
    ''' </summary>
    Public Property SliderTheme As SliderTheme
        Get
            Return CType(GetValue(SliderThemeProperty), SliderTheme)
        End Get
        Set(value As SliderTheme)
            SetValue(SliderThemeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The chosen theme is turned into SliderThemeStyle only during the first load.
    ''' SliderThemeChanged has no effect on the applied style, so a later change does not restyle
    ''' the control.
    ''' </summary>
    Public Shared ReadOnly SliderThemeProperty As DependencyProperty = DependencyProperty.Register(
        "SliderTheme", GetType(SliderTheme), GetType(simonRangeSlider),
        New FrameworkPropertyMetadata(SliderTheme.Regular, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf SliderThemeChanged))

    Private Shared Sub SliderThemeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf (d) IsNot simonRangeSlider Then Exit Sub
        Dim helper As simonRangeSlider = d

    End Sub

    ''' <summary>
    ''' Theme of the Slider
    ''' </summary>
    Public Property RegularStyle As Style
        Get
            Return CType(GetValue(RegularStyleProperty), Style)
        End Get
        Set(value As Style)
            SetValue(RegularStyleProperty, value)
        End Set
    End Property

    Public Shared ReadOnly RegularStyleProperty As DependencyProperty = DependencyProperty.Register("RegularStyle", GetType(Style), GetType(simonRangeSlider),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf RegularStyleChanged))

    Private Shared Sub RegularStyleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf (d) IsNot simonRangeSlider Then Exit Sub
        Dim helper As simonRangeSlider = d

    End Sub


    ''' <summary>
    ''' Theme of the Slider
    ''' </summary>
    Public Property RegularAltStyle As Style
        Get
            Return CType(GetValue(RegularAltStyleProperty), Style)
        End Get
        Set(value As Style)
            SetValue(RegularAltStyleProperty, value)
        End Set
    End Property

    Public Shared ReadOnly RegularAltStyleProperty As DependencyProperty = DependencyProperty.Register("RegularAltStyle", GetType(Style), GetType(simonRangeSlider),
       New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf RegularAltStyleChanged))

    Private Shared Sub RegularAltStyleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf (d) IsNot simonRangeSlider Then Exit Sub
        Dim helper As simonRangeSlider = d

    End Sub

    Public Property FlatStyle As Style
        Get
            Return CType(GetValue(FlatStyleProperty), Style)
        End Get
        Set(value As Style)
            SetValue(FlatStyleProperty, value)
        End Set
    End Property

    Public Shared ReadOnly FlatStyleProperty As DependencyProperty = DependencyProperty.Register("FlatStyle", GetType(Style), GetType(simonRangeSlider),
     New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf FlatStyleChanged))

    Private Shared Sub FlatStyleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf (d) IsNot simonRangeSlider Then Exit Sub
        Dim helper As simonRangeSlider = d

    End Sub


    ''' <summary>
    ''' Turns a pipe-separated list of names into entries from CacheInstance.NewDKCacheDictionary,
    ''' keeping input order so that element 0 becomes the watched entry. Names are trimmed and empty
    ''' segments dropped. Missing names are logged and skipped, and repeated names yield repeated
    ''' entries, which PostDK then posts to more than once. Example: "A | | B" with only B cached
    ''' returns [B]. Blank input returns an empty list.
    ''' </summary>
    Private Function ParseDataKonfigs(targetDKs As String) As List(Of clsDataKonfig)
        Dim targetdksstring As String = targetDKs

        ' check if empty
        If String.IsNullOrWhiteSpace(targetdksstring) Then Return New List(Of clsDataKonfig)

        ' Parse string
        Dim datakonfignames As String() = targetdksstring.Split(CChar("|"), StringSplitOptions.TrimEntries Or StringSplitOptions.RemoveEmptyEntries)

        ' Check if atleast 1 exists
        If datakonfignames Is Nothing OrElse datakonfignames.Count = 0 Then Return New List(Of clsDataKonfig)

        Dim returnlist As New List(Of clsDataKonfig)
        For Each targetdkname In datakonfignames
            Dim targetdk As clsDataKonfig = Nothing
            If Not CacheInstance.NewDKCacheDictionary.TryGetValue(targetdkname, targetdk) Then
                LogControl($"Could not find DK {targetdkname}")
                Continue For
            End If
            returnlist.Add(targetdk)
        Next
        Return returnlist
    End Function
    ''' <summary>
    ''' Runs on every load. When both watched entries are already known, the control is coming back
    ''' after Control_Unloaded. In that case it refreshes both values and re-attaches the handlers
    ''' Unloaded removed, without re-reading the bounds, names or theme.
    ''' </summary>
    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)
        If _UpdateDataKonfigUpper IsNot Nothing And _UpdateDataKonfigLower IsNot Nothing Then
            UpdateSliderValue()
            AddHandler _UpdateDataKonfigUpper.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler
            AddHandler _UpdateDataKonfigLower.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler
            Exit Sub
        End If
        ' First-load path. Without a cache it returns at once, leaving the sender unset, the lists
        ' empty and the theme style unassigned.
        Dim cache As clsCache = CacheInstance
        If cache Is Nothing Then
            ' no chache => no websocketsender
            Exit Sub
        End If
        _WebsocketSender = cache.WebsocketSender

        ' Set min and max, swap if reversed
        Dim minParsed As Double = 0
        Dim maxParsed As Double = 0
        ' Same parsing and reversal swap as the bound callbacks, repeated so the display bounds
        ' reflect the reversal flag as it stands at load time.
        If modCultureExtensions.TryParseDoubleForViewerCulture(MinValue, minParsed) Then
            Minimum = minParsed
            If IsDirectionReversed Then
                DisplayMaximum = minParsed
            Else
                DisplayMinimum = minParsed
            End If
        End If
        If modCultureExtensions.TryParseDoubleForViewerCulture(MaxValue, maxParsed) Then
            Maximum = maxParsed
            If IsDirectionReversed Then
                DisplayMinimum = maxParsed
            Else
                DisplayMaximum = maxParsed
            End If
        End If

        ' Both ends must resolve to at least one entry. Otherwise the method returns before
        ' filling the lists, subscribing or choosing a style, and the control then shows only its
        ' range.
        Dim lowerDKs As List(Of clsDataKonfig) = ParseDataKonfigs(TargetDataKonfigsStart)
        Dim higherDKs As List(Of clsDataKonfig) = ParseDataKonfigs(TargetDataKonfigsEnd)

        ' check if not empty
        If lowerDKs.Count = 0 Then
            Exit Sub
        End If
        If higherDKs.Count = 0 Then
            Exit Sub
        End If


        ' Convert the multiselect of the dks to a list of DataKonfigs
        _DataKonfigsStart.Clear()
        ' The full lists are kept for posting, replacing any previous contents.
        _DataKonfigsStart.AddRange(lowerDKs)
        _DataKonfigsEnd.Clear()
        _DataKonfigsEnd.AddRange(higherDKs)

        ' get the first of the DataKonfig as the one that gets updated
        _UpdateDataKonfigLower = lowerDKs(0)
        ' Only the first entry of each list is watched; changes to the other entries do not move
        ' the slider.
        AddHandler _UpdateDataKonfigLower.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler
        LogControl($"Found and set datakonfig {_UpdateDataKonfigLower.sName} as update datakonfig (Lower)")

        _UpdateDataKonfigUpper = higherDKs(0)
        AddHandler _UpdateDataKonfigUpper.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler
        LogControl($"Found and set datakonfig {_UpdateDataKonfigUpper.sName} as update datakonfig (Upper)")

        ' Any SliderTheme value not matched falls back to RegularAltStyle. FlatStyle is Nothing
        ' unless assigned, since the constructor binds only the two regular styles.
        Select Case SliderTheme
            Case SliderTheme.Regular
                SliderThemeStyle = RegularStyle
            Case SliderTheme.RegularAlternative
                SliderThemeStyle = RegularAltStyle
            Case SliderTheme.Flat
                SliderThemeStyle = FlatStyle
            Case Else
                SliderThemeStyle = RegularAltStyle
        End Select


        ' Set value to first clsdataKonfig
        ' Set value to ranges
        UpdateSliderValue()
    End Sub

    ''' <summary>
    ''' Detaches both change handlers so the cached entries stop calling into this control while it
    ''' is unloaded. The watched-entry fields are kept so Control_Loaded can take its reload path.
    ''' </summary>
    Private Sub Control_Unloaded(sender As Object, e As RoutedEventArgs)
        If _UpdateDataKonfigLower IsNot Nothing Then RemoveHandler _UpdateDataKonfigLower.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler
        If _UpdateDataKonfigUpper IsNot Nothing Then RemoveHandler _UpdateDataKonfigUpper.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler
    End Sub
    ''' <summary>
    ''' Pushes the latest values of both watched entries into the view properties, lower first. It
    ''' requires both watched fields to be set, which holds whenever it is reached from
    ''' Control_Loaded or the change handler.
    ''' </summary>
    Private Sub UpdateSliderValue()

        Dim lowerdk As clsDataKonfig = _UpdateDataKonfigLower
        Dim upperdk As clsDataKonfig = _UpdateDataKonfigUpper

        ' Get the current value from the DataKonfig
        Dim valueAsDouble As Double = 0
        ' Only integer and numeric entries are read; for any other type the method returns here,
        ' before the upper value is touched. Each reading is then clamped into Minimum..Maximum:
        ' with 0..100, a stored 130 shows as 100 and -5 as 0. Math.Clamp throws if Minimum exceeds
        ' Maximum.
        Select Case lowerdk.valuetyp
            Case DataKonfigTyp._Integer
                valueAsDouble = lowerdk.lastvalueint(True, 1)
            Case DataKonfigTyp._Numeric
                valueAsDouble = lowerdk.lastvaluenumeric(True, 1)
            Case Else
                Exit Sub
        End Select

        ' Ensure the value is within the min and max range
        Dim displayValueAsDouble As Double = Math.Clamp(valueAsDouble, Me.Minimum, Me.Maximum)

        ' Update the slider's value
        Me.SliderValueLower = displayValueAsDouble

        ' Get the current value from the DataKonfig
        Select Case upperdk.valuetyp
            ' Same reading and clamping for the upper entry. A non-numeric type here leaves the
            ' lower value, which is already written, in place.
            Case DataKonfigTyp._Integer
                valueAsDouble = upperdk.lastvalueint(True, 1)
            Case DataKonfigTyp._Numeric
                valueAsDouble = upperdk.lastvaluenumeric(True, 1)
            Case Else
                Exit Sub
        End Select

        ' Ensure the value is within the min and max range
        displayValueAsDouble = Math.Clamp(valueAsDouble, Me.Minimum, Me.Maximum)

        ' Update the slider's value
        Me.SliderValueUpper = displayValueAsDouble

    End Sub
    Private Sub ControlPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Any property change on either watched entry refreshes both ends, not only the end that
    ''' changed.
    ''' </summary>
    Private Sub DataKonfigPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        UpdateSliderValue()
    End Sub
    ' Handle the value changed event of the slider
    Protected Sub Slider_UpperValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        ' Only records the position; nothing is posted until DragAndDropHandler runs.
        _LatestSliderValueUpper = e.NewValue
    End Sub
    Protected Sub Slider_LowerValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        _LatestSliderValueLower = e.NewValue
    End Sub

    ''' <summary>
    ''' Commits the user's choice. It works out the lower and upper values from the sender, posts
    ''' each to its list, and then mirrors them into the view properties.
    ''' </summary>
    Protected Sub DragAndDropHandler(sender As Object, e As EventArgs)

        ' Filled by one of two branches. A sender whose type is exactly Button takes the button
        ' branch, and every other sender, including a Button subclass, is treated as the
        ' RangeSlider.
        Dim LowerValue As Double
        Dim UpperValue As Double

        ' update the according datakonfigs
        If sender.GetType Is GetType(Button) Then
            ' get thevalue form the button
            Dim senderButton As Button = CType(sender, Button)
            ' A button named LowerButton sends the lower end to Minimum and keeps the last
            ' recorded upper position; any other button name sends the upper end to Maximum and
            ' keeps the last lower position. Example: range 0..100 with a last upper value of 70
            ' gives 0 and 70 for LowerButton.
            If senderButton.Name = "LowerButton" Then
                LowerValue = Me.Minimum
                UpperValue = Me._LatestSliderValueUpper
            Else
                UpperValue = Me.Maximum
                LowerValue = Me._LatestSliderValueLower
            End If
        Else
            ' A finished drag reads both ends straight from the slider rather than from the
            ' recorded positions.
            Dim senderSlider As MahApps.Metro.Controls.RangeSlider = CType(sender, MahApps.Metro.Controls.RangeSlider)
            LowerValue = senderSlider.LowerValue
            UpperValue = senderSlider.UpperValue
        End If
        LogControl($"Sending value: {LowerValue} and {UpperValue}")
        ' Lower values go to every start entry before upper values go to every end entry. With
        ' empty lists, as before a successful load, nothing is sent.
        PostDK(LowerValue, Me._DataKonfigsStart)
        Me.SliderValueLower = LowerValue
        PostDK(UpperValue, Me._DataKonfigsEnd)
        Me.SliderValueUpper = UpperValue
    End Sub
    ''' <summary>
    ''' Sends one value to every entry in the list through the websocket sender. Integer entries
    ''' receive CInt of the value as text, which rounds halves to even: 2.5 sends "2" and 3.5 sends
    ''' "4". Numeric entries receive the Double unchanged, and entries of other types are skipped.
    ''' </summary>
    Private Sub PostDK(valueLower As Double, dkStartEnd As List(Of clsDataKonfig))

        ' update the according datakonfigs
        For Each dk In dkStartEnd
            Select Case dk.valuetyp
                Case DataKonfigTyp._Integer
                    Me._WebsocketSender.PostDKToWebsocket(dk, CInt(valueLower).ToString, "")
                Case DataKonfigTyp._Numeric
                    Me._WebsocketSender.PostDKToWebsocket(dk, valueLower, "")
                Case Else
                    ' Should not happend as only enum and num are allowed
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Sets only the view property for the upper end; unlike DragAndDropHandler, nothing is posted
    ''' to the DataKonfigs.
    ''' </summary>
    Protected Sub SetMaximumHandler(sender As Object, e As RoutedEventArgs)
        Me.SliderValueUpper = Me.Maximum
    End Sub
    ''' <summary>
    ''' Same for the lower end: moves the view value to Minimum without posting.
    ''' </summary>
    Protected Sub SetMinimumHandler(sender As Object, e As RoutedEventArgs)
        Me.SliderValueLower = Me.Minimum
    End Sub
End Class
