' Draws a WPF bar whose filled share follows the latest value of a cached data configuration. On
' Loaded the control looks up that configuration by TargetDataKonfig and subscribes to its
' PropertyChanged. Each change runs UpdateControl on the dispatcher, which rebuilds OuterGrid's
' star-sized rows or columns from the value's position between MinValue and MaxValue. The
' dependency-property callbacks parse the bound strings into cached fields, and the fill brush
' comes from the first matching ColorRegion. Unloaded drops the subscription but keeps the
' configuration, so a later Loaded resubscribes without another cache lookup.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports SiMon_Classes

Partial Public Class simonValueBar
    Inherits SimonControlBase

    ''' <summary>
    ''' Set by MinValueChanged through ParseValue; when False, GetRelativeActiveBarValue ignores
    ''' _ParsedMinValue and uses 0 instead.
    ''' </summary>
    Private _MinValueIsSet As Boolean
    Private _ParsedMinValue As Double

    ''' <summary>
    ''' Same pattern for the upper bound, whose fallback is 100.
    ''' </summary>
    Private _MaxValueIsSet As Boolean
    Private _ParsedMaxValue As Double

    ''' <summary>
    ''' Stays assigned after Unloaded, which lets Control_Loaded take its early path on a reload.
    ''' </summary>
    Private _DataKonfig As clsDataKonfig
    Private _WebsocketSender As IViewerWebsocketSender

    Private _ActiveBackgroundBrush As Brush
    Private _InactiveBackgroundBrush As Brush

    ''' <summary>
    ''' Starts as an empty collection, so SetActiveBackgroundBrush falls back to ActiveBackground
    ''' until regions are added.
    ''' </summary>
    Private _ColorRegions As New ObservableCollection(Of ColorRegion)

    Sub New()
        InitializeComponent()
        AddHandler Me.Loaded, AddressOf Control_Loaded
        AddHandler Me.Unloaded, AddressOf Control_Unloaded
    End Sub

    ''' <summary>
    ''' On a reload the configuration is already known, so the control redraws and reattaches the
    ''' handler that Control_Unloaded removed, without touching the cache.
    ''' </summary>
    Private Sub Control_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not _DataKonfig Is Nothing Then
            UpdateControl()
            AddHandler _DataKonfig.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler

            Exit Sub
        End If

        'Get a reference to the websocket runner

        Dim aCache As clsCache = CacheInstance()
        ' Without a cache there is nothing to bind to, and the control stays unbound for this
        ' load.
        If aCache Is Nothing Then Exit Sub

        _WebsocketSender = aCache.WebsocketSender

        ' First check if datakonfig already exist in cached
        Dim DKForSearch As String = TargetDataKonfig
        Dim newTargetKonfig As clsDataKonfig = Nothing
        ' The lookup key is the TargetDataKonfig string as it stands at load time; a miss is
        ' logged and the bar is left unbound.
        If Not aCache.NewDKCacheDictionary.TryGetValue(DKForSearch, newTargetKonfig) Then

            LogControl(String.Format("Did not find datakonfig {0} for {1} control", DKForSearch, NameOf(simonValueBar)))

            Exit Sub
        End If

        ' The dependency-property brushes are copied into the brush properties only on this first
        ' successful load, before the initial draw.
        ActiveBackgroundBrush = ActiveBackground
        InactiveBackgroundBrush = InactiveBackground

        _DataKonfig = newTargetKonfig
        ' From here on, every PropertyChanged raised by the configuration triggers a full
        ' UpdateControl.
        AddHandler _DataKonfig.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler

        UpdateControl()
    End Sub

    ''' <summary>
    ''' Detaches so that the shared cached configuration stops calling into a control that has left
    ''' the visual tree; _DataKonfig is kept for the next Loaded.
    ''' </summary>
    Private Sub Control_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Not _DataKonfig Is Nothing Then
            RemoveHandler _DataKonfig.PropertyChanged, AddressOf DataKonfigPropertyChangedHandler

            Exit Sub
        End If
    End Sub

    Private Sub DataKonfigPropertyChangedHandler(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        UpdateControl()
    End Sub

    ''' <summary>
    ''' Dispatcher.Invoke runs the body synchronously on the UI thread, because the configuration's
    ''' PropertyChanged may arrive on another thread and the grid definitions belong to the
    ''' dispatcher thread.
    ''' </summary>
    Private Sub UpdateControl()

        'get rid of cross threading error
        Dispatcher.Invoke(
            Sub()
                If _DataKonfig Is Nothing Then Exit Sub

                Dim updateValue As Double = 0

                ' Booleans are drawn through their integer form and strings keep updateValue at 0
                ' and draw that. Any other type returns without redrawing.
                Select Case _DataKonfig.valuetyp
                    Case clsDataKonfig.DataKonfigTyp._Bool
                        updateValue = _DataKonfig.lastValueInt(True)

                    Case clsDataKonfig.DataKonfigTyp._String

                    Case clsDataKonfig.DataKonfigTyp._Numeric
                        updateValue = _DataKonfig.lastValueNumeric(True)

                    Case Else
                        Exit Sub
                End Select

                UpdateRowsOrColumnsForOrienation(updateValue)

            End Sub)
    End Sub

    ''' <summary>
    ''' Clears and rebuilds the two-cell layout on every update; the star sizes are the fractions
    ''' themselves, so 0.3 and 0.7 give a 30/70 split. InnerGrid moves into the active cell: left
    ''' for Horizontal, right for HorizontalReversed, bottom for Vertical so it fills upward, and
    ''' top for VerticalReversed. An orientation outside these four leaves OuterGrid with no row or
    ''' column definitions.
    ''' </summary>
    Private Sub UpdateRowsOrColumnsForOrienation(currentValue As Double)
        Dim currentOrientation = Orientation

        'Start fresh
        OuterGrid.ColumnDefinitions.Clear()
        OuterGrid.RowDefinitions.Clear()

        'Get the relative active portion and the inactive portion
        Dim activePortion = GetRelativeActiveBarValue(currentValue)
        Dim inactivePortion = 1 - activePortion

        'Set the grid definitions
        Select Case currentOrientation
            Case SiMon_Classes.Orientation.Horizontal
                OuterGrid.ColumnDefinitions.Add(New System.Windows.Controls.ColumnDefinition With {.Width = New GridLength(activePortion, GridUnitType.Star)})
                OuterGrid.ColumnDefinitions.Add(New System.Windows.Controls.ColumnDefinition With {.Width = New GridLength(inactivePortion, GridUnitType.Star)})
                Grid.SetColumn(InnerGrid, 0)
            Case SiMon_Classes.Orientation.HorizontalReversed
                OuterGrid.ColumnDefinitions.Add(New System.Windows.Controls.ColumnDefinition With {.Width = New GridLength(inactivePortion, GridUnitType.Star)})
                OuterGrid.ColumnDefinitions.Add(New System.Windows.Controls.ColumnDefinition With {.Width = New GridLength(activePortion, GridUnitType.Star)})
                Grid.SetColumn(InnerGrid, 1)
            Case SiMon_Classes.Orientation.Vertical
                OuterGrid.RowDefinitions.Add(New System.Windows.Controls.RowDefinition With {.Height = New GridLength(inactivePortion, GridUnitType.Star)})
                OuterGrid.RowDefinitions.Add(New System.Windows.Controls.RowDefinition With {.Height = New GridLength(activePortion, GridUnitType.Star)})
                Grid.SetRow(InnerGrid, 1)
            Case SiMon_Classes.Orientation.VerticalReversed
                OuterGrid.RowDefinitions.Add(New System.Windows.Controls.RowDefinition With {.Height = New GridLength(activePortion, GridUnitType.Star)})
                OuterGrid.RowDefinitions.Add(New System.Windows.Controls.RowDefinition With {.Height = New GridLength(inactivePortion, GridUnitType.Star)})
                Grid.SetRow(InnerGrid, 0)
        End Select

        ' The brush is chosen after the layout, from the raw value rather than the fill fraction.
        SetActiveBackgroundBrush(currentValue)
    End Sub

    ''' <summary>
    ''' Regions are tested in collection order and the first match wins, so where regions overlap
    ''' the earlier one decides. No match, or a match with no Background, falls back to
    ''' ActiveBackground.
    ''' </summary>
    Private Sub SetActiveBackgroundBrush(currentValue As Double)
        Dim currentRegions = Me.ColorRegions

        'Display as used
        If currentRegions Is Nothing OrElse currentRegions.Count = 0 Then
            ActiveBackgroundBrush = ActiveBackground
            Exit Sub
        End If

        'Get the color region for this value
        Dim activeColorRegion As ColorRegion = currentRegions.FirstOrDefault(Function(x) simonValueBar.ColorRegionIsMatch(x, currentValue))
        Dim newBrush As Brush = activeColorRegion?.Background
        If activeColorRegion Is Nothing OrElse newBrush Is Nothing Then
            ActiveBackgroundBrush = ActiveBackground
        Else
            ActiveBackgroundBrush = newBrush
        End If
    End Sub

    ''' <summary>
    ''' A value must pass both bound tests. For a region with MinValue "10" exclusive and MaxValue
    ''' "20" inclusive, 10 fails the minimum test and returns False, while 20 passes both and
    ''' returns True.
    ''' </summary>
    Private Shared Function ColorRegionIsMatch(region As ColorRegion, value As Double) As Boolean
        'Get the region min and max
        Dim regionMin As Double = region.ParsedMinValue
        Dim regionMax As Double = region.ParsedMaxValue

        'Is the value >= min?
        Dim minIsMatch As Boolean
        Dim maxIsMatch As Boolean

        minIsMatch = If(region.MinValueIsInclusive,
            (regionMin <= value),
            (regionMin < value))
        maxIsMatch = If(region.MaxValueIsInclusive,
            (value <= regionMax),
            (value < regionMax))

        Return If(Not minIsMatch, False, maxIsMatch)
    End Function

    ''' <summary>
    ''' Converts the raw value into a fill fraction from 0 to 1. Unset bounds fall back to 0 and
    ''' 100, and equal bounds are reset to that default so the division never divides by zero.
    ''' Values below the minimum give 0 and values above the maximum give 1. Otherwise, with bounds
    ''' 20 and 80 and a value of 50, the used range is 30 of 60, so the bar is half filled.
    ''' </summary>
    Private Function GetRelativeActiveBarValue(currentValue As Double) As Double

        Dim effectiveMin As Double = If(_MinValueIsSet, _ParsedMinValue, 0)
        Dim effectiveMax As Double = If(_MaxValueIsSet, _ParsedMaxValue, 100)

        'Avoid invalid ranges
        If effectiveMin = effectiveMax Then
            effectiveMin = 0
            effectiveMax = 100
        End If

        'Format the min value that needs to be shaded or not
        Dim percentageValueComplete As Double = 0
        If currentValue < effectiveMin Then
            'This value is < min value so do not shade any of the bar
            percentageValueComplete = 0
        ElseIf currentValue > effectiveMax Then
            'This value is > max value so shade 100% of the bar
            percentageValueComplete = 1
        Else
            'Find the percentage of the effective range is the current value
            Dim effectiveRange As Double = Math.Abs(effectiveMax - effectiveMin)
            Dim usedRange As Double = Math.Abs(currentValue - effectiveMin)

            'Get the percentage used
            percentageValueComplete = usedRange / effectiveRange
        End If

        Return percentageValueComplete
    End Function

    ''' <summary>
    ''' On success, stores the parsed number and sets the flag. On a failed parse, stores 0 and
    ''' clears the flag so the range falls back to its default. A non-string input throws at the
    ''' DirectCast, which is logged and leaves both targets unchanged.
    ''' </summary>
    Private Shared Sub ParseValue(ByVal newValue As Object, ByRef valueToChange As Double, ByRef IsSetProperty As Boolean)
        Try
            Dim inputValue As String = DirectCast(newValue, String)
            Dim outputValue As Double = 0

            If Not inputValue.TryParseDoubleForViewerCulture(outputValue) Then
                valueToChange = 0
                IsSetProperty = False
            Else
                valueToChange = outputValue
                IsSetProperty = True
            End If


        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Assigned from ActiveBackground on first load and from the matching ColorRegion on each
    ''' update, through the base class's SetProperty.
    ''' </summary>
    Public Property ActiveBackgroundBrush As Brush
        Get
            Return _ActiveBackgroundBrush
        End Get
        Set(value As Brush)
            SetProperty(_ActiveBackgroundBrush, value)
        End Set
    End Property

    Public Property InactiveBackgroundBrush As Brush
        Get
            Return _InactiveBackgroundBrush
        End Get
        Set(value As Brush)
            SetProperty(_InactiveBackgroundBrush, value)
        End Set
    End Property

    ''' <summary>
    ''' Replacing the whole collection goes through SetProperty; SetActiveBackgroundBrush reads
    ''' whichever instance is current at each update.
    ''' </summary>
    Public Property ColorRegions As ObservableCollection(Of ColorRegion)
        Get
            Return _ColorRegions
        End Get
        Set(value As ObservableCollection(Of ColorRegion))
            SetProperty(_ColorRegions, value)
        End Set
    End Property

    ''' <summary>
    ''' Empty by default. The change callback only refreshes the cached parsed bound and does not
    ''' redraw, so a new MinValue shows at the next UpdateControl.
    ''' </summary>
    Public Shared ReadOnly MinValueProperty As DependencyProperty =
        DependencyProperty.Register(
        NameOf(MinValue),
        GetType(String),
        GetType(simonValueBar),
        New FrameworkPropertyMetadata(
            "",
            FrameworkPropertyMetadataOptions.AffectsRender,
            New PropertyChangedCallback(AddressOf MinValueChanged)))

    Public Property MinValue As String
        Get
            Return DirectCast(GetValue(MinValueProperty), String)
        End Get
        Set(value As String)
            SetValue(MinValueProperty, value)
        End Set
    End Property

    Private Shared Sub MinValueChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf d Is simonValueBar = False Then Exit Sub

        Dim valueBar As simonValueBar = CType(d, simonValueBar)

        simonValueBar.ParseValue(e.NewValue, valueBar._ParsedMinValue, valueBar._MinValueIsSet)
    End Sub

    Public Shared ReadOnly MaxValueProperty As DependencyProperty =
        DependencyProperty.Register(
        NameOf(MaxValue),
        GetType(String),
        GetType(simonValueBar),
        New FrameworkPropertyMetadata(
            "",
            FrameworkPropertyMetadataOptions.AffectsRender,
            New PropertyChangedCallback(AddressOf MaxValueChanged)))

    Public Property MaxValue As String
        Get
            Return DirectCast(GetValue(MaxValueProperty), String)
        End Get
        Set(value As String)
            SetValue(MaxValueProperty, value)
        End Set
    End Property

    Private Shared Sub MaxValueChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf d Is simonValueBar = False Then Exit Sub

        Dim valueBar As simonValueBar = CType(d, simonValueBar)


        simonValueBar.ParseValue(e.NewValue, valueBar._ParsedMaxValue, valueBar._MaxValueIsSet)
    End Sub

    ''' <summary>
    ''' Read only in Control_Loaded for the cache lookup. Its change callback does no work, so
    ''' changing it after the first successful load does not rebind the bar.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty =
        DependencyProperty.Register(
        NameOf(TargetDataKonfig),
        GetType(String),
        GetType(simonValueBar),
        New FrameworkPropertyMetadata(
            "",
            FrameworkPropertyMetadataOptions.AffectsRender,
            New PropertyChangedCallback(AddressOf TargetDataKonfigChanged)))

    Public Property TargetDataKonfig As String
        Get
            Return DirectCast(GetValue(TargetDataKonfigProperty), String)
        End Get
        Set(value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property

    Private Shared Sub TargetDataKonfigChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf d Is simonValueBar = False Then Exit Sub

        Dim valueBar As simonValueBar = CType(d, simonValueBar)
    End Sub

    Public Shared ReadOnly InactiveBackgroundProperty As DependencyProperty =
     DependencyProperty.Register(
        "InactiveBackground",
     GetType(Brush),
     GetType(simonValueBar),
     New FrameworkPropertyMetadata(
     Brushes.Transparent,
     FrameworkPropertyMetadataOptions.AffectsRender,
     New PropertyChangedCallback(AddressOf InactiveBackgroundChanged)))

    Public Property InactiveBackground As Brush
        Get
            Return CType(GetValue(InactiveBackgroundProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(InactiveBackgroundProperty, value)
        End Set
    End Property

    Private Shared Sub InactiveBackgroundChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf d Is simonValueBar = False Then Exit Sub

        Dim valueBar As simonValueBar = CType(d, simonValueBar)
    End Sub

    ''' <summary>
    ''' Black by default, against a Transparent inactive default. It is copied into
    ''' ActiveBackgroundBrush on first load and used whenever no ColorRegion supplies a brush.
    ''' </summary>
    Public Shared ReadOnly ActiveBackgroundProperty As DependencyProperty =
     DependencyProperty.Register(
        "ActiveBackground",
     GetType(Brush),
     GetType(simonValueBar),
     New FrameworkPropertyMetadata(
     Brushes.Black,
     FrameworkPropertyMetadataOptions.AffectsRender,
     New PropertyChangedCallback(AddressOf ActiveBackgroundChanged)))

    Public Property ActiveBackground As Brush
        Get
            Return CType(GetValue(ActiveBackgroundProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(ActiveBackgroundProperty, value)
        End Set
    End Property

    Private Shared Sub ActiveBackgroundChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf d Is simonValueBar = False Then Exit Sub

        Dim valueBar As simonValueBar = CType(d, simonValueBar)
    End Sub

    ''' <summary>
    ''' Read on each redraw by UpdateRowsOrColumnsForOrienation. Its change callback does nothing,
    ''' so a new orientation appears only at the next configuration update.
    ''' </summary>
    Public Shared ReadOnly OrientationProperty As DependencyProperty =
    DependencyProperty.Register(
    NameOf(Orientation),
    GetType(SiMon_Classes.Orientation),
    GetType(simonValueBar),
    New FrameworkPropertyMetadata(
    SiMon_Classes.Orientation.Horizontal,
    FrameworkPropertyMetadataOptions.AffectsRender,
    New PropertyChangedCallback(AddressOf OrientationChanged)))

    Public Property Orientation As SiMon_Classes.Orientation
        Get
            Return DirectCast(GetValue(OrientationProperty), SiMon_Classes.Orientation)
        End Get
        Set(value As SiMon_Classes.Orientation)
            SetValue(OrientationProperty, value)
        End Set
    End Property

    Private Shared Sub OrientationChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf d Is simonValueBar = False Then Exit Sub

        Dim valueBar As simonValueBar = CType(d, simonValueBar)
    End Sub

End Class
