' Ties a slider to data configs: it shows the value of one config and posts the user's chosen
' value to every config it targets. On Loaded it does several things in order. It parses the
' MinValue and MaxValue text into Minimum and Maximum and sets the display bounds, swapping them
' when the direction is reversed. It resolves the pipe-separated TargetDataKonfigs names against
' the cache. It subscribes to the first config found, picks the theme style, and pushes the
' config's current value into SliderValue. Values coming from the GUI restart a 250 ms
' DispatcherTimer, so only the last value after a pause is posted through the cache's websocket
' sender. Unloaded drops the subscription, and a later Loaded only re-adds it and refreshes the
' value.
Option Explicit On
Option Strict On

Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Text.Json.Serialization
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports SiMon_Classes
Imports SiMon_Common
Imports SiMon_ValueViewer
Imports SiMon_ValueViewer.Controls.WPF

''' <summary>
''' Holds both directions of data flow, incoming config values and outgoing slider values, in the
''' one control; the vertical slider only adds its own designer initialization on top.
''' </summary>
Public Class simonSlider : Inherits SimonControlBase


#Region "Constants"

    ''' <summary>
    ''' Resource keys for the three theme styles; the constructor binds them as dynamic resource
    ''' references, so the style properties follow the resources even if they are defined or
    ''' replaced later.
    ''' </summary>
    Private Const _RegularStyleKey As String = "MahApps.Styles.Slider.Win10"
    Private Const _RegularAltStyleKey As String = "MahApps.Styles.Slider"
    Private Const _FlatStyleKey As String = "MahApps.Styles.Slider.Flat"

#End Region

#Region "Fields"

    ''' <summary>
    ''' Debounce window: every GUI value change restarts the timer, so a post happens only after the
    ''' value has stayed still for this long.
    ''' </summary>
    Private ReadOnly _DispatcherTimerInterval As TimeSpan = TimeSpan.FromMilliseconds(250)
    ''' <summary>
    ''' A DispatcherTimer raises Tick on the dispatcher thread of the control, so the tick handler
    ''' can read the GUI-written fields without locking.
    ''' </summary>
    Private ReadOnly _DispatcherTimer As New Threading.DispatcherTimer() With {.Interval = _DispatcherTimerInterval}
    ''' <summary>
    ''' Every config resolved from TargetDataKonfigs; each one is posted to on every tick. It is
    ''' replaced only when a load resolves at least one name.
    ''' </summary>
    Private ReadOnly _DataKonfigs As New List(Of clsDataKonfig)
    ''' <summary>
    ''' Taken from the cache during the first full Loaded pass; the tick handler posts through it.
    ''' </summary>
    Private _WebsocketSender As IViewerWebsocketSender
    ''' <summary>
    ''' First resolved config. It is the only source of incoming values, and once set it makes later
    ''' Loaded calls skip bound parsing, resolution and theme selection.
    ''' </summary>
    Private _UpdateDataKonfig As clsDataKonfig
    ''' <summary>
    ''' Last value reported by the GUI slider; the tick handler reads it when the debounce window
    ''' ends.
    ''' </summary>
    Private _LatestSliderValue As Double

#End Region

#Region "ctor"

    Public Sub New()

        MyBase.New()

        '' other initialization
        AddHandler Me.PropertyChanged, AddressOf ControlPropertyChangedHandler
        AddHandler _DispatcherTimer.Tick, AddressOf DispatcherTimerTickHandler

        AddHandler Me.Loaded, AddressOf Control_Loaded
        AddHandler Me.Unloaded, AddressOf Control_Unloaded

        ' SetResourceReference keeps a live link to the resource, unlike a one-time lookup, so
        ' RegularStyle, RegularAltStyle and FlatStyle may still be Nothing until the resources
        ' resolve.
        SetResourceReference(RegularStyleProperty, _RegularStyleKey)
        SetResourceReference(RegularAltStyleProperty, _RegularAltStyleKey)
        SetResourceReference(FlatStyleProperty, _FlatStyleKey)


    End Sub

#End Region 'ctor

#Region "Event-Consumer"

    Private Sub ControlPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Runs for any property change of the update config, not only value changes; each change
    ''' re-reads and re-clamps the current value.
    ''' </summary>
    Private Sub DataKonfigPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)

        UpdateSliderValue()

    End Sub

    ''' <summary>
    ''' Reads lastvalueint or lastvaluenumeric according to valuetyp and leaves SliderValue
    ''' untouched for any other type. The value is clamped into the current bounds: with Minimum 0
    ''' and Maximum 100, an incoming 130 becomes 100 and -5 becomes 0. Math.Clamp requires Minimum
    ''' not to exceed Maximum.
    ''' </summary>
    Private Sub UpdateSliderValue()
        Dim myDataKonfig = _UpdateDataKonfig
        Dim value As Double = 0.0
        Select Case myDataKonfig.valuetyp
            Case clsDataKonfig.DataKonfigTyp._Integer
                value = myDataKonfig.lastvalueint
            Case clsDataKonfig.DataKonfigTyp._Numeric
                value = myDataKonfig.lastvaluenumeric
            Case Else
                Exit Sub
        End Select

        Dim newSliderValue As Double = Math.Clamp(value, Minimum, Maximum)
        SliderValue = newSliderValue
    End Sub

    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)

        ' A later load, after Unloaded removed the handler. The subscription is restored and the
        ' value refreshed from the config, while the bounds, the targets and the theme from the
        ' first load are kept.
        If _UpdateDataKonfig IsNot Nothing Then
            UpdateSliderValue()
            AddHandler _UpdateDataKonfig.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler
            Exit Sub
        End If

        ' Without the cache there is no sender and no config lookup, so the control stays unbound;
        ' a later load tries again because _UpdateDataKonfig is still Nothing.
        Dim myCache = CacheInstance
        If myCache Is Nothing Then Exit Sub

        '' try to find a sender websocket which is capable of setting values
        _WebsocketSender = myCache.WebsocketSender


        ' Read with the viewer culture, like MinValueChanged and MaxValueChanged; text that
        ' cannot be read as a number keeps the current bound.
        Dim myMin As Double = 0.0
        Dim myMax As Double = 0.0
        ' Example: MinValue "abc" fails to parse, so myMin takes the current Minimum and that
        ' bound stays as it was.
        If Not MinValue.TryParseDoubleForViewerCulture(myMin) Then myMin = Minimum
        If Not MaxValue.TryParseDoubleForViewerCulture(myMax) Then myMax = Maximum
        Minimum = myMin
        Maximum = myMax

        ' The display bounds follow the visual ends. With bounds 0 and 100 and a reversed
        ' direction, DisplayMinimum becomes 100 and DisplayMaximum becomes 0, while Minimum and
        ' Maximum stay 0 and 100.
        If IsDirectionReversed = True Then
            DisplayMinimum = myMax
            DisplayMaximum = myMin
        Else
            DisplayMinimum = myMin
            DisplayMaximum = myMax
        End If

        ' When no name resolves, the method returns before subscribing and before choosing a
        ' theme. SliderThemeStyle then stays unset, and _DataKonfigs keeps whatever it held.
        Dim myTempList = ParseDataKonfigs()
        If myTempList.Count = 0 Then Exit Sub

        _DataKonfigs.Clear()
        _DataKonfigs.AddRange(myTempList)

        ' The order of names in TargetDataKonfigs decides the update source: the first name that
        ' resolves drives the displayed value, and the others only receive posts.
        _UpdateDataKonfig = myTempList(0)
        AddHandler _UpdateDataKonfig.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler
        LogControl($"Found and set datakonfig {_UpdateDataKonfig.sName} as update datakonfig")

        ' SliderTheme is read only here, so a theme change after this load is not applied by this
        ' class.
        Select Case SliderTheme
            Case SliderTheme.Regular
                SliderThemeStyle = RegularStyle
            Case SliderTheme.RegularAlternative
                SliderThemeStyle = RegularAltStyle
            Case SliderTheme.Flat
                SliderThemeStyle = FlatStyle
        End Select


        ' Pushes the config's current value into the slider now, instead of waiting for its next
        ' PropertyChanged.
        UpdateSliderValue()

    End Sub

    ''' <summary>
    ''' Example: "A | B||A" splits into "A", "B" and "A". Names missing from the cache are logged
    ''' and skipped, and duplicates are kept, so a repeated name receives the same post twice per
    ''' tick. Empty or whitespace input yields an empty list.
    ''' </summary>
    Private Function ParseDataKonfigs() As List(Of clsDataKonfig)

        Dim targetDataKonfigString = TargetDataKonfigs
        If String.IsNullOrWhiteSpace(targetDataKonfigString) Then Return New List(Of clsDataKonfig)

        Dim targetDataKonfigNames As String() = targetDataKonfigString.Split("|"c, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
        If (targetDataKonfigNames Is Nothing) OrElse (targetDataKonfigNames.Count = 0) Then Return New List(Of clsDataKonfig)

        Dim myDataKonfigs As New List(Of clsDataKonfig)
        For Each item In targetDataKonfigNames
            Dim myDataKonfig As clsDataKonfig = Nothing
            ' Uses CacheInstance without checking it, so it relies on Control_Loaded having
            ' already checked that the cache exists.
            Dim DKFound = CacheInstance.NewDKCacheDictionary.TryGetValue(item, myDataKonfig)
            If DKFound = False Then
                LogControl($"Could not find DK {item}")
                Continue For
            Else
                myDataKonfigs.Add(myDataKonfig)
            End If
        Next

        Return myDataKonfigs

    End Function

    ''' <summary>
    ''' Only the subscription is removed; the fields are kept, and that is what sends the next
    ''' Loaded down its short path.
    ''' </summary>
    Private Sub Control_Unloaded(sender As Object, e As RoutedEventArgs)

        If _UpdateDataKonfig IsNot Nothing Then
            RemoveHandler _UpdateDataKonfig.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler
        End If

    End Sub

#End Region 'Event-Consumer

#Region "RoutedEvent-Consumer"


    '' slider value changed directly while moving the slider on GUI level
    Protected Sub Slider_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))

        ' Example: moves at 0, 100 and 200 ms cause a single post at about 450 ms, carrying the
        ' value from the 200 ms move.
        _LatestSliderValue = e.NewValue
        ' Stopping and starting again resets the countdown, so the full interval is measured from
        ' the latest move.
        If _DispatcherTimer.IsEnabled = True Then _DispatcherTimer.Stop()
        _DispatcherTimer.Start()

    End Sub

    Private Sub DispatcherTimerTickHandler(sender As Object, e As EventArgs)

        ' Stopped first so that one burst of moves gives exactly one post, until the next move
        ' starts the timer again.
        _DispatcherTimer.Stop()

        Dim myValue = _LatestSliderValue
        Dim timestamp = DateTime.Now
        LogControl($"Sending value: {_LatestSliderValue}")
        For Each dk In _DataKonfigs
            Select Case dk.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Integer
                    ' CInt rounds to the nearest integer and sends halves to the even neighbour,
                    ' so 2.5 sends "2" and 3.5 sends "4". It throws OverflowException outside the
                    ' Integer range.
                    Dim intValue = CInt(myValue)
                    _WebsocketSender.PostDKToWebsocket(dk, intValue.ToString(), "")
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    ' Numeric configs get the Double as it is, while integer configs get the
                    ' rounded value as text.
                    _WebsocketSender.PostDKToWebsocket(dk, myValue, "")
                Case Else
                    Continue For
            End Select

        Next

    End Sub

    ''' <summary>
    ''' With a reversed direction, the end the user sees as the maximum holds Minimum, so the
    ''' handler jumps to the visual end rather than to the numeric one.
    ''' </summary>
    Protected Sub SetMaximumHandler(sender As Object, e As RoutedEventArgs)
        If IsDirectionReversed = True Then
            '' min
            SliderValue = Minimum
        Else
            SliderValue = Maximum
        End If
    End Sub

    ''' <summary>
    ''' Mirror of SetMaximumHandler: the visual minimum end holds Maximum when the direction is
    ''' reversed.
    ''' </summary>
    Protected Sub SetMinimumHandler(sender As Object, e As RoutedEventArgs)

        If IsDirectionReversed = True Then
            ''' max
            SliderValue = Maximum
        Else
            SliderValue = Minimum
        End If
    End Sub

#End Region 'RoutedEvent-Consumer

#Region "Properties"


    ''' <summary>
    ''' Written by UpdateSliderValue with config values clamped into the bounds, and by the jump
    ''' handlers.
    ''' </summary>
    Private _SliderValue As Double
    Public Property SliderValue As Double
        Get
            Return _SliderValue
        End Get
        Set(value As Double)
            SetProperty(_SliderValue, value, "SliderValue")
        End Set
    End Property

    Private _Minimum As Double
    Public Property Minimum As Double
        Get
            Return _Minimum
        End Get
        Set(value As Double)
            SetProperty(_Minimum, value, "Minimum")
        End Set
    End Property

    Private _Maximum As Double
    Public Property Maximum As Double
        Get
            Return _Maximum
        End Get
        Set(value As Double)
            SetProperty(_Maximum, value, "Maximum")
        End Set
    End Property

    Private _DisplayMinimum As Double
    Public Property DisplayMinimum As Double
        Get
            Return _DisplayMinimum
        End Get
        Set(value As Double)
            SetProperty(_DisplayMinimum, value, "DisplayMinimum")
        End Set
    End Property

    Private _DisplayMaximum As Double
    Public Property DisplayMaximum As Double
        Get
            Return _DisplayMaximum
        End Get
        Set(value As Double)
            SetProperty(_DisplayMaximum, value, "DisplayMaximum")
        End Set
    End Property

    ''' <summary>
    ''' Always the same collection instance; TicksChanged refills it in place and raises
    ''' TickCollection itself, because the property reference never changes.
    ''' </summary>
    Private ReadOnly _TickCollection As New DoubleCollection()

    Public ReadOnly Property TickCollection As DoubleCollection
        Get
            Return _TickCollection
        End Get
    End Property


    ''' <summary>
    ''' Raises PropertyChanged on every set, even when the same style is assigned again.
    ''' </summary>
    Private _SliderThemeStyle As Style
    Public Property SliderThemeStyle As Style
        Get
            Return _SliderThemeStyle
        End Get
        Set(value As Style)
            _SliderThemeStyle = value
            RaisePropertyChanged("SliderThemeStyle")
        End Set
    End Property

    Public Property MinValue As String
        Get
            Return CType(GetValue(MinValueProperty), String)
        End Get
        Set(value As String)
            SetValue(MinValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' WPF calls the change callback only when a value actually changes, so the default text never
    ''' reaches MinValueChanged; it is parsed by Control_Loaded instead, using the viewer culture.
    ''' </summary>
    Public Shared ReadOnly MinValueProperty As DependencyProperty =
DependencyProperty.Register("MinValue",
    GetType(String), GetType(simonSlider),
    New FrameworkPropertyMetadata("0,0", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf MinValueChanged))

    ''' <summary>
    ''' Updates Minimum and the display end that belongs to it, which is DisplayMaximum when
    ''' reversed. Text that does not parse changes nothing, and SliderValue is not re-clamped here.
    ''' </summary>
    Private Shared Sub MinValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TryCast(d, simonSlider) Is Nothing Then Exit Sub
        Dim mySlider As simonSlider = CType(d, simonSlider)
        Dim min As String = CType(e.NewValue, String)
        Dim newMinValue As Double = 0.0

        If Not min.TryParseDoubleForViewerCulture(newMinValue) Then Exit Sub

        mySlider.Minimum = newMinValue
        If mySlider.IsDirectionReversed = True Then
            mySlider.DisplayMaximum = newMinValue
        Else
            mySlider.DisplayMinimum = newMinValue
        End If


    End Sub

    Public Property MaxValue As String
        Get
            Return CType(GetValue(MaxValueProperty), String)
        End Get
        Set(value As String)
            SetValue(MaxValueProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MaxValueProperty As DependencyProperty =
DependencyProperty.Register("MaxValue",
    GetType(String), GetType(simonSlider),
    New FrameworkPropertyMetadata("100,0", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf MaxValueChanged))

    ''' <summary>
    ''' Counterpart of MinValueChanged: Maximum goes to DisplayMinimum when reversed and to
    ''' DisplayMaximum otherwise, and unparsable text changes nothing.
    ''' </summary>
    Private Shared Sub MaxValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TryCast(d, simonSlider) Is Nothing Then Exit Sub
        Dim mySlider As simonSlider = CType(d, simonSlider)
        Dim max As String = CType(e.NewValue, String)
        Dim newMaxValue As Double = 0.0

        If Not max.TryParseDoubleForViewerCulture(newMaxValue) Then Exit Sub

        mySlider.Maximum = newMaxValue

        If mySlider.IsDirectionReversed = True Then
            mySlider.DisplayMinimum = newMaxValue
        Else
            mySlider.DisplayMaximum = newMaxValue
        End If

    End Sub


    Public Property TargetDataKonfigs As String
        Get
            Return CType(GetValue(TargetDataKonfigsProperty), String)
        End Get
        Set(value As String)
            SetValue(TargetDataKonfigsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Read only by ParseDataKonfigs during a full Loaded pass; after a config has been found,
    ''' later loads do not read it again.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigsProperty As DependencyProperty =
DependencyProperty.Register("TargetDataKonfigs",
    GetType(String), GetType(simonSlider),
    New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TargetDataKonfigsChanged))

    Private Shared Sub TargetDataKonfigsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property ShowMinMax As Boolean
        Get
            Return CType(GetValue(ShowMinMaxProperty), Boolean)
        End Get
        Set(value As Boolean)
            SetValue(ShowMinMaxProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowMinMaxProperty As DependencyProperty =
DependencyProperty.Register("ShowMinMax",
    GetType(Boolean), GetType(simonSlider),
    New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ShowMinMaxChanged))

    Private Shared Sub ShowMinMaxChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TryCast(d, simonSlider) Is Nothing Then Exit Sub
        Dim mySlider As simonSlider = CType(d, simonSlider)


    End Sub

    ''' <summary>Fill of the slider's knob (the thumb of the track).</summary>
    Public Property KnobColor As Brush
        Get
            Return CType(GetValue(KnobColorProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(KnobColorProperty, value)
        End Set
    End Property

    Public Shared ReadOnly KnobColorProperty As DependencyProperty =
DependencyProperty.Register("KnobColor",
    GetType(Brush), GetType(simonSlider),
    New FrameworkPropertyMetadata(Brushes.Black, FrameworkPropertyMetadataOptions.AffectsRender))

    Public Property IsDirectionReversed As Boolean
        Get
            Return CType(GetValue(IsDirectionReversedProperty), Boolean)
        End Get
        Set(value As Boolean)
            SetValue(IsDirectionReversedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Read when the bounds are set in Control_Loaded and in the MinValue and MaxValue callbacks;
    ''' the display bounds are not swapped again when only this property changes.
    ''' </summary>
    Public Shared ReadOnly IsDirectionReversedProperty As DependencyProperty =
DependencyProperty.Register("IsDirectionReversed",
GetType(Boolean), GetType(simonSlider),
New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf IsDirectionReversedChanged))

    Private Shared Sub IsDirectionReversedChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TryCast(d, simonSlider) Is Nothing Then Exit Sub
        Dim mySlider As simonSlider = CType(d, simonSlider)

    End Sub

    Public Property Ticks As String
        Get
            Return CType(GetValue(TicksProperty), String)
        End Get
        Set(value As String)
            SetValue(TicksProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TicksProperty As DependencyProperty =
DependencyProperty.Register("Ticks",
    GetType(String), GetType(simonSlider),
    New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TicksChanged))

    ''' <summary>
    ''' Example: "10 20 x 30" gives ticks 10, 20 and 30, because tokens that do not parse with the
    ''' viewer culture are skipped. Empty text, or text in which no token parses, keeps the previous
    ''' ticks.
    ''' </summary>
    Private Shared Sub TicksChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)


        If d Is Nothing OrElse TryCast(d, simonSlider) Is Nothing Then Exit Sub
        Dim mySlider As simonSlider = CType(d, simonSlider)
        Dim rawString As String = CType(e.NewValue, String)
        If String.IsNullOrWhiteSpace(rawString) Then Exit Sub

        Dim myList As New List(Of Double)
        ' Ticks are separated by spaces only, so a comma inside a token stays part of the number
        ' for the culture parse.
        Dim myParts = rawString.Split(" "c, StringSplitOptions.TrimEntries Or StringSplitOptions.RemoveEmptyEntries)
        For Each item In myParts
            Dim v As Double = 0.0
            If Not item.TryParseDoubleForViewerCulture(v) Then
                Continue For
            Else
                myList.Add(v)
            End If
        Next

        If myList.Count = 0 Then Exit Sub

        mySlider.TickCollection.Clear()
        For Each item In myList
            mySlider.TickCollection.Add(item)
        Next
        mySlider.RaisePropertyChanged("TickCollection")

    End Sub

    Public Property IsSnapToTickEnabled As Boolean
        Get
            Return CType(GetValue(IsSnapToTickEnabledProperty), Boolean)
        End Get
        Set(value As Boolean)
            SetValue(IsSnapToTickEnabledProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsSnapToTickEnabledProperty As DependencyProperty =
DependencyProperty.Register("IsSnapToTickEnabled",
    GetType(Boolean), GetType(simonSlider),
    New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf IsSnapToTickEnabledChanged))

    Private Shared Sub IsSnapToTickEnabledChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TryCast(d, simonSlider) Is Nothing Then Exit Sub
        Dim mySlider As simonSlider = CType(d, simonSlider)


    End Sub

    Public Property TickPlacement As TickPlacement
        Get
            Return CType(GetValue(TickPlacementProperty), TickPlacement)
        End Get
        Set(value As TickPlacement)
            SetValue(TickPlacementProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TickPlacementProperty As DependencyProperty =
DependencyProperty.Register("TickPlacement",
    GetType(TickPlacement), GetType(simonSlider),
    New FrameworkPropertyMetadata(TickPlacement.None, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TickPlacementChanged))

    Private Shared Sub TickPlacementChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TryCast(d, simonSlider) Is Nothing Then Exit Sub
        Dim mySlider As simonSlider = CType(d, simonSlider)

    End Sub

    Public Property TickFrequency As Double
        Get
            Return CType(GetValue(TickFrequencyProperty), Double)
        End Get
        Set(value As Double)
            SetValue(TickFrequencyProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TickFrequencyProperty As DependencyProperty =
DependencyProperty.Register("TickFrequency",
    GetType(Double), GetType(simonSlider),
    New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TickFrequencyChanged))

    Private Shared Sub TickFrequencyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        If d Is Nothing OrElse TryCast(d, simonSlider) Is Nothing Then Exit Sub
        Dim mySlider As simonSlider = CType(d, simonSlider)


    End Sub

    Public Property AutoToolTipPlacement As AutoToolTipPlacement
        Get
            Return CType(GetValue(AutoToolTipPlacementProperty), AutoToolTipPlacement)
        End Get
        Set(value As AutoToolTipPlacement)
            SetValue(AutoToolTipPlacementProperty, value)
        End Set
    End Property

    Public Shared ReadOnly AutoToolTipPlacementProperty As DependencyProperty =
DependencyProperty.Register("AutoToolTipPlacement",
    GetType(AutoToolTipPlacement), GetType(simonSlider),
    New FrameworkPropertyMetadata(AutoToolTipPlacement.TopLeft, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf AutoToolTipPlacementChanged))

    Private Shared Sub AutoToolTipPlacementChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing OrElse TryCast(d, simonSlider) Is Nothing Then Exit Sub
        Dim mySlider As simonSlider = CType(d, simonSlider)
    End Sub

    Public Property SliderTheme As SliderTheme
        Get
            Return CType(GetValue(SliderThemeProperty), SliderTheme)
        End Get
        Set(value As SliderTheme)
            SetValue(SliderThemeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Selects which of the three resource-backed styles Control_Loaded copies into
    ''' SliderThemeStyle.
    ''' </summary>
    Public Shared ReadOnly SliderThemeProperty As DependencyProperty =
        DependencyProperty.Register("SliderTheme",
            GetType(SliderTheme), GetType(simonSlider),
            New FrameworkPropertyMetadata(SliderTheme.Regular, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf SliderThemeChanged))

    Private Shared Sub SliderThemeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing OrElse TryCast(d, simonSlider) Is Nothing Then Exit Sub
        Dim mySlider As simonSlider = CType(d, simonSlider)

    End Sub

    Public Property RegularStyle As Style
        Get
            Return CType(GetValue(RegularStyleProperty), Style)
        End Get
        Set(value As Style)
            SetValue(RegularStyleProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Filled through the resource reference set in the constructor, not through its default of
    ''' Nothing, unless a resource with that key is missing.
    ''' </summary>
    Public Shared ReadOnly RegularStyleProperty As DependencyProperty =
DependencyProperty.Register("RegularStyle",
    GetType(Style), GetType(simonSlider),
    New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf RegularStyleChanged))

    Private Shared Sub RegularStyleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing OrElse TryCast(d, simonSlider) Is Nothing Then Exit Sub
        Dim mySlider As simonSlider = CType(d, simonSlider)
    End Sub

    Public Property RegularAltStyle As Style
        Get
            Return CType(GetValue(RegularAltStyleProperty), Style)
        End Get
        Set(value As Style)
            SetValue(RegularAltStyleProperty, value)
        End Set
    End Property

    Public Shared ReadOnly RegularAltStyleProperty As DependencyProperty =
DependencyProperty.Register("RegularAltStyle",
    GetType(Style), GetType(simonSlider),
    New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf RegularAltStyleChanged))

    Private Shared Sub RegularAltStyleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing OrElse TryCast(d, simonSlider) Is Nothing Then Exit Sub
        Dim mySlider As simonSlider = CType(d, simonSlider)
    End Sub

    Public Property FlatStyle As Style
        Get
            Return CType(GetValue(FlatStyleProperty), Style)
        End Get
        Set(value As Style)
            SetValue(FlatStyleProperty, value)
        End Set
    End Property

    Public Shared ReadOnly FlatStyleProperty As DependencyProperty =
DependencyProperty.Register("FlatStyle",
GetType(Style), GetType(simonSlider),
New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf FlatStyleChanged))

    Private Shared Sub FlatStyleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing OrElse TryCast(d, simonSlider) Is Nothing Then Exit Sub
        Dim mySlider As simonSlider = CType(d, simonSlider)
    End Sub

#End Region

End Class
