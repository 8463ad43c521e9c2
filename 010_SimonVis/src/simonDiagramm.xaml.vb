' A WPF chart control that draws one OxyPlot line or column series for each name in the
' "|"-separated TargetSchemas setting. It fetches each series' values over a websocket and lays
' its own selection, panning, hover highlights and scrollbar handling over the plot. On Loaded it
' builds the axes, and for every clsDataKonfig found in the cache it adds a series, a legend entry
' and a highlight shape, then sends one data request. CallBackReturn routes each answer to
' UpdateDiagramValues, which prepares the points and sets the series ItemsSource and the axis
' limits. A DispatcherTimer re-requests every series over the configured From/To range, and
' ValueChanged events of the cached clsDataKonfig objects append live points. The series Tag holds
' the clsDataKonfig sName, and that string links series, cache entries, requests, wrappers and
' exported file names.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Text
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports OxyPlot
Imports OxyPlot.Axes
Imports OxyPlot.Series
Imports SiMon_Classes
Imports SiMon_ValueViewer.Controls.WPF

Public Class simonDiagramm

    Inherits SimonControlBase

    ''' <summary>
    ''' Captured when the control is constructed, so it is the dispatcher of the creating UI thread.
    ''' Work that depends on layout is queued on it at Background priority.
    ''' </summary>
    Private ReadOnly MyDispatcher As Dispatcher = Dispatcher.CurrentDispatcher

    Private CollsName As New ObservableCollection(Of String)
    Private CollFarben As New ObservableCollection(Of String)
    ''' <summary>
    ''' Ticks at the RefreshTimer interval in seconds. Init_DTimer wires the handler, and the timer
    ''' is started only at the end of UserControl_Loaded, and only when a positive interval was
    ''' parsed.
    ''' </summary>
    Public RefreshDTimer As New DispatcherTimer

    ''' <summary>
    ''' IsTimerSet records that a refresh interval was configured. IsTimerActive is the runtime
    ''' switch the tick handler checks; reloading with picked dates clears it and ResetAll sets it
    ''' again.
    ''' </summary>
    Private IsTimerActive As Boolean
    Private IsTimerSet As Boolean
    ''' <summary>
    ''' Gate for DKPropertyChangedHandler. The handler itself stays attached, and this flag alone
    ''' decides whether incoming live values are appended.
    ''' </summary>
    Private AreLiveChangesActive As Boolean

    ''' <summary>
    ''' Highlight shapes kept parallel to MyModel.Series. Init_LineSeries adds one ellipse per line
    ''' series and Init_BarSeries one rectangle per column series, in series order, so a series
    ''' index also indexes the matching list.
    ''' </summary>
    Private EllipsesList As New List(Of Ellipse)
    Private RectangleList As New List(Of Rectangle)

    ''' <summary>
    ''' Target number of category labels on the bar chart's x axis, recomputed as floor(plot width /
    ''' 120). CalculateMajorStep divides the visible category span by this value.
    ''' </summary>
    Private barChartLabelAmount As Integer = 5

    ''' <summary>
    ''' Category labels are written with this pattern and GetCategoryAxisDateTime parses them back
    ''' with it, so both sides must use the same value.
    ''' </summary>
    Private dateTimeFormat As String = "dd.MM.yy - HH:mm:ss"

    ''' <summary>
    ''' Set when FillDataOnlyOnChange is "1" at load. Only the column path reads this field; the
    ''' line path uses the setting text carried in each request's Info.
    ''' </summary>
    Private fillDataOnlyOnChangeBool As Boolean = False

    ''' <summary>
    ''' Created lazily on first read with the built-in legend off, because the control shows its own
    ''' LegendItems. The text colour is taken from FontColor at that moment, and this getter does
    ''' not update it later.
    ''' </summary>
    Public Property MyModel As PlotModel
        Get
            If _MyModel Is Nothing Then
                _MyModel = New PlotModel With {.IsLegendVisible = False, .Background = ParseToOxyColor("Transparent"), .TextColor = ParseToOxyColor(FontColor)}
            End If
            Return _MyModel
        End Get
        Set(ByVal value As PlotModel)
            _MyModel = value
        End Set
    End Property
    Private _MyModel As PlotModel

    '''' <summary>
    '''' DateTime, von dem an die Daten angezeigt und für die Datenanfrage beim aktuellen Laden der Control benutzt werden
    '''' </summary>
    Public Property VonDate As Date
        Get
            Return _VonDate
        End Get
        Set(ByVal value As Date)
            _VonDate = value
            RaisePropertyChanged("VonDate")
        End Set
    End Property
    Private _VonDate As Date

    '''' <summary>
    '''' DateTime, bis zu dem Date angezeigt und für die Datenanfrage beim aktuellen Laden der Control benutzt werden
    '''' </summary>
    Public Property BisDate As Date
        Get
            Return _BisDate
        End Get
        Set(ByVal value As Date)
            _BisDate = value
            RaisePropertyChanged("BisDate")
        End Set
    End Property
    Private _BisDate As Date

    ''' <summary>
    ''' Holds one wrapper per column series, linking its clsDataKonfig, the OxyPlot series, its
    ''' legend entry, and its raw and per-category values. The bar-chart routines find a wrapper by
    ''' comparing MyDK.sName with the series Tag.
    ''' </summary>
    Public Property ColumnSeriesList As List(Of ColumnSeriesWrapper)
        Get
            If _ColumnSeriesList Is Nothing Then
                _ColumnSeriesList = New List(Of ColumnSeriesWrapper)
            End If
            Return _ColumnSeriesList
        End Get
        Set(ByVal value As List(Of ColumnSeriesWrapper))
            _ColumnSeriesList = value
        End Set
    End Property
    Private _ColumnSeriesList As List(Of ColumnSeriesWrapper)

    ''' <summary>
    ''' Holds one entry per series when the legend is visible. UpdateLegend finds an entry by
    ''' reference equality on its Series.
    ''' </summary>
    Public Property LegendItems As ObservableCollection(Of CustomLegendEntry)
        Get
            If _LegendItems Is Nothing Then _LegendItems = New ObservableCollection(Of CustomLegendEntry)
            Return _LegendItems
        End Get
        Set(ByVal value As ObservableCollection(Of CustomLegendEntry))
            _LegendItems = value
        End Set
    End Property
    Private _LegendItems As ObservableCollection(Of CustomLegendEntry)

    ''' <summary>
    ''' Performs a full (re)initialisation: everything an earlier load built is cleared before the
    ''' series are created again, so this handler can run each time the control is loaded.
    ''' </summary>
    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)

        Try

            If IsPreviewView Then Exit Sub

            ' Removing and then adding keeps exactly one subscription even when Loaded fires
            ' repeatedly. The same pattern guards the timer tick and the clsDataKonfig
            ' ValueChanged handlers.
            RemoveHandler Unloaded, AddressOf UserControl_Unloaded
            AddHandler Unloaded, AddressOf UserControl_Unloaded

            ' Removing the plot view's own single left-click binding leaves the left button to the
            ' overlay handlers, which implement range selection instead.
            Dim plotController As IPlotController = MainModel_PlotView.ActualController
            plotController.UnbindMouseDown(OxyMouseButton.Left, OxyModifierKeys.None, 1)

            ' Fallback values for empty bindings. ChartType then decides which axis type and which
            ' series type are built.
            If String.IsNullOrEmpty(ChartType) Then ChartType = "Line"
            If String.IsNullOrEmpty(FontColor) Then FontColor = "Black"

            Init_Axes()

            ' A value of "0" or an empty value means no periodic refresh. The two visibility
            ' toggles switch the indicator showing that refresh is running.
            If RefreshTimer <> "0" AndAlso RefreshTimer <> "" Then
                Init_DTimer()
                IsTimerSet = True
                IsTimerActive = True
                RefreshActive_Grid.Visibility = Visibility.Visible
                RefreshInactive_Grid.Visibility = Visibility.Collapsed
            End If

            ' Von and Bis are text settings resolved against the current time. The resulting dates
            ' are the range used for the first data requests.
            VonDate = ConvStringToDate(Von, SiMon_Classes.DiagramFromTo.From)
            BisDate = ConvStringToDate(Bis, SiMon_Classes.DiagramFromTo.[To])

            ' ActualPlotMargins is read before the new series have been rendered.
            ' SetZoombarLeftMargin repositions the bar again once data has arrived.
            If ZoomBarVis = Visibility.Visible Then
                Dim leftMargin = MyModel.ActualPlotMargins.Left
                Dim rightMargin = MyModel.ActualPlotMargins.Right
                ZoomBar_Grid.Margin = New Thickness(leftMargin, 0, rightMargin, 0)
            Else
                ZoomBar_Grid.Visibility = ZoomBarVis
            End If

            MyModel.PlotAreaBorderColor = ParseToOxyColor(AxisBorderColor)

            ' TargetSchemas and TargetColors are parallel "|"-separated lists. Missing colours are
            ' padded with "Black" so the loop below can index both lists with the same i, and
            ' extra colours are ignored. Example: "A|B|C" with "Red" becomes Red, Black, Black.
            Dim targetSchemaColl = TargetSchemas.Split("|").ToList
            Dim targetSchemaColorColl = TargetColors.Split("|").ToList
            If targetSchemaColorColl.Count < targetSchemaColl.Count Then
                FillMissingSeriesColors(targetSchemaColl.Count - targetSchemaColorColl.Count, targetSchemaColorColl)
            End If

            ' Only the exact text "1" switches the flag on; any other value leaves it False.
            If Not String.IsNullOrWhiteSpace(FillDataOnlyOnChange) Then
                If FillDataOnlyOnChange.Equals("1") Then
                    fillDataOnlyOnChangeBool = True
                End If
            End If

            ' Clears series, legend entries, wrappers and highlight shapes, and removes the shapes
            ' from their grids too, so a repeated load does not accumulate duplicates.
            MyModel.Series.Clear()
            LegendItems.Clear()
            ColumnSeriesList.Clear()
            EllipsesList.ForEach(Sub(x) HighlightEllipses_Grid.Children.Remove(x))
            EllipsesList.Clear()
            RectangleList.ForEach(Sub(x) HighlightRectangle_Grid.Children.Remove(x))
            RectangleList.Clear()

            'Colors is validated before used as parameter
            For i As Integer = 0 To targetSchemaColl.Count - 1
                ' A schema name missing from NewDKCacheDictionary is skipped, creating no series,
                ' ellipse or rectangle, so MyModel.Series can hold fewer entries than
                ' TargetSchemas. The highlight lists stay aligned with the series because they are
                ' filled inside the same init methods.
                Dim mySchemaName = targetSchemaColl(i)
                Dim mySeriesColorString = targetSchemaColorColl(i)
                Dim myDk As clsDataKonfig = Nothing
                If Not CacheInstance.NewDKCacheDictionary.TryGetValue(mySchemaName, myDk) Then
                    Continue For
                End If
                ' With live changes enabled, every found clsDataKonfig forwards ValueChanged to
                ' DKPropertyChangedHandler. The reset button is shown so the user can return to
                ' the full view after zooming.
                If ShowLiveChanges Then
                    RemoveHandler myDk.ValueChanged, AddressOf DKPropertyChangedHandler
                    AddHandler myDk.ValueChanged, AddressOf DKPropertyChangedHandler
                    AreLiveChangesActive = True
                    'Reset Button anzeigen
                    ResetZoom_Button.Visibility = Visibility.Visible
                End If
                ' A ChartType other than "Line" or "Bar" creates no series, although Init_Axes has
                ' already built the y axis.
                Select Case ChartType
                    Case "Line"
                        Init_LineSeries(myDk, mySeriesColorString)
                    Case "Bar"
                        Init_BarSeries(myDk, mySeriesColorString)
                End Select
            Next

            If ShowLegVis = Visibility.Visible Then
                Legend_Grid.Width = LegendWidth
            End If

            ' Each label gets about 120 pixels. At a plot width of 600 that gives 5 labels, which
            ' CalculateMajorStep then spreads over the categories.
            If (ChartType = "Bar") Then
                barChartLabelAmount = CInt(Math.Floor(MyModel.Width / 120))
                CalculateMajorStep()
            End If

            MyModel.InvalidatePlot(True)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

        ' Runs outside the Try, so the timer still starts after a logged initialisation failure.
        ' The interval check keeps a refresh setting that parsed to zero from starting the timer.
        If IsTimerSet AndAlso RefreshDTimer.Interval > TimeSpan.Zero Then RefreshDTimer.Start()

    End Sub

    ''' <summary>
    ''' Stops periodic requests and detaches the live-value handler from each cached clsDataKonfig
    ''' found through the series Tag, so the cached objects stop calling into this control.
    ''' </summary>
    Private Sub UserControl_Unloaded(sender As Object, e As RoutedEventArgs)
        Try
            RefreshDTimer.Stop()
            For Each serie In MyModel.Series
                Dim myDk As clsDataKonfig = Nothing
                If CacheInstance.NewDKCacheDictionary.TryGetValue(serie.Tag.ToString, myDk) Then
                    RemoveHandler myDk.ValueChanged, AddressOf DKPropertyChangedHandler
                End If
            Next
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deferred at Background priority so it runs after layout has set PlotArea. The zoom bar is
    ''' then inset to match the plot area: on the left by PlotArea.Left, on the right by the model
    ''' width minus PlotArea.Right.
    ''' </summary>
    Private Sub SetZoombarLeftMargin()
        Try
            If MyModel IsNot Nothing Then
                'BeginInvoke damit Control-initialisierung abgeschlossen
                MyDispatcher.BeginInvoke(New Action(Sub()
                                                        ZoomBar_Grid.Margin = New Thickness(MyModel.PlotArea.Left, 0, MyModel.Width - MyModel.PlotArea.Right, 0)
                                                    End Sub), DispatcherPriority.Background)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works on the backing field, so the MyModel getter must already have created the model. Line
    ''' charts get a DateTimeAxis and bar charts a CategoryAxis. The y axis is a LinearAxis with
    ''' zoom and pan disabled, so wheel, drag and scrollbar only move the x axis.
    ''' </summary>
    Private Sub Init_Axes()
        Try
            _MyModel.Axes.Clear()

            'X Axe
            If ChartType = "Line" Then
                Dim xAxis = New DateTimeAxis() With {.Position = AxisPosition.Bottom, .IsAxisVisible = ShowXAxisBool, .TextColor = ParseToOxyColor(FontColor)}
                _MyModel.Axes.Add(xAxis)
            ElseIf ChartType = "Bar" Then
                'Hack: Fügt einen Initialen Wert ein aktuell um Gridlines und Ticks anzuzeigen, da diese keiner Categories bedürfen
                Dim xAxis = New CategoryAxis() With {.Position = AxisPosition.Bottom, .IsAxisVisible = ShowXAxisBool, .IsTickCentered = True}
                xAxis.ItemsSource = New List(Of String) From {Date.Now.ToString(dateTimeFormat)}
                xAxis.TextColor = ParseToOxyColor(FontColor)
                ' AbsoluteMinimum 0 stops panning to the left of the first category index.
                xAxis.AbsoluteMinimum = 0
                _MyModel.Axes.Add(xAxis)
            End If

            'Y Axe
            Dim yAxis = New LinearAxis With {.Position = AxisPosition.Left, .IsZoomEnabled = False, .IsPanEnabled = False, .TextColor = ParseToOxyColor(FontColor), .IsAxisVisible = ShowYAxisBool}
            'Default Value
            Dim yAxisMin = 0.0
            Dim yAxisMax = 100.0
            ' A fixed range is used only when the minimum is below the maximum; otherwise 0 to 100
            ' applies. Example: StaticYAxis with Min 50 and Max 10 falls back to 0..100. Giving
            ' the absolute and visible limits the same values pins the axis.
            If StaticYAxis Then
                If StaticYAxis_Min < StaticYAxis_Max Then
                    yAxisMin = StaticYAxis_Min
                    yAxisMax = StaticYAxis_Max
                End If
                yAxis.AbsoluteMinimum = yAxisMin
                yAxis.AbsoluteMaximum = yAxisMax
                yAxis.Minimum = yAxisMin
                yAxis.Maximum = yAxisMax
            ElseIf StaticYAxis_MaxOnly OrElse StaticYAxis_MinOnly Then
                If StaticYAxis_MinOnly Then
                    yAxis.AbsoluteMinimum = StaticYAxis_Min
                    yAxis.Minimum = StaticYAxis_Min
                End If
                If StaticYAxis_MaxOnly Then
                    yAxis.AbsoluteMaximum = StaticYAxis_Max
                    yAxis.Maximum = StaticYAxis_Max
                End If
            End If
            _MyModel.Axes.Add(yAxis)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the line series, its legend entry and its hover ellipse, then sends the first data
    ''' request. The series stays empty until CallBackReturn delivers values.
    ''' </summary>
    Private Sub Init_LineSeries(myDk As clsDataKonfig, seriesColorString As String)
        Try
            Dim lineSerie As New LineSeries

            lineSerie.Title = myDk.bez
            ' Tracker interpolation is off so hover values come from actual samples, which matches
            ' the nearest-point highlight.
            lineSerie.CanTrackerInterpolatePoints = False
            lineSerie.Color = ParseToOxyColor(seriesColorString)
            lineSerie.StrokeThickness = LineThickness
            ' The Tag carries the clsDataKonfig sName. Callbacks, refreshes, export file names and
            ' live updates all find the series by comparing Tag.ToString with that name.
            lineSerie.Tag = myDk.sName
            MyModel.Series.Add(lineSerie)

            ' The entry starts with "-" as date text and 0 as value until the first hover fills in
            ' real values through UpdateLegend.
            If ShowLegVis = Visibility.Visible Then
                Dim legendItem As CustomLegendEntry
                Dim newLegendItem As New CustomLegendEntry
                newLegendItem.Series = lineSerie
                newLegendItem.SeriesType = CustomLegendEntry.ChartType.Line
                newLegendItem.CurrDate = Nothing
                newLegendItem.CurrDateDateString = "-"
                newLegendItem.CurrDateTimeString = "-"
                newLegendItem.CurrValue = 0
                newLegendItem.CurrValueUnit = myDk.Einheit
                newLegendItem.TextColorString = FontColor
                legendItem = newLegendItem

                LegendItems.Add(legendItem)
                RaisePropertyChanged("LegendItems")
            End If

            ' A 14x14 marker filled with the series colour at alpha 128, about half opaque. It
            ' stays collapsed until DrawHighlightEllipse places it over a data point.
            Dim myEllipse As Ellipse = New Ellipse
            myEllipse.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
            myEllipse.VerticalAlignment = System.Windows.VerticalAlignment.Top
            myEllipse.Height = 14
            myEllipse.Width = 14
            myEllipse.Stroke = Brushes.Black
            myEllipse.Fill = ParseToBrush(seriesColorString, 128)
            myEllipse.StrokeThickness = 1
            myEllipse.Visibility = Visibility.Collapsed
            myEllipse.Tag = myDk

            EllipsesList.Add(myEllipse)
            HighlightEllipses_Grid.Children.Add(myEllipse)

            RequestDiagramData(myDk.sName, VonDate, BisDate)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as Init_LineSeries, but for a column series. It also adds a ColumnSeriesWrapper,
    ''' which later holds the raw points and per-category items used to align categories and place
    ''' highlights.
    ''' </summary>
    Private Sub Init_BarSeries(myDK As clsDataKonfig, seriesColorString As String)
        Try
            Dim columnSerie As New ColumnSeries

            columnSerie.Title = myDK.bez
            columnSerie.FillColor = ParseToOxyColor(seriesColorString)
            columnSerie.Tag = myDK.sName
            MyModel.Series.Add(columnSerie)

            ' The wrapper keeps the clsDataKonfig reference, which the column routines match by
            ' sName against the series Tag.
            Dim wrapper As New ColumnSeriesWrapper With {.MyDK = myDK, .Series = columnSerie}
            ColumnSeriesList.Add(wrapper)

            If ShowLegVis = Visibility.Visible Then
                Dim legendItem As CustomLegendEntry
                Dim newLegendItem As New CustomLegendEntry
                newLegendItem.Series = columnSerie
                newLegendItem.SeriesType = CustomLegendEntry.ChartType.Bar
                newLegendItem.CurrDate = Nothing
                newLegendItem.CurrDateDateString = "-"
                newLegendItem.CurrDateTimeString = "-"
                newLegendItem.CurrValue = 0
                newLegendItem.CurrValueUnit = myDK.Einheit
                newLegendItem.TextColorString = FontColor
                legendItem = newLegendItem

                LegendItems.Add(legendItem)
                wrapper.LegendItem = legendItem
                RaisePropertyChanged("LegendItems")
            End If

            ' Spans the plot area vertically, using the PlotArea values at the moment of creation.
            ' Its width and horizontal position are set each time a column is highlighted.
            Dim catHighlightRect As New Rectangle
            catHighlightRect.Fill = ParseToBrush(seriesColorString, 128)
            catHighlightRect.Tag = myDK
            catHighlightRect.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
            catHighlightRect.VerticalAlignment = System.Windows.VerticalAlignment.Top
            catHighlightRect.Margin = New Thickness(0, MyModel.PlotArea.Top, 0, 0)
            catHighlightRect.Height = MyModel.PlotArea.Height
            catHighlightRect.Visibility = Visibility.Collapsed

            RectangleList.Add(catHighlightRect)
            HighlightRectangle_Grid.Children.Add(catHighlightRect)
            RequestDiagramData(myDK.sName, VonDate, BisDate)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The interval is in seconds. A parse failure yields a zero interval, which keeps
    ''' UserControl_Loaded from starting the timer.
    ''' </summary>
    Private Sub Init_DTimer()

        If RefreshTimer <> "0" AndAlso RefreshTimer <> "" Then
            Try
                Dim interval As TimeSpan = GetTimeSpanFromString(RefreshTimer)
                RemoveHandler RefreshDTimer.Tick, AddressOf RefreshDTimer_Tick
                AddHandler RefreshDTimer.Tick, AddressOf RefreshDTimer_Tick
                RefreshDTimer.Interval = interval
            Catch ex As Exception
                Logging.LogError(ex)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Von and Bis are resolved again against the current time on every tick, so a relative range
    ''' moves forward with the clock. VonDate and BisDate are left unchanged.
    ''' </summary>
    Private Sub RefreshDTimer_Tick(sender As Object, e As EventArgs)

        Try
            If Not IsTimerActive Then Exit Sub

            Dim currentVonDate = ConvStringToDate(Von, SiMon_Classes.DiagramFromTo.From)
            Dim currentBisDate = ConvStringToDate(Bis, SiMon_Classes.DiagramFromTo.[To])

            ' Only LineSeries and ColumnSeries are refreshed. Each gets a fresh request, and
            ' UpdateDiagramValues replaces the series data when the answer arrives.
            For Each Serie In MyModel.Series
                If Serie.GetType() Is GetType(LineSeries) Then
                    Dim myLineSerie As LineSeries = CType(Serie, LineSeries)
                    RequestDiagramData(myLineSerie.Tag.ToString, currentVonDate, currentBisDate)
                ElseIf Serie.GetType() Is GetType(ColumnSeries) Then
                    Dim myColumnSerie As ColumnSeries = CType(Serie, ColumnSeries)
                    RequestDiagramData(myColumnSerie.Tag.ToString, currentVonDate, currentBisDate)
                End If
            Next

        Catch ex As Exception
            Logging.LogError(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Parses a number of seconds using the current culture, so a fraction must use that culture's
    ''' decimal separator. Example: "5" gives 5 seconds. Unparsable text is logged and yields a zero
    ''' TimeSpan.
    ''' </summary>
    Private Function GetTimeSpanFromString(timeString As String) As TimeSpan

        Try
            Dim result As Double = Double.Parse(timeString)
            Return TimeSpan.FromSeconds(result)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return New TimeSpan

    End Function

    ''' <summary>
    ''' Appends "Black" amount times to the caller's list, changing that list in place.
    ''' </summary>
    Private Sub FillMissingSeriesColors(amount As Integer, ByRef seriesColors As List(Of String))
        Try
            If seriesColors Is Nothing Then Exit Sub
            For i As Integer = 0 To amount - 1
                seriesColors.Add("Black")
            Next
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a live value from a clsDataKonfig to its series' point queue and keeps the queue
    ''' sorted by time. When the value is newer than the current axis end, the end is extended. The
    ''' plot is redrawn only when the user has not zoomed.
    ''' </summary>
    Private Sub DKPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        Try
            ' The handler stays attached while the control is loaded. This flag alone switches
            ' it off (Reload with picked dates) and on again (ResetAll).
            If Not AreLiveChangesActive Then Exit Sub

            If sender.GetType = GetType(clsDataKonfig) Then
                Dim changedDK = CType(sender, clsDataKonfig)
                Dim myQ = GetSeriesItemSource(changedDK.sName)
                If myQ IsNot Nothing Then
                    ' On an empty queue the default point is used, so the value is still
                    ' added.
                    Dim lastDateInQ = myQ.LastOrDefault
                    ' The new point uses the axis double of lastvalueupdate as X and
                    ' lastvaluenumeric as Y.
                    Dim newDouble As Double = changedDK.lastvaluenumeric
                    Dim newDateAxisDoubleValue As Double = DateTimeAxis.ToDouble(changedDK.lastvalueupdate)
                    Dim newDataPoint As New DataPoint(newDateAxisDoubleValue, newDouble)
                    myQ.Enqueue(newDataPoint)
                    'Die Einreihung ermöglicht hinzufügen von Werten vor dem Zeitpunkt der früherste Zeit in der Queue,
                    'das dazu führt, dass die Werte nicht mehr geordnet sind und Probleme machen
                    If lastDateInQ.X > newDataPoint.X Then
                        ' The sorted copy replaces the old queue, so the series ItemsSource is
                        ' pointed at the new object; the chart no longer reads the old one.
                        myQ = New ConcurrentQueue(Of DataPoint)(myQ.OrderBy(Function(item) item.X))
                        CType(MyModel.Series.FirstOrDefault(Function(s) s.Tag.ToString.Equals(changedDK.sName)), LineSeries).ItemsSource = myQ
                    End If
                    Dim myXAxis = MyModel.Axes.FirstOrDefault(Function(ax) ax.Position = AxisPosition.Bottom)
                    ' IsAxisZoomed is read before AbsoluteMaximum is raised; after the raise, the
                    ' old visible end would count as zoomed.
                    Dim axisIsZoomed = IsAxisZoomed(myXAxis)

                    ' Example: the axis ends at t and a value arrives at t+10 s. BisDate moves to
                    ' the new time, the absolute end follows, and an unzoomed view is reset to
                    ' VonDate..t+10 s. A zoomed view keeps its window and can scroll to the new
                    ' end.
                    If myXAxis.AbsoluteMaximum < newDateAxisDoubleValue Then
                        BisDate = changedDK.lastvalueupdate
                        myXAxis.AbsoluteMaximum = newDateAxisDoubleValue
                        If Not axisIsZoomed Then myXAxis.Zoom(DateTimeAxis.ToDouble(VonDate), newDateAxisDoubleValue)
                    End If
                    ' While the axis is zoomed, no redraw is requested here, so the new point
                    ' appears with the next redraw triggered elsewhere.
                    If Not axisIsZoomed Then MyModel.InvalidatePlot(True)
                End If
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the ItemsSource of the series whose Tag equals the name, cast to ConcurrentQueue(Of
    ''' DataPoint); line series hold such queues after UpdateDiagramValues. An unknown name or
    ''' another ItemsSource type raises an exception inside the Try, which is logged, and Nothing is
    ''' returned.
    ''' </summary>
    Private Function GetSeriesItemSource(seriesDK As String) As ConcurrentQueue(Of DataPoint)

        Try
            ' Find the series with the specified info
            Dim serie As OxyPlot.Series.Series = MyModel.Series.FirstOrDefault(Function(s) s.Tag.ToString.Equals(seriesDK))

            ' Check the series type and retrieve the ItemsSource
            If serie.GetType() Is GetType(LineSeries) Then
                Dim mySerie As LineSeries = CType(serie, LineSeries)
                ' Retrieve the ItemsSource for LineSeries
                Return CType(mySerie.ItemsSource, ConcurrentQueue(Of DataPoint))
            End If
            If serie.GetType() Is GetType(ColumnSeries) Then
                Dim mySerie As ColumnSeries = CType(serie, ColumnSeries)
                ' Retrieve the ItemsSource for ColumnSeries
                Return CType(mySerie.ItemsSource, ConcurrentQueue(Of DataPoint))
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Zoomed means the visible range is narrower than the absolute limits at either end. Example:
    ''' absolute 0..100 with visible 0..80 is zoomed; visible 0..100 is not.
    ''' </summary>
    Private Function IsAxisZoomed(targetAxis As Axis) As Boolean
        Try
            If targetAxis.AbsoluteMinimum < targetAxis.ActualMinimum Then Return True
            If targetAxis.AbsoluteMaximum > targetAxis.ActualMaximum Then Return True
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return False
    End Function


    Private Sub ResetZoom_Clicked(sender As Object, e As RoutedEventArgs)

        Try
            ResetZoom()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns to the configured range. Von and Bis are resolved against now before Reload, because
    ''' Reload requests exactly VonDate..BisDate. Live values and, if configured, the refresh timer
    ''' are then switched back on, undoing btReloadWithNewDates_Click.
    ''' </summary>
    Private Sub ResetAll_Clicked(sender As Object, e As RoutedEventArgs)

        Try

            VonDate = ConvStringToDate(Von, SiMon_Classes.DiagramFromTo.From)
            BisDate = ConvStringToDate(Bis, SiMon_Classes.DiagramFromTo.[To])

            'Lädt die Daten neu
            Reload()
            AreLiveChangesActive = True

            If IsTimerSet Then
                IsTimerActive = True
                RefreshActive_Grid.Visibility = Visibility.Visible
                RefreshInactive_Grid.Visibility = Visibility.Collapsed
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Axis.Reset drops the user's zoom and pan on the x axis, and the scrollbar is then recomputed
    ''' from the restored range.
    ''' </summary>
    Private Sub ResetZoom()
        Try
            Dim xAxis = MyModel.Axes.FirstOrDefault(Function(ax) ax.Position = AxisPosition.Bottom)
            xAxis.Reset()
            MyModel.InvalidatePlot(True)
            CalculateAndUpdateScrollbarValues()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one CSV file per series into the chosen folder, named after the series sName. A
    ''' series without data is skipped, but an empty name ends the export, so later series are not
    ''' written.
    ''' </summary>
    Private Sub SaveData_Button_Clicked(sender As Object, e As RoutedEventArgs)
        Try
            Dim folderDialog As New System.Windows.Forms.FolderBrowserDialog With {
                .Description = SiMon_Languages.Resources.choose_folder_to_save_data
            }
            Dim folderDialogResult = folderDialog.ShowDialog()
            If folderDialogResult <> System.Windows.Forms.DialogResult.OK Then Exit Sub
            Dim folderpath = folderDialog.SelectedPath
            If String.IsNullOrWhiteSpace(folderpath) Then Exit Sub
            If ChartType.Equals("Line", StringComparison.InvariantCultureIgnoreCase) Then
                Dim seriesColl = MyModel.Series
                For Each serie In seriesColl
                    If TypeOf serie Is LineSeries Then
                        Dim myLineSeries = CType(serie, LineSeries)
                        ' Line series export their point queue as set by UpdateDiagramValues,
                        ' including any step and end points added by PrepareDiagramValues.
                        Dim dateValuecoll = CType(myLineSeries.ItemsSource, IEnumerable(Of DataPoint))
                        Dim csvString = CreateDataString(dateValuecoll)
                        If String.IsNullOrWhiteSpace(csvString) Then
                            Logging.LogInfo(SiMon_Languages.Resources.couldn_t_export_data_string_empty)
                            Continue For
                        End If
                        Dim filename = serie.Tag.ToString()
                        If String.IsNullOrWhiteSpace(filename) Then
                            Logging.LogInfo(SiMon_Languages.Resources.file_name_was_empty)
                            Exit Sub
                        End If
                        Dim completeFilepath = IO.Path.Combine(folderpath, filename & ".csv")
                        SaveData(completeFilepath, csvString)
                    End If
                Next
            ElseIf ChartType.Equals("Bar", StringComparison.InvariantCultureIgnoreCase) Then
                ' Bar series export the wrapper's raw points, which include the NaN placeholders
                ' that PrepareColumnSeries inserted for gaps.
                For Each entry In ColumnSeriesList
                    Dim dateValuecoll = entry.ValueColl
                    Dim csvString As String = CreateDataString(dateValuecoll)
                    If String.IsNullOrWhiteSpace(csvString) Then
                        Logging.LogInfo(SiMon_Languages.Resources.couldn_t_export_data_string_empty)
                        Continue For
                    End If
                    Dim filename = entry.MyDK.sName
                    If String.IsNullOrWhiteSpace(filename) Then
                        Logging.LogInfo(SiMon_Languages.Resources.file_name_was_empty)
                        Exit Sub
                    End If
                    Dim completeFilepath = IO.Path.Combine(folderpath, filename & ".csv")
                    SaveData(completeFilepath, csvString)
                Next
            Else
                ' Other chart types export nothing, even after a folder was chosen.
                Exit Sub
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one "date;value" line per point. X is converted back to a DateTime, and both parts
    ''' use their default ToString, so the text follows the current culture. On failure the result
    ''' is "", which the caller treats as no data.
    ''' </summary>
    Private Function CreateDataString(dataColl As IEnumerable(Of DataPoint)) As String
        Dim result As String = ""
        Try
            Dim myStringBuilder As New StringBuilder
            For Each dateValue As DataPoint In dataColl
                Dim myDate = DateTimeAxis.ToDateTime(dateValue.X).ToString
                Dim myValue = dateValue.Y
                Dim dateValueString = $"{myDate};{myValue}"
                myStringBuilder.Append(dateValueString)
                myStringBuilder.AppendLine()
            Next
            result = myStringBuilder.ToString
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Overwrites an existing file of the same name; write errors are only logged.
    ''' </summary>
    Private Sub SaveData(location As String, dataString As String)
        Try
            IO.File.WriteAllText(location, dataString)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads with the dates the user picked (VonDate and BisDate, set by the picker handlers) and
    ''' freezes the view: live appends and timer refreshes stay off until ResetAll.
    ''' </summary>
    Private Sub btReloadWithNewDates_Click(sender As Object, e As RoutedEventArgs)

        Try

            'Lädt die Daten neu
            Reload()
            AreLiveChangesActive = False

            If IsTimerSet Then
                IsTimerActive = False
                RefreshActive_Grid.Visibility = Visibility.Collapsed
                RefreshInactive_Grid.Visibility = Visibility.Visible
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' DateValueChanged(False) first ensures the pickers hold a from-before-to pair. Requests are
    ''' then sent for VonDate..BisDate, and the x-axis limits are set to that range before the
    ''' answers arrive.
    ''' </summary>
    Private Sub Reload()

        Try
            DateValueChanged(False)

            For Each Serie In MyModel.Series

                If Serie.GetType() Is GetType(LineSeries) Then
                    Dim myLineSerie = TryCast(Serie, LineSeries)
                    RequestDiagramData(myLineSerie.Tag.ToString(), VonDate, BisDate)
                ElseIf Serie.GetType() Is GetType(ColumnSeries) Then
                    Dim myColumnSerie = TryCast(Serie, ColumnSeries)
                    RequestDiagramData(myColumnSerie.Tag.ToString(), VonDate, BisDate)
                End If

            Next

            SetAbsoluteMinAndMax(DateTimeAxis.ToDouble(VonDate), DateTimeAxis.ToDouble(BisDate))

        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the absolute limits of a DateTimeAxis. An empty range, meaning equal ends including
    ''' both zero, is widened to the full Date range. A CategoryAxis is left alone.
    ''' </summary>
    Private Sub SetAbsoluteMinAndMax(newMin As Double, newMax As Double)
        Try
            If newMin = 0 AndAlso newMax = 0 OrElse newMin = newMax Then
                newMin = DateTimeAxis.ToDouble(Date.MinValue)
                newMax = DateTimeAxis.ToDouble(Date.MaxValue)
            End If
            If MyModel IsNot Nothing AndAlso MyModel.Axes IsNot Nothing AndAlso MyModel.Axes.Count <> 0 Then
                Dim xAxis As Axis = MyModel.Axes.Where(Function(ax) ax.Position = AxisPosition.Bottom).FirstOrDefault()
                'Nur die DateTime-Achse anpassen, die Category-Achse wird nicht mit Datumswerten begrenzt
                If xAxis Is Nothing OrElse TypeOf xAxis IsNot DateTimeAxis Then Exit Sub
                'BeginInvoke damit Control-initialisierung abgeschlossen
                MyDispatcher.BeginInvoke(New Action(Sub()
                                                        ' The zoom state is read before the limits change.
                                                        ' An unzoomed axis is then zoomed to the new range
                                                        ' as its default view, while a zoomed one keeps the
                                                        ' user's window.
                                                        Dim wasZoomed = IsAxisZoomed(xAxis)
                                                        xAxis.AbsoluteMaximum = newMax
                                                        xAxis.AbsoluteMinimum = newMin
                                                        If Not wasZoomed Then
                                                            'Default View
                                                            xAxis.Zoom(newMin, newMax)
                                                            MyModel.InvalidatePlot(True)
                                                        End If
                                                    End Sub), DispatcherPriority.Background)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#Region "Mouse Controll"

    ''' <summary>
    ''' Overlay interaction state. A selection runs from left-button down to up and panning from
    ''' right-button down to up; leaving the overlay ends both.
    ''' </summary>
    Private currentlyPanning As Boolean
    Private panningStartPoint As Point
    Private currentlySelecting As Boolean
    Private selectionStartPoint, selectionEndPoint As Point

    Private Sub MouseCatcher_MouseMove(sender As Object, e As MouseEventArgs)
        HandleMouseMove(e)
    End Sub

    Private Sub MouseCatcher_MouseWheel(sender As Object, e As MouseWheelEventArgs)
        HandleMouseWheel(e)
    End Sub

    ''' <summary>
    ''' A second click within the system double-click time arrives with ClickCount above 1 and
    ''' resets the zoom instead of starting a selection.
    ''' </summary>
    Private Sub MouseCatcher_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then
            If e.ClickCount > 1 Then
                HandleMouseLeftDouble()
            Else
                HandleMouseLeftDown(e)
            End If
        ElseIf e.ChangedButton = MouseButton.Right Then
            HandleMouseRightDown(e)
        End If
    End Sub

    Private Sub MouseCatcher_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then
            HandleMouseLeftUp(e)
        ElseIf e.ChangedButton = MouseButton.Right Then
            HandleMouseRightUp(e)
        End If
    End Sub

    Private Sub MouseCatcher_MouseLeave(sender As Object, e As MouseEventArgs)
        HandleMouseLeave()
    End Sub

    ''' <summary>
    ''' Starts a zero-width selection band at the pointer. HandleMouseMove widens it and
    ''' HandleMouseLeftUp turns it into a zoom. All overlay positions are taken relative to
    ''' PlotGrid.
    ''' </summary>
    Private Sub HandleMouseLeftDown(e As MouseButtonEventArgs)
        Try
            Dim pos = e.GetPosition(PlotGrid)
            selectionStartPoint = pos
            selectionEndPoint = pos
            Selection_Grid.Margin = New Thickness(pos.X, 0, 0, 0)
            Selection_Grid.Background = ParseToBrush("LimeGreen", 128)
            Selection_Grid.Visibility = Visibility.Visible
            currentlySelecting = True
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hover highlights are hidden while panning because their screen positions would go stale as
    ''' the axis moves.
    ''' </summary>
    Private Sub HandleMouseRightDown(e As MouseButtonEventArgs)
        Try
            currentlyPanning = True
            panningStartPoint = e.GetPosition(PlotGrid)
            RemoveHighlights()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles each move in exactly one of three modes, checked in this order: widening the
    ''' selection, panning, or hover highlighting.
    ''' </summary>
    Private Sub HandleMouseMove(e As MouseEventArgs)
        Try
            Dim pos = e.GetPosition(PlotGrid)
            Dim position = New ScreenPoint(pos.X, pos.Y)

            ' Handle selection
            If currentlySelecting Then
                'nach rechts
                If pos.X > selectionStartPoint.X Then
                    ' Dragging right grows the width from the fixed start. Dragging left moves the
                    ' band's left edge to the pointer and measures back to the start. Example:
                    ' start at 200 and pointer at 150 give margin 150 and width 50.
                    Dim myWidth As Double = pos.X - selectionStartPoint.X
                    Selection_Grid.Width = myWidth
                ElseIf pos.X < selectionStartPoint.X Then
                    Selection_Grid.Margin = New Thickness(pos.X, 0, 0, 0)
                    Selection_Grid.Width = selectionStartPoint.X - pos.X
                End If
                selectionEndPoint = pos
                Exit Sub
                ' Handle panning
            ElseIf currentlyPanning Then
                Dim myXAxis = GetCurrentXAxis()
                If myXAxis Is Nothing Then Exit Sub
                ' The pixel delta since the last move goes to Axis.Pan, and the start point then
                ' moves to the pointer, so each move pans only by its own increment. Example: a
                ' pointer moving from 100 to 130 pans by 30 pixels.
                Dim delta = pos.X - panningStartPoint.X
                myXAxis.Pan(delta)
                MyModel.InvalidatePlot(False)
                panningStartPoint = pos
                CalculateAndUpdateScrollbarValues()
                Exit Sub
                ' Handle markers
            Else
                ' The dashed vertical line follows the pointer even where no series point is
                ' highlighted.
                SetHighlights(position)
                Highlight_Dash.Margin = New Thickness(pos.X, 0, 0, 0)
                Highlight_Dash.Visibility = Visibility.Visible
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Converts both band ends from screen to x-axis values and zooms to them in ascending order. A
    ''' band with no width is a plain click and only cancels the selection. The argument is never
    ''' read, so HandleMouseLeave can pass Nothing.
    ''' </summary>
    Private Sub HandleMouseLeftUp(e As MouseButtonEventArgs)
        Try
            If currentlySelecting Then
                Dim myXAxis = GetCurrentXAxis()
                ' The conversion uses the first series' axes; with no series both values are 0,
                ' which takes the plain-click branch.
                Dim selectionStartXvalue As Double = PointToPlotModelXValue(selectionStartPoint)
                Dim SelectionEndXValue As Double = PointToPlotModelXValue(selectionEndPoint)
                If selectionStartXvalue < SelectionEndXValue Then
                    'Nach rechts
                    myXAxis.Zoom(selectionStartXvalue, SelectionEndXValue)
                    ' For bar charts, CalculateMajorStep adapts the label spacing to the new
                    ' visible span; for a DateTimeAxis it returns immediately.
                    CalculateMajorStep()
                ElseIf selectionStartXvalue > SelectionEndXValue Then
                    'Nach links
                    myXAxis.Zoom(SelectionEndXValue, selectionStartXvalue)
                    CalculateMajorStep()
                Else
                    Selection_Grid.Visibility = Visibility.Collapsed
                    currentlySelecting = False
                    Exit Sub
                End If

                MyModel.InvalidatePlot(False)
                CalculateAndUpdateScrollbarValues()
                Selection_Grid.Width = 0
                Selection_Grid.Visibility = Visibility.Collapsed
                currentlySelecting = False
                RemoveHighlights()
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' HandleMouseLeave first clears any selection and highlights started by the first click of the
    ''' double click.
    ''' </summary>
    Private Sub HandleMouseLeftDouble()
        Try
            HandleMouseLeave()
            ResetZoom()
            CalculateMajorStep()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a screen point to an x value through the first series' InverseTransform, which uses
    ''' that series' axes. With no series it returns 0.
    ''' </summary>
    Private Function PointToPlotModelXValue(p As Point) As Double
        Try
            Dim firstSeries = MyModel.Series.FirstOrDefault
            If firstSeries IsNot Nothing Then
                Dim dp As DataPoint
                If firstSeries.GetType() Is GetType(LineSeries) Then
                    Dim lineSerie As LineSeries = CType(firstSeries, LineSeries)
                    dp = lineSerie.InverseTransform(New ScreenPoint(p.X, p.Y))
                ElseIf firstSeries.GetType() Is GetType(ColumnSeries) Then
                    Dim columnSerie As ColumnSeries = CType(firstSeries, ColumnSeries)
                    dp = columnSerie.InverseTransform(New ScreenPoint(p.X, p.Y))
                End If
                Return dp.X
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return 0
    End Function


    Private Sub HandleMouseRightUp(e As MouseButtonEventArgs)
        Try
            If currentlyPanning Then
                currentlyPanning = False
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Leaving the overlay during a selection still applies the zoom through HandleMouseLeftUp
    ''' before all interaction state is cleared.
    ''' </summary>
    Private Sub HandleMouseLeave()
        Try
            If currentlySelecting Then
                HandleMouseLeftUp(Nothing)
            End If
            currentlyPanning = False
            currentlySelecting = False
            Selection_Grid.Visibility = Visibility.Collapsed
            RemoveHighlights()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' The wheel event is raised again on the plot view so OxyPlot performs its own zoom, which
    ''' affects only the x axis because y-axis zoom is disabled. The scrollbar and, for bar charts,
    ''' the label step are then recomputed.
    ''' </summary>
    Private Sub HandleMouseWheel(e As MouseWheelEventArgs)
        Try
            RemoveHighlights()
            MainModel_PlotView.RaiseEvent(e)
            CalculateAndUpdateScrollbarValues()
            If ChartType = "Bar" Then CalculateMajorStep()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the scrollbar in step with the x axis after any zoom, pan or reset.
    ''' </summary>
    Private Sub CalculateAndUpdateScrollbarValues()
        Try
            Dim xAxis = GetCurrentXAxis()
            If xAxis Is Nothing Then Exit Sub
            Dim zoomfactor = CalculateZoomFactor(xAxis)
            Dim position = CalculatePosition(xAxis)
            UpdateScrollBar(zoomfactor, position)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the visible share of the absolute range. Example: absolute 0..100 with visible
    ''' 20..40 gives 0.2, and a fully zoomed-out axis gives 1. Errors are logged and rethrown to the
    ''' caller.
    ''' </summary>
    Private Function CalculateZoomFactor(myAxis As Axis) As Double
        Try
            Dim absolutenDelta As Double = myAxis.AbsoluteMaximum - myAxis.AbsoluteMinimum
            Dim currentDelta = myAxis.ActualMaximum - myAxis.ActualMinimum
            Dim zoomfactor As Double = currentDelta / absolutenDelta
            Return zoomfactor
        Catch ex As Exception
            Logging.LogError(ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the position of the visible window within the distance it can travel across the
    ''' absolute range: 0 at the left end, 1 at the right end.
    ''' </summary>
    Private Function CalculatePosition(myAxis As Axis) As Double
        Try
            'Position (0...1) Basierend auf der aktuell angezeigten Anzahl an Datenpunkten
            Dim absoluteDelta As Double = myAxis.AbsoluteMaximum - myAxis.AbsoluteMinimum
            Dim tol = 0.0
            Dim position As Double
            If (Math.Abs(myAxis.ActualMinimum - myAxis.AbsoluteMinimum) < tol) Then
                position = 0 ' Full left extent
            ElseIf Math.Abs(myAxis.ActualMaximum - myAxis.AbsoluteMaximum) < tol Then
                position = 1 ' Full right extent
            Else
                ' Example: absolute 0..100 with visible 20..40 gives relLeft 0.2 and relRight 0.6.
                ' zoomFactor is then 0.2 and position is 0.2 / 0.8 = 0.25, so the window has moved
                ' a quarter of its free travel.
                Dim relLeft As Double = (myAxis.ActualMinimum - myAxis.AbsoluteMinimum) / absoluteDelta
                Dim relRight As Double = (myAxis.AbsoluteMaximum - myAxis.ActualMaximum) / absoluteDelta

                Dim zoomFactor As Double = 1 - relRight - relLeft

                position = relLeft / (1 - zoomFactor)
                Return position
            End If
            Return position
        Catch ex As Exception
            Logging.LogError(ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The thumb length follows ViewportSize relative to the scrollbar range. With a range of 0 to
    ''' 1, a ViewportSize of z / (1 - z) makes the thumb cover share z of the track. Example: z =
    ''' 0.2 gives 0.25, and 0.25 / (1 + 0.25) = 0.2. At z of 1 or more, the maximum value makes the
    ''' thumb fill the whole track.
    ''' </summary>
    Private Sub UpdateScrollBar(zoomFactor As Double, position As Double)
        Try
            'view size range from 0 (no zoom) to 1 (full zoom)
            If zoomFactor < 0 Then
                OxyPlot_ScrollBar.ViewportSize = 0
            ElseIf zoomFactor < 1 Then
                OxyPlot_ScrollBar.ViewportSize = zoomFactor / (1 - zoomFactor)
                OxyPlot_ScrollBar.Value = position
            Else
                OxyPlot_ScrollBar.ViewportSize = Double.MaxValue
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Inverse of CalculatePosition: the requested position p chooses where the fixed-width window
    ''' starts within its free travel. Example: absolute 0..100, zoom 0.2 and p = 0.25 give an
    ''' omitted space of 100 × 0.25 × 0.8 = 20 and a visible width of 20, so the axis shows 20..40.
    ''' </summary>
    Private Sub OxyPlot_ScrollBar_Scroll(sender As Object, e As System.Windows.Controls.Primitives.ScrollEventArgs)
        Try
            Dim myXAxis = GetCurrentXAxis()
            If myXAxis Is Nothing Then Exit Sub
            Dim requestedPosition = e.NewValue
            Dim zoomfactor = CalculateZoomFactor(myXAxis)
            Dim absolute_delta As Double = myXAxis.AbsoluteMaximum - myXAxis.AbsoluteMinimum
            Dim omittedSpacePart As Double = requestedPosition - requestedPosition * zoomfactor
            Dim omittedSpace As Double = absolute_delta * omittedSpacePart
            Dim positionOffset = omittedSpace + myXAxis.AbsoluteMinimum
            Dim visibleSpace = absolute_delta * zoomfactor
            'Method to zoom between axis values, Zoom( min, max)
            myXAxis.Zoom(positionOffset, positionOffset + visibleSpace)
            MyModel.InvalidatePlot(False)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


#End Region

#Region "Highlights"

    ''' <summary>
    ''' For each non-empty series, finds the point nearest to the pointer's x value. If that point
    ''' is in the visible range, it places the series' marker and updates its legend entry. Line
    ''' series are searched by timestamp, column series by category index.
    ''' </summary>
    Private Sub SetHighlights(pos As ScreenPoint)
        Try
            If MyModel.Series Is Nothing Then Exit Sub
            If MyModel.Series.Count = 0 Then Exit Sub

            ' Iteriere über die angezeigten Serien
            For seriesIndex As Integer = 0 To MyModel.Series.Count - 1

                Dim seriesPoint = MyModel.Series(seriesIndex)
                If IsSeriesNullOrEmpty(seriesPoint) Then Continue For

                ' The pointer is converted with the current x and y axes; on a CategoryAxis the
                ' resulting x value is a fractional category index.
                Dim dp = InverseTransform(pos)

                ' Check the series type and retrieve the ItemsSource
                If seriesPoint.GetType() Is GetType(LineSeries) Then
                    ' Get the nearest Point and draw the highlight
                    Dim nearest = GetNearestLineSeriesPointFromX(CType(seriesPoint, LineSeries), dp.X)
                    If Not nearest.HasValue Then Continue For
                    If Not IsDataPointVisible(nearest.Value) Then Continue For
                    ' seriesIndex selects the ellipse because EllipsesList was filled in series
                    ' order.
                    DrawHighlightEllipse(seriesPoint, nearest, seriesIndex)
                    ' Update the legend / tooltip
                    UpdateLegend(seriesPoint, nearest)
                ElseIf seriesPoint.GetType() Is GetType(ColumnSeries) Then
                    Dim myColumnSerie As ColumnSeries = CType(seriesPoint, ColumnSeries)

                    ' After UpdateColumnChartValues, the ItemsSource is a List(Of ColumnItem) with
                    ' one item per category, so an item's position equals its category index.
                    Dim columnItems = CType(myColumnSerie.ItemsSource, List(Of ColumnItem))
                    If columnItems Is Nothing OrElse Not columnItems.Any Then Continue For
                    Dim catIndex = GetNearestColumnItemIndexFromX(columnItems, dp.X)
                    If Not catIndex.HasValue Then Continue For
                    Dim myCatIndex = catIndex.Value
                    Dim myValue = columnItems(myCatIndex).Value
                    ' The column's data point uses the category index as X, the same coordinate
                    ' the CategoryAxis uses to place columns.
                    Dim catDataPoint As DataPoint? = New DataPoint(myCatIndex, myValue)

                    If IsDataPointVisible(catDataPoint.Value) Then
                        DrawHighlightRectangle(seriesPoint, myCatIndex)
                        ' Update the legend / tooltip
                        UpdateLegend(seriesPoint, catDataPoint)
                    End If

                End If
            Next

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' On a CategoryAxis only whole indexes inside the visible span count; example: visible
    ''' -0.5..4.5 accepts 0 through 4. On a DateTimeAxis the visible bounds are inclusive. Other
    ''' axis types and errors give False.
    ''' </summary>
    Private Function IsDataPointVisible(dp As DataPoint) As Boolean
        Try
            Dim myXAxis = GetCurrentXAxis()
            If myXAxis.GetType() Is GetType(CategoryAxis) Then
                Dim catAxis = CType(myXAxis, CategoryAxis)
                If Math.Ceiling(catAxis.ActualMinimum) <= dp.X AndAlso dp.X <= Math.Floor(catAxis.ActualMaximum) Then Return True
                Return False
            ElseIf myXAxis.GetType() Is GetType(DateTimeAxis) Then
                Dim dtAxis = CType(myXAxis, DateTimeAxis)
                If dtAxis.ActualMinimum <= dp.X AndAlso dp.X <= dtAxis.ActualMaximum Then Return True
                Return False
            End If
        Catch ex As System.Exception
            Logging.LogError(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Computes the horizontal offset from the category centre to the centre of the column in the
    ''' given slot: -(width × count) / 2 + slot × width + width / 2. Example: width 10 with 3
    ''' columns gives -10, 0 and +10 for slots 0, 1 and 2.
    ''' </summary>
    Private Function CalculateHighlightOffset(singleColumnWidth As Double, seriesCount As Integer, seriesIndex As Integer) As Double
        Dim offset As Double = 0
        Try
            'Zu verschiebende columns nach der Kategorie 0 der gehighlightet wird
            Dim allColumnWitdth As Double = singleColumnWidth * seriesCount
            offset = offset - allColumnWitdth / 2
            For index As Integer = 0 To seriesIndex - 1
                offset += singleColumnWidth
            Next
            offset += (singleColumnWidth / 2)
        Catch ex As System.Exception
            Logging.LogError(ex)
        End Try
        Return offset
    End Function

    Private Sub DrawHighlightEllipse(plotSeries As OxyPlot.Series.Series, highlightPoint As DataPoint?, seriesIndex As Integer)
        Try

            Dim transformedPoint As ScreenPoint? = TransformDataPointToScreenPoint(plotSeries, highlightPoint.Value)
            If Not transformedPoint.HasValue Then Exit Sub

            Dim myScreenPoint = transformedPoint.Value
            ' Ellipse nur innerhalb der sichtbaren Plot Area anzeigen
            If Not MyModel.PlotArea.Contains(myScreenPoint) Then Exit Sub

            Dim myEllipse = EllipsesList(seriesIndex)
            myEllipse.Margin = New Thickness(myScreenPoint.X - (myEllipse.Width / 2), myScreenPoint.Y - (myEllipse.Height / 2), 0, 0)
            myEllipse.Visibility = Visibility.Visible
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Places the series' highlight rectangle over its column in the given category. The category
    ''' centre comes from transforming (catIndex, value), and it is then shifted by the column's
    ''' slot among the columns in that category.
    ''' </summary>
    Private Sub DrawHighlightRectangle(plotSeries As OxyPlot.Series.Series, catIndex As Integer)
        Try
            Dim columnSerie As ColumnSeries = CType(plotSeries, ColumnSeries)
            Dim columnItems = CType(columnSerie.ItemsSource, List(Of ColumnItem))
            If columnItems Is Nothing OrElse Not columnItems.Any Then Exit Sub
            Dim myValue = columnItems(catIndex).Value
            Dim myDataPoint As New DataPoint(catIndex, myValue)

            Dim transformedPoint = TransformDataPointToScreenPoint(plotSeries, myDataPoint)
            If Not transformedPoint.HasValue Then Exit Sub
            Dim myScreenPoint = transformedPoint.Value
            Dim hightlightSeriesIndex = MyModel.Series.IndexOf(plotSeries)
            ' The slot index leaves out earlier series that have no value in this category.
            Dim highlightCatIndex As Integer = CalculateHighlightSeriesIndex(hightlightSeriesIndex, catIndex)
            Dim seriesCount As Integer = MyModel.Series.Count
            ' Read with VB precedence, the test below is: more than one series, and either an even
            ' count or a series index other than count / 2. For an odd count that index test
            ' always holds, so every chart with two or more series is shifted, and a single series
            ' stays at the category centre.
            Dim singleColumnWidth = CalculateColumnWidth()
            'Get Center Point
            If Not seriesCount = 1 AndAlso (seriesCount > 1 AndAlso (Not seriesCount Mod 2 = 1) OrElse Not hightlightSeriesIndex = (seriesCount / 2)) Then
                'Bei einer geraden Zahl
                Dim offset As Double = CalculateHighlightOffset(singleColumnWidth, seriesCount, highlightCatIndex)
                Dim pointOffsetX As Double = transformedPoint.Value.X + offset
                myScreenPoint = New ScreenPoint(pointOffsetX, transformedPoint.Value.Y)
            End If

            Dim currentScreenRect As Rectangle = RectangleList(hightlightSeriesIndex)
            If currentScreenRect Is Nothing Then Exit Sub
            currentScreenRect.Width = singleColumnWidth
            ' The rectangle is centred on the shifted point and starts at the top of the plot
            ' area.
            currentScreenRect.Margin = New Thickness(myScreenPoint.X - singleColumnWidth / 2, MyModel.PlotArea.Top, 0, 0)
            currentScreenRect.Visibility = Visibility.Visible
        Catch ex As System.Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the width of one column in pixels. Example: 100 pixels per category with GapWidth 1
    ''' leaves 100 × (1 - 1/2) = 50 pixels of band, which 3 series share at about 16.7 pixels each.
    ''' A zero visible span returns 0.
    ''' </summary>
    Private Function CalculateColumnWidth() As Double
        Dim result As Double = 0
        Try
            Dim seriesCount As Integer = MyModel.Series.Count
            Dim myCategoryXAxis = CType(GetCurrentXAxis(), CategoryAxis)
            Dim myLinearYAxis = CType(GetCurrentYAxis(), LinearAxis)
            ' This is the visible span in category units; the two transforms below turn its ends
            ' into pixel x positions.
            Dim downloadablePixels = myCategoryXAxis.ActualMaximum - myCategoryXAxis.ActualMinimum
            If downloadablePixels = 0 Then Return 0
            'Pixel für Pixels
            Dim screenPointXMaxValue As ScreenPoint = myCategoryXAxis.Transform(myCategoryXAxis.ActualMaximum, 0, myLinearYAxis)
            Dim screenPointXMinValue As ScreenPoint = myCategoryXAxis.Transform(myCategoryXAxis.ActualMinimum, 0, myLinearYAxis)
            'Verfügbare Pixelbreite für die Elemente
            Dim wholeWidth As Double = screenPointXMaxValue.X - screenPointXMinValue.X
            Dim pixelPerPoint As Double = wholeWidth / downloadablePixels
            'Vorgesehene Colum Width erhält man mit dem Gap Width Ratio
            Dim gapWidthRatio = myCategoryXAxis.GapWidth / (myCategoryXAxis.GapWidth + 1)
            Dim bandSizeRatio = 1 - (gapWidthRatio)
            Dim pixelPerPointWithoutGaps = bandSizeRatio * pixelPerPoint
            'Einem Datenpunkt stehen als die Band größe + Gap zur verfügungs
            Dim pixelperDataPoint = pixelPerPointWithoutGaps / seriesCount
            result = pixelperDataPoint
        Catch ex As System.Exception
            Logging.LogError(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Counts the earlier series that draw nothing in this category (no wrapper, no per-category
    ''' values, or NaN at this index) and subtracts that count. Example: index 2, where series 0 is
    ''' NaN in this category, gives 1.
    ''' </summary>
    Private Function CalculateHighlightSeriesIndex(seriesIndex As Integer, catIndex As Integer) As Integer
        Dim countRemovedSeries As Integer = 0
        Try
            For index = 0 To seriesIndex - 1
                'series validation and empty check
                Dim columnSerie As ColumnSeries = CType(MyModel.Series(index), ColumnSeries)
                Dim wrapper As ColumnSeriesWrapper = ColumnSeriesList.FirstOrDefault(Function(wr) wr.MyDK.sName.Equals(columnSerie.Tag))
                If wrapper Is Nothing Then
                    countRemovedSeries += 1
                    Continue For
                End If
                Dim currValueColl = wrapper.CurrValueColl
                If currValueColl Is Nothing OrElse Not currValueColl.Any Then
                    countRemovedSeries += 1
                    Continue For
                End If
                Dim item As ColumnItem = currValueColl.FirstOrDefault(Function(ci) ci.CategoryIndex = catIndex)
                If Double.IsNaN(item.Value) Then
                    countRemovedSeries += 1
                    Continue For
                End If
            Next
        Catch ex As System.Exception
            Logging.LogError(ex)
        End Try
        Return seriesIndex - countRemovedSeries
    End Function

    ''' <summary>
    ''' Hides all markers and the dashed line but keeps them in their grids for reuse.
    ''' </summary>
    Private Sub RemoveHighlights()
        Try
            Highlight_Dash.Visibility = Visibility.Collapsed
            EllipsesList.ForEach(Sub(x) x.Visibility = Visibility.Collapsed)
            RectangleList.ForEach(Sub(x) x.Visibility = Visibility.Collapsed)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches to the search for the series type; other types give Nothing.
    ''' </summary>
    Private Function GetNearestSeriesPointFromX(plotSeries As OxyPlot.Series.Series, X As Double) As DataPoint?
        If plotSeries Is Nothing Then Return Nothing
        If plotSeries.GetType = GetType(LineSeries) Then
            Dim myLineSeries As LineSeries = CType(plotSeries, LineSeries)
            Return GetNearestLineSeriesPointFromX(myLineSeries, X)
        ElseIf plotSeries.GetType = GetType(ColumnSeries) Then
            Dim myColumnSeries As ColumnSeries = CType(plotSeries, ColumnSeries)
            Return GetNearestColumnSeriesPointFromX(myColumnSeries, X)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Scans the whole queue, keeping the closer point of each pair. On a tie the later point wins
    ''' because the comparison is strict. Example: X = 10 with points at 8 and 12 returns 12. The
    ''' queue must not be empty; SetHighlights checks this first through IsSeriesNullOrEmpty.
    ''' </summary>
    Private Function GetNearestLineSeriesPointFromX(lineSerie As LineSeries, X As Double) As DataPoint?
        If lineSerie Is Nothing Then Return Nothing
        Dim preparedValueColl = CType(lineSerie.ItemsSource, ConcurrentQueue(Of DataPoint))
        If preparedValueColl Is Nothing Then Return Nothing
        Return preparedValueColl.Aggregate(
            Function(a, b)
                Return IIf(Math.Abs(a.X - X) < Math.Abs(b.X - X), a, b)
            End Function
        )
    End Function

    ''' <summary>
    ''' Uses the nearest index from GetNearestColumnSeriesIndexFromX as a position in the wrapper's
    ''' ValueColl and returns the raw point stored there.
    ''' </summary>
    Private Function GetNearestColumnSeriesPointFromX(columnSerie As ColumnSeries, X As Double) As DataPoint?
        If columnSerie Is Nothing Then Return Nothing
        Dim mySeriesWrapper = ColumnSeriesList.FirstOrDefault(Function(wr) wr.MyDK.sName = columnSerie.Tag)
        If mySeriesWrapper Is Nothing OrElse mySeriesWrapper.ValueColl Is Nothing Then Return Nothing
        Dim findResult = GetNearestColumnSeriesIndexFromX(mySeriesWrapper.Series, X)
        If findResult Is Nothing Then Return Nothing
        Dim catIndex = findResult.Value
        Return mySeriesWrapper.ValueColl(catIndex)
    End Function

    ''' <summary>
    ''' The candidates are the positions in ValueColl whose Y is not NaN; the one closest to X wins,
    ''' and on a tie the later one.
    ''' </summary>
    Private Function GetNearestColumnSeriesIndexFromX(columnSerie As ColumnSeries, X As Double) As Integer?
        If columnSerie Is Nothing Then Return Nothing
        Dim mySeriesWrapper = ColumnSeriesList.FirstOrDefault(Function(wr) wr.MyDK.sName = columnSerie.Tag)
        If mySeriesWrapper Is Nothing OrElse mySeriesWrapper.ValueColl Is Nothing Then Return Nothing
        Dim catIndexList = Enumerable.Range(0, mySeriesWrapper.ValueColl.Count).ToList

        ' Indizes der Elemente ohne Double.NaN im Y-Wert
        Dim inRangeIndex = catIndexList.Where(Function(item) Not Double.IsNaN(mySeriesWrapper.ValueColl(item).Y)).ToList
        Dim gesuchterIndex As Integer = inRangeIndex.Aggregate(Function(a, b)
                                                                   Return CInt(IIf(Math.Abs(a - X) < Math.Abs(b - X), a, b))
                                                               End Function)
        Return gesuchterIndex
    End Function

    ''' <summary>
    ''' On a CategoryAxis, category indexes equal x positions, so the non-NaN index nearest to X is
    ''' chosen. Example: X = 2.4 with values at 0, 1 and 3 gives distances 2.4, 1.4 and 0.6, so 3 is
    ''' returned. With no usable item the result is Nothing.
    ''' </summary>
    Private Function GetNearestColumnItemIndexFromX(columnItems As List(Of ColumnItem), X As Double) As Integer?
        Dim inRangeIndex = Enumerable.Range(0, columnItems.Count).Where(Function(item) Not Double.IsNaN(columnItems(item).Value)).ToList
        If Not inRangeIndex.Any Then Return Nothing
        Return inRangeIndex.Aggregate(Function(a, b) If(Math.Abs(a - X) < Math.Abs(b - X), a, b))
    End Function

    ''' <summary>
    ''' For line series, X is converted from the axis double to a DateTime. For column series, X is
    ''' a category index, and the date is parsed back from that category's label.
    ''' </summary>
    Private Sub UpdateLegend(plotSeries As OxyPlot.Series.Series, legendPoint As DataPoint?)
        If Not legendPoint.HasValue Then Exit Sub
        Try
            Dim legendItem As CustomLegendEntry = LegendItems.FirstOrDefault(Function(item) item.Series Is plotSeries)
            If legendItem IsNot Nothing Then
                If (plotSeries.GetType() Is GetType(LineSeries)) Then
                    legendItem.CurrDate = DateTimeAxis.ToDateTime(legendPoint.Value.X)
                ElseIf (plotSeries.GetType() Is GetType(ColumnSeries)) Then
                    legendItem.CurrDate = GetCategoryAxisDateTime(CInt(legendPoint.Value.X))
                End If
                legendItem.CurrValue = legendPoint.Value.Y
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Category labels use dateTimeFormat and are read back with that format and the current
    ''' culture they were written with. An index outside the labels
    ''' returns an empty Date.
    ''' </summary>
    Private Function GetCategoryAxisDateTime(index As Integer) As Date
        Try
            Dim myXAxis = GetCurrentXAxis()
            If myXAxis.GetType() Is GetType(CategoryAxis) Then
                Dim catAxis = CType(myXAxis, CategoryAxis)
                Dim myItemSource As List(Of String) = CType(catAxis.ItemsSource, List(Of String))
                If myItemSource Is Nothing OrElse Not myItemSource.Any OrElse Not index < myItemSource.Count Then Return Nothing
                Return Date.ParseExact(myItemSource(index), dateTimeFormat, System.Globalization.CultureInfo.CurrentCulture)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Series types other than line and column, and any errors, count as empty, so SetHighlights
    ''' skips them.
    ''' </summary>
    Private Function IsSeriesNullOrEmpty(plotSeries As OxyPlot.Series.Series) As Boolean
        Try

            If plotSeries Is Nothing Then Return True
            If plotSeries.GetType() Is GetType(LineSeries) Then
                Dim lineser = CType(plotSeries, LineSeries)
                Dim dataQueue = CType(lineser.ItemsSource, ConcurrentQueue(Of DataPoint))
                If dataQueue Is Nothing Then Return True
                Return dataQueue.IsEmpty
            ElseIf plotSeries.GetType() Is GetType(ColumnSeries) Then
                Dim columnser = CType(plotSeries, ColumnSeries)
                Dim columnItemColl = CType(columnser.ItemsSource, IEnumerable(Of ColumnItem))
                If columnItemColl Is Nothing Then Return True
                Return Not columnItemColl.Any()
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Converts a data point to screen pixels through the series' own axes; other series types give
    ''' Nothing.
    ''' </summary>
    Private Function TransformDataPointToScreenPoint(plotSeries As OxyPlot.Series.Series, targetPoint As DataPoint) As ScreenPoint?
        If plotSeries.GetType() Is GetType(LineSeries) Then
            Dim lineser As LineSeries = CType(plotSeries, LineSeries)
            Return lineser.Transform(targetPoint)
        ElseIf plotSeries.GetType() Is GetType(ColumnSeries) Then
            Dim columnSerie As ColumnSeries = CType(plotSeries, ColumnSeries)
            Return columnSerie.Transform(targetPoint)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' BrushConverter accepts colour names and hex codes, and the brush colour is copied channel by
    ''' channel. An invalid value is logged and the default OxyColor is returned.
    ''' </summary>
    Private Function ParseToOxyColor(value As String) As OxyColor
        Dim result As OxyColor = Nothing
        Try
            ' Create a Color object from a string value
            Dim colorConverter As New BrushConverter()
            Dim colorBrush As SolidColorBrush = TryCast(colorConverter.ConvertFromInvariantString(value), SolidColorBrush)
            Dim mediaColor As Color = colorBrush.Color
            result = OxyColor.FromArgb(mediaColor.A, mediaColor.R, mediaColor.G, mediaColor.B)
        Catch ex As Exception
            Logging.LogError(New Exception(String.Format(SiMon_Languages.Resources.converting_error_not_valid_value, value)))
        End Try
        Return result
    End Function

    ''' <summary>
    ''' With alpha, the parsed RGB is kept and only the opacity replaced; 128 is about half opaque.
    ''' If the conversion throws, the Transparent brush is returned.
    ''' </summary>
    Private Function ParseToBrush(value As String, Optional alpha As Byte? = Nothing) As SolidColorBrush
        Dim resultBrush As SolidColorBrush = Brushes.Transparent
        Try
            ' Create a Color object from a string value
            Dim colorConverter As New BrushConverter()
            resultBrush = TryCast(colorConverter.ConvertFromInvariantString(value), SolidColorBrush)
            If alpha.HasValue Then
                Return New SolidColorBrush(New Color With {.A = alpha.Value, .B = resultBrush.Color.B, .G = resultBrush.Color.G, .R = resultBrush.Color.R})
            End If
        Catch ex As Exception
            Logging.LogError(New Exception(String.Format(SiMon_Languages.Resources.converting_error_not_valid_value, value)))
        End Try
        Return resultBrush
    End Function

    ''' <summary>
    ''' Uses the current bottom and left axes, independent of any series.
    ''' </summary>
    Private Function InverseTransform(pos As ScreenPoint) As DataPoint
        Return Axis.InverseTransform(pos, GetCurrentXAxis(), GetCurrentYAxis())
    End Function

    ''' <summary>
    ''' Axes are found by position: bottom is the time or category axis and left is the value axis.
    ''' Nothing is returned until Init_Axes has added them.
    ''' </summary>
    Private Function GetCurrentXAxis() As Axis
        Return MyModel.Axes.FirstOrDefault(Function(ax) ax.Position = AxisPosition.Bottom)
    End Function

    Private Function GetCurrentYAxis() As Axis
        Return MyModel.Axes.FirstOrDefault(Function(ax) ax.Position = AxisPosition.Left)
    End Function
#End Region

    ''' <summary>
    ''' Registers a callback handler under its CallBackID in the shared cache, subscribes to its
    ''' PropertyChanged, then sends "sName|from|to" over the websocket. The handler's Info carries
    ''' the series name and the FillDataOnlyOnChange setting so CallBackReturn can recover both.
    ''' </summary>
    Private Sub RequestDiagramData(seriesDK As String, usedVonDate As Date, usedBisDate As Date)
        Try

            Dim callbackArgs As New clsCallBackHandler With {.Info = seriesDK & "|" & FillDataOnlyOnChange, .UsedVonDate = usedVonDate, .UsedBisDate = usedBisDate}
            CacheInstance.CachedCallBacks.TryAdd(callbackArgs.CallBackID, callbackArgs)

            AddHandler callbackArgs.PropertyChanged, AddressOf CallBackReturn
            'Ein Handler erstellen dann muss in eine Methode die Serie überarbeitet werden
            Dim mycCache As clsCache = CacheInstance
            Dim websocketSender = mycCache.WebsocketSender
            If websocketSender Is Nothing Then
                Logging.LogInfo("Websocket sender was null")
                Exit Sub
            End If
            Dim usedVonDateString As String = usedVonDate.ToWebsocketString
            Dim usedBisDateString As String = usedBisDate.ToWebsocketString
            Dim requestString = seriesDK & "|" & usedVonDateString & "|" & usedBisDateString
            websocketSender.SendWebsocketRequest(clsCacheBase.WebsocketMessageType.viewerrequestdiagramm, requestString, callbackArgs.CallBackID, "value", Nothing)
            Dim requestToDKforTimeperiodText = SiMon_Languages.Resources.request_to_dk_for_timeperiod
            Dim requestToDKforTimeperiodString = String.Format(requestToDKforTimeperiodText, seriesDK, usedVonDateString, usedBisDateString, callbackArgs.CallBackID)
            If AppSettings._DebuggerVersion Then Logging.LogInfo(requestToDKforTimeperiodString)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Reacts once per request. On ReturnValue it detaches itself and removes the handler from the
    ''' cache. It then splits Info at "|" into series name and fill setting, which is empty when
    ''' there is no "|", and passes the values to UpdateDiagramValues.
    ''' </summary>
    Private Sub CallBackReturn(sender As Object, e As PropertyChangedEventArgs)
        Try
            If Not e.PropertyName.Equals("ReturnValue") Then Exit Sub
            Dim args = CType(sender, clsCallBackHandler)
            RemoveHandler args.PropertyChanged, AddressOf CallBackReturn
            Dim outHandler As clsCallBackHandler = Nothing
            CacheInstance.CachedCallBacks.TryRemove(args.CallBackID, outHandler)
            Dim infoString = args.Info
            If String.IsNullOrWhiteSpace(infoString) Then Exit Sub
            Dim seriesDK As String = ""
            Dim fillDataOnlyOnChangeValue As String = ""
            ' Only the first two parts are used.
            If infoString.Contains("|") Then
                Dim infoStringArray = infoString.Split("|")
                seriesDK = infoStringArray(0)
                fillDataOnlyOnChangeValue = infoStringArray(1)
            Else
                seriesDK = infoString
            End If
            Dim infoText = SiMon_Languages.Resources.received_answer_for_request
            Dim infoTextProcessed = String.Format(infoText, seriesDK, args.CallBackID)
            If AppSettings._DebuggerVersion Then Logging.LogInfo(infoTextProcessed)
            Dim returnValueColl = CType(args.ReturnValue, ConcurrentQueue(Of clsValueDate))
            ' An empty result is only logged and is still passed on, so the series is rebuilt from
            ' no samples.
            If returnValueColl Is Nothing OrElse returnValueColl.IsEmpty Then
                Dim answerForRequestOfDKText = SiMon_Languages.Resources.answer_for_request_of_dk
                Dim answerForRequestOfDKInfoString = String.Format(answerForRequestOfDKText, seriesDK)
                If AppSettings._DebuggerVersion Then Logging.LogInfo(answerForRequestOfDKInfoString)
            End If

            UpdateDiagramValues(seriesDK, returnValueColl, args.UsedVonDate, args.UsedBisDate, fillDataOnlyOnChangeValue)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the series by Tag and rebuilds its data from the answer. A line series gets a
    ''' prepared, sorted point queue and new axis limits. A column series stores raw points in its
    ''' wrapper, after which every column series is realigned to the shared categories. The zoom bar
    ''' is realigned in both cases.
    ''' </summary>
    Private Sub UpdateDiagramValues(seriesDK As String, values As ConcurrentQueue(Of clsValueDate), usedVonDate As Date, usedBisDate As Date, fillDataOnlyOnChangeSelection As String)
        Dim myDataPointQ = ToDataPointQueue(values)
        ' An answer whose name matches no series is ignored.
        Dim mySerie As OxyPlot.Series.Series = MyModel.Series.FirstOrDefault(Function(s) s.Tag.ToString.Equals(seriesDK))
        If mySerie IsNot Nothing Then
            If mySerie.GetType() Is GetType(LineSeries) Then
                Dim myLineSerie As LineSeries = CType(mySerie, LineSeries)
                Dim minDateValue = DateTimeAxis.ToDouble(usedVonDate)
                Dim maxDateValue = DateTimeAxis.ToDouble(usedBisDate)
                ' The queue is passed ByRef, so myDataPointQ may be replaced by a new sorted queue
                ' that already holds the added step and end points. The ItemsSource assignment
                ' must therefore come after this call.
                PrepareDiagramValues(myDataPointQ, minDateValue, maxDateValue, seriesDK, fillDataOnlyOnChangeSelection)
                myLineSerie.ItemsSource = myDataPointQ
                SetAbsoluteMinAndMax(minDateValue, maxDateValue)
                MyModel.InvalidatePlot(True)
            ElseIf mySerie.GetType() Is GetType(ColumnSeries) Then
                Dim myColumnSerie As ColumnSeries = CType(mySerie, ColumnSeries)
                ' PrepareColumnSeries adds NaN entries for gaps. The raw points keep X as the axis
                ' double of the date so categories can be matched across series.
                Dim preparedList As List(Of clsValueDate) = values.ToList
                PrepareColumnSeries(preparedList, seriesDK, fillDataOnlyOnChangeBool)
                Dim dataPointList As List(Of DataPoint) = preparedList.Select(Function(x) New DataPoint(DateTimeAxis.ToDouble(x.Datum), x.WertNumeric)).ToList
                Dim wrapper = ColumnSeriesList.FirstOrDefault(Function(x) x.MyDK.sName.Equals(myColumnSerie.Tag))
                If wrapper Is Nothing Then
                    Logging.LogInfo(String.Format(SiMon_Languages.Resources.wrapper_object_to_datakonfig_not_found, myColumnSerie.Tag))
                    Exit Sub
                End If
                wrapper.ValueColl = dataPointList
                Dim seriesPointList = ToColumnItemList(preparedList)

                ' The ColumnItems built here have no category index; UpdateColumnChartValues
                ' replaces them immediately with items aligned to the shared category list.
                myColumnSerie.ItemsSource = seriesPointList
                UpdateColumnChartValues()
                MyModel.InvalidatePlot(True)
                CalculateMajorStep()
            End If
            SetZoombarLeftMargin()
        End If
    End Sub

    ''' <summary>
    ''' Builds the category list as the sorted union of all wrappers' X values, writes it as axis
    ''' labels, and gives every column series one item per category. Example: series A at times t1,
    ''' t2 and B at t2, t3 give categories t1, t2, t3. A has values for indexes 0 and 1, B for 1 and
    ''' 2, and each missing category gets the DataPoint default with Y = 0.
    ''' </summary>
    Private Sub UpdateColumnChartValues()
        Try
            Dim categoryCollection = CreateColumnChartCategories().ToList
            If categoryCollection Is Nothing OrElse Not categoryCollection.Any Then Exit Sub
            Dim categoryValues = categoryCollection.Select(Function(elem) DateTimeAxis.ToDateTime(elem).ToString(dateTimeFormat)).ToList
            Dim myCategoryXAxis = CType(GetCurrentXAxis(), CategoryAxis)
            myCategoryXAxis.ItemsSource = categoryValues
            ' Limits panning to the last category index; Init_Axes sets AbsoluteMinimum to 0.
            myCategoryXAxis.AbsoluteMaximum = categoryValues.Count - 1
            For Each wrp In ColumnSeriesList
                Dim currValueColl As New List(Of ColumnItem)
                Dim dataPointColl = wrp.ValueColl
                If dataPointColl Is Nothing Then dataPointColl = New List(Of DataPoint)
                For catIndex As Integer = 0 To categoryCollection.Count - 1
                    Dim myCatValue As Double = categoryCollection(catIndex)
                    Dim myDataPoint As DataPoint = Nothing
                    For Each dp In dataPointColl
                        ' Matching needs exact equality of the axis doubles, which holds because
                        ' every category value was taken from these same points.
                        If dp.X = myCatValue Then
                            myDataPoint = dp
                            Exit For
                        End If
                    Next
                    currValueColl.Add(New ColumnItem(myDataPoint.Y, catIndex))
                Next
                wrp.Series.ItemsSource = currValueColl
                wrp.CurrValueColl = currValueColl
            Next

            CalculateMajorStep()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Category values are the distinct X values of all wrappers in ascending order; wrappers
    ''' without values are skipped. The query is deferred and runs when the caller calls ToList.
    ''' </summary>
    Private Function CreateColumnChartCategories() As IEnumerable(Of Double)
        Dim categoryValues As IEnumerable(Of Double)
        Try
            'Abholen der Serienwerte als Liste
            Dim seriesValueColl As New List(Of IEnumerable(Of DataPoint))
            For Each wrp In ColumnSeriesList
                If wrp.ValueColl Is Nothing Then Continue For
                seriesValueColl.Add(wrp.ValueColl)
            Next

            '1 wrp entspricht 1 bar in einer Kategorie
            '1 datapoint xVal entspricht 1 serienWert

            'Kategorien sammeln dann anordnen
            Dim catDoubleColl = seriesValueColl.SelectMany(Function(dpColl) dpColl).GroupBy(Function(item) item.X).Select(Function(x) x.Key).OrderBy(Function(x) x)
            categoryValues = catDoubleColl

        Catch ex As Exception
            Logging.LogError(ex)
            Return Enumerable.Empty(Of Double)()
        End Try
        Return categoryValues
    End Function

    ''' <summary>
    ''' Sets the label step for a CategoryAxis: the visible span widened to whole indexes, divided
    ''' by barChartLabelAmount, with a minimum of 1. Example: visible -0.5..19.5 gives 20 - (-1) =
    ''' 21, and 21 / 5 = 4.2. Other axis types are left alone.
    ''' </summary>
    Private Sub CalculateMajorStep()
        Try
            If GetCurrentXAxis() Is Nothing Then Exit Sub
            If GetCurrentXAxis.GetType() IsNot GetType(CategoryAxis) Then Exit Sub
            Dim myCatAxis = CType(GetCurrentXAxis, CategoryAxis)
            Dim myCatAxisSpan As Double = Math.Ceiling(myCatAxis.ActualMaximum) - Math.Floor(myCatAxis.ActualMinimum)
            Dim myMajorStep As Double = myCatAxisSpan / barChartLabelAmount
            If myMajorStep < 1 Then myMajorStep = 1
            myCatAxis.MajorStep = myMajorStep
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Prepares line-series points and sets the DateTimeAxis visible range to the request range.
    ''' When fillOnlyOnChange is "1" and the clsDataKonfig has onlyOnChange 1, it adds points so a
    ''' signal stored only on change is drawn as steps up to now. values is ByRef because it is
    ''' replaced by new sorted queues.
    ''' </summary>
    Private Sub PrepareDiagramValues(ByRef values As ConcurrentQueue(Of DataPoint), ByRef min As Double, ByRef max As Double, dk_sName As String, fillOnlyOnChange As String)

        Dim beginDateAxis As DateTimeAxis = CType(MyModel.Axes.Where(Function(x) x.Position = AxisPosition.Bottom).First, DateTimeAxis)
        beginDateAxis.Minimum = min
        beginDateAxis.Maximum = max
        ' "Now" is capped at the range end, so a range in the past gets no point after BisDate.
        Dim nowDoubleValue As Double = DateTimeAxis.ToDouble(DateTime.Now)

        If nowDoubleValue > max Then 'Wenn das BisDate vor dem Jetzt liegt, dann geht der Wert nur bis zum BisDate
            nowDoubleValue = max
        End If

        'Je nachdem ob der DK nur onChange gefüllt wird sinnvolle Endpunkte einfügen
        If values IsNot Nothing AndAlso values.Count > 0 Then
            ' Sorted first because the gap scan compares neighbouring points.
            values = New ConcurrentQueue(Of DataPoint)(values.OrderBy(Function(x) x.X))

            Dim maxXValue = values.Max(Function(x) x.X)
            If Not String.IsNullOrEmpty(fillOnlyOnChange) AndAlso fillOnlyOnChange = "1" Then
                Dim currDK As clsDataKonfig = Nothing
                If CacheInstance.NewDKCacheDictionary.TryGetValue(dk_sName, currDK) AndAlso currDK.onlyOnChange = 1 Then
                    Dim mySeriesLength = GetMinDistance(currDK.timePeriod)
                    ' Walks the original sorted samples from the end. Inserts go to the queue's
                    ' tail and the loop bounds are fixed on entry, so every comparison sees only
                    ' original neighbours. A gap longer than one period step gets a point one step
                    ' before the later sample, carrying the earlier value. Example: minute step,
                    ' 10:00 = 5 and 10:10 = 7 add 10:09 = 5, so the line stays at 5 until just
                    ' before the jump.
                    For index As Integer = values.Count - 1 To 1 Step -1

                        ' Vergleiche das aktuelle Element mit dem vorhergehenden Element
                        If DateTimeAxis.ToDateTime(values(index).X) - DateTimeAxis.ToDateTime(values(index - 1).X) > mySeriesLength Then
                            Dim correctedDateTime = DateTimeAxis.ToDouble(DateTimeAxis.ToDateTime(values(index).X) - mySeriesLength)
                            Dim correctedYValue = values(index - 1).Y
                            InsertIntoQueue(New DataPoint(correctedDateTime, correctedYValue), values)
                        End If
                    Next

                    'Wenn die letzten Werte in der Vergangenheit liegen, einen weiteren Datapoint beim "jetzt" einfügen
                    If maxXValue < nowDoubleValue Then
                        ' The LastValue of the cached clsDataKonfig extends the line to now.
                        InsertIntoQueue(New DataPoint(nowDoubleValue, CDbl(currDK.LastValue)), values)
                    End If
                    ' The inserted points sit at the tail, so the queue is sorted again.
                    values = New ConcurrentQueue(Of DataPoint)(values.OrderBy(Function(x) x.X))

                End If
            End If

        Else
            ' With no samples and the setting active, a flat line is drawn from the range start to
            ' now at the cached last value; otherwise the queue stays empty.
            If Not String.IsNullOrEmpty(fillOnlyOnChange) AndAlso fillOnlyOnChange = "1" Then
                Dim currDK As clsDataKonfig = Nothing
                If CacheInstance.NewDKCacheDictionary.TryGetValue(dk_sName, currDK) AndAlso currDK.onlyOnChange = 1 Then
                    InsertIntoQueue(New DataPoint(min, CDbl(currDK.LastValue)), values)
                    InsertIntoQueue(New DataPoint(nowDoubleValue, CDbl(currDK.LastValue)), values)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Inserts a NaN entry at every period step inside the gap between neighbours, so each gap
    ''' shows as empty categories. Example: minute step with samples at 10:00 and 10:03 adds NaN at
    ''' 10:01 and 10:02, and stops once the next step reaches 10:03. The result is sorted by
    ''' ValueDateComparer in a SortedSet, which drops entries the comparer ranks as equal.
    ''' </summary>
    Private Sub PrepareColumnSeries(ByRef values As List(Of clsValueDate), dk_sName As String, fillOnlyOnChange As Boolean)
        Try

            ' CStr of a Boolean is never blank, so this exits only when the flag is False.
            If String.IsNullOrWhiteSpace(CStr(fillOnlyOnChange)) OrElse Not fillOnlyOnChange Then Exit Sub
            Dim myDk As clsDataKonfig = Nothing
            If Not CacheInstance.NewDKCacheDictionary.TryGetValue(dk_sName, myDk) Then Exit Sub
            If myDk.onlyOnChange <> 1 Then Exit Sub

            Dim preparedList As New List(Of clsValueDate)

            For index = 0 To values.Count - 2
                Dim leftValue = values(index)
                Dim rightValue = values(index + 1)

                Dim seriesLength = GetMinDistance(myDk.timePeriod)
                Dim currentDelta = seriesLength
                Dim newDate As Date
                'Für jede Datenlücke in diesem Bereich einen ungültigen Punkt einfügen
                While rightValue.Datum > leftValue.Datum + currentDelta
                    newDate = leftValue.Datum + currentDelta
                    preparedList.Add(New clsValueDate With {.WertNumeric = Double.NaN, .Datum = newDate})
                    currentDelta = currentDelta + seriesLength
                End While

            Next
            'Sortieren/einreihen
            Dim preparedSortedSet As New SortedSet(Of clsValueDate)(values, New ValueDateComparer)
            For Each item In preparedList
                preparedSortedSet.Add(item)
            Next
            values = preparedSortedSet.ToList
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the clsDataKonfig timePeriod code to one step length; unknown codes give 1 millisecond.
    ''' A month counts as 30 days and a year as 365.
    ''' </summary>
    Private Function GetMinDistance(selection As Integer) As TimeSpan
        Dim result As New TimeSpan
        Select Case selection
            Case 0 '"Sekunde" 0
                result = New TimeSpan(0, 0, 1)
            Case 1 '"Minute" 1
                result = New TimeSpan(0, 1, 0)
            Case 2 '"Stunde" 2
                result = New TimeSpan(0, 1, 0, 0)
            Case 3 '"Tag" 3 
                result = New TimeSpan(1, 0, 0, 0)
            Case 4 '"Monat" 4
                result = New TimeSpan(30, 0, 0, 0, 0)
            Case 5 '"Jahr" 5
                result = New TimeSpan(365, 0, 0, 0, 0)
            Case 6 '"1/10tel Sekunde" 6
                result = New TimeSpan(0, 0, 0, 0, 100)
            Case 7 '"5 Sekunden" 7
                result = New TimeSpan(0, 0, 5)
            Case Else
                result = New TimeSpan(0, 0, 0, 0, 1)
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Converts values to points with X as the DateTimeAxis double, sorted by X, so later code can
    ''' rely on ascending order.
    ''' </summary>
    Private Function ToDataPointQueue(myQ As ConcurrentQueue(Of clsValueDate)) As ConcurrentQueue(Of DataPoint)
        Dim dataPointCollection = myQ.Select(Function(value) New DataPoint(DateTimeAxis.ToDouble(value.Datum), value.WertNumeric))
        Dim sortedDataPointCollection = dataPointCollection.OrderBy(Function(elem) elem.X)
        ToDataPointQueue = New ConcurrentQueue(Of DataPoint)(sortedDataPointCollection)
    End Function

    Private Function ToDataPointList(myQ As ConcurrentQueue(Of clsValueDate)) As List(Of DataPoint)
        Dim dataPointCollection = myQ.Select(Function(value) New DataPoint(DateTimeAxis.ToDouble(value.Datum), value.WertNumeric))
        Dim sortedDataPointCollection = dataPointCollection.OrderBy(Function(elem) elem.X)
        ToDataPointList = New List(Of DataPoint)(sortedDataPointCollection)
    End Function

    ''' <summary>
    ''' Creates ColumnItems in date order without a category index.
    ''' </summary>
    Private Function ToColumnItemQueue(myQ As ConcurrentQueue(Of clsValueDate)) As ConcurrentQueue(Of ColumnItem)
        Dim orderdValueCollection = myQ.OrderBy(Function(elem) elem.Datum)
        Dim myColumItemColl = orderdValueCollection.Select(Function(value) New ColumnItem(value.WertNumeric))
        ToColumnItemQueue = New ConcurrentQueue(Of ColumnItem)(myColumItemColl)
    End Function

    Private Function ToColumnItemList(myQ As List(Of clsValueDate)) As List(Of ColumnItem)
        Dim orderdValueCollection = myQ.OrderBy(Function(elem) elem.Datum)
        'Category index for Categoryaxe, defines the position of the bar
        Dim myColumnItemColl = orderdValueCollection.Select(Function(value) New ColumnItem(value.WertNumeric))
        ToColumnItemList = New List(Of ColumnItem)(myColumnItemColl)
    End Function


#Region "Methoden zum sicheren Bearbeiten der Datenschlange"

    '''' <summary>
    '''' Die Collection ICollection implementieren eine Lock vor Synchronizationroot Objekt, aber die Concurrenten Collections bieten keine Möglichkeit eines Zugriffs
    '''' daher diese Zusammenfassung um als Alternative dazu zu dienen
    '''' </summary>
    Private SyncHandle As New Object

    ''' <summary>
    ''' Both overloads enqueue under SyncHandle so inserts are serialised with the removal helpers;
    ''' myQ refers to the caller's variable.
    ''' </summary>
    Public Sub InsertIntoQueue(ByVal item As Object, ByRef myQ As ConcurrentQueue(Of clsValueDate))
        SyncLock SyncHandle
            myQ.Enqueue(item)
        End SyncLock
    End Sub

    Public Sub InsertIntoQueue(ByVal item As Object, ByRef myQ As ConcurrentQueue(Of DataPoint))
        SyncLock SyncHandle
            myQ.Enqueue(item)
        End SyncLock
    End Sub


    Public Sub RemoveFromQueue(ByVal count As Integer, ByRef myQ As ConcurrentQueue(Of clsValueDate))
        SyncLock SyncHandle
            For index = 0 To count
                myQ.TryDequeue(myQ(0))
            Next
        End SyncLock
    End Sub

    Public Sub RemoveFromQueue(ByVal count As Integer, ByRef myQ As ConcurrentQueue(Of DataPoint))
        SyncLock SyncHandle
            For index = 0 To count
                myQ.TryDequeue(myQ(0))
            Next
        End SyncLock
    End Sub


    ''' <summary>
    ''' Resolves a Von or Bis setting text against the current time using DiagramFromToParser.
    ''' </summary>
    Public Function ConvStringToDate(ByVal val As String, ByVal dateType As DiagramFromTo) As Date


        Return DiagramFromToParser.ParseFromToValue(val, dateType, DateTime.Now)

    End Function

#End Region

#Region "Dependency Properties"

    Private m_TargetSchemas As String

    '''' <summary>
    '''' Gibt die Schemas für den Chart an
    '''' </summary>
    Public Shared ReadOnly TargetSchemasProperty As DependencyProperty = DependencyProperty.Register("TargetSchemas", GetType(System.String), GetType(simonDiagramm), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TargetSchemasChanged))

    ''' <summary>
    ''' Read in UserControl_Loaded and split at "|"; each part is looked up as a clsDataKonfig name
    ''' in the cache.
    ''' </summary>
    Public Property TargetSchemas() As String
        Get
            Return GetValue(TargetSchemasProperty)
        End Get
        Set(ByVal value As String)
            SetValue(TargetSchemasProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The change callbacks of these properties have empty bodies, so a value changed after load
    ''' takes effect at the next Loaded.
    ''' </summary>
    Private Shared Sub TargetSchemasChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_TargetColors As String

    '''' <summary>
    '''' Gibt die Farben der Schemas für den Chart an
    '''' </summary>
    Public Shared ReadOnly TargetColorsProperty As DependencyProperty = DependencyProperty.Register("TargetColors", GetType(System.String), GetType(simonDiagramm), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TargetColorsChanged))

    ''' <summary>
    ''' Colour texts parallel to TargetSchemas, in any form BrushConverter accepts; missing entries
    ''' default to "Black".
    ''' </summary>
    Public Property TargetColors() As String
        Get
            Return GetValue(TargetColorsProperty)
        End Get
        Set(ByVal value As String)
            SetValue(TargetColorsProperty, value)
        End Set
    End Property

    Private Shared Sub TargetColorsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_RefreshTimer As String

    '''' <summary>
    '''' Gibt den Refresh für die Aktualisierung an
    '''' </summary>
    Public Shared ReadOnly RefreshTimerProperty As DependencyProperty = DependencyProperty.Register("RefreshTimer", GetType(System.String), GetType(simonDiagramm), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf RefreshTimerChanged))

    ''' <summary>
    ''' Seconds between refresh requests; "0" or empty disables the timer.
    ''' </summary>
    Public Property RefreshTimer() As String
        Get
            Return GetValue(RefreshTimerProperty)
        End Get
        Set(ByVal value As String)
            SetValue(RefreshTimerProperty, value)
        End Set
    End Property

    Private Shared Sub RefreshTimerChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_MaxDataCount As String

    '''' <summary>
    '''' Gibt die MaxDataCount für die Aktualisierung an
    '''' </summary>
    Public Shared ReadOnly MaxDataCountProperty As DependencyProperty = DependencyProperty.Register("MaxDataCount", GetType(System.String), GetType(simonDiagramm), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf MaxDataCountChanged))

    Public Property MaxDataCount() As String
        Get
            Return GetValue(MaxDataCountProperty)
        End Get
        Set(ByVal value As String)
            SetValue(MaxDataCountProperty, value)
        End Set
    End Property

    Private Shared Sub MaxDataCountChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_FillDataOnlyOnChangeProperty As String = "0"

    '''' <summary>
    '''' Gibt die Einstellung Für Fill Data Only OnChange
    '''' </summary>
    Public Shared ReadOnly FillDataOnlyOnChangeProperty As DependencyProperty = DependencyProperty.Register("fillDataOnlyOnChange", GetType(System.String), GetType(simonDiagramm), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf FillDataOnlyOnChangeChanged))

    ''' <summary>
    ''' "1" enables step filling for line series and gap placeholders for column series, in each
    ''' case only when the clsDataKonfig itself has onlyOnChange set.
    ''' </summary>
    Public Property FillDataOnlyOnChange() As String
        Get
            Return GetValue(FillDataOnlyOnChangeProperty)
        End Get
        Set(ByVal value As String)
            SetValue(FillDataOnlyOnChangeProperty, value)
        End Set
    End Property

    Private Shared Sub FillDataOnlyOnChangeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_LineThickness As Double

    '''' <summary>
    '''' Gibt die Einstellung für Chart-Liniendicke an
    '''' </summary>
    Public Shared ReadOnly LineThicknessProperty As DependencyProperty = DependencyProperty.Register("LineThickness", GetType(System.Double), GetType(simonDiagramm), New FrameworkPropertyMetadata(1.0, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf LineThicknessChanged))

    ''' <summary>
    ''' Stroke thickness of every line series, read when the series is created.
    ''' </summary>
    Public Property LineThickness() As Double
        Get
            Return GetValue(LineThicknessProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(LineThicknessProperty, value)
        End Set
    End Property

    Private Shared Sub LineThicknessChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_Von As String

    '''' <summary>
    '''' Gibt die Einstellung Von an
    '''' </summary>
    Public Shared ReadOnly VonProperty As DependencyProperty = DependencyProperty.Register("Von", GetType(System.String), GetType(simonDiagramm), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf VonChanged))

    ''' <summary>
    ''' Start of the requested range as text, resolved by DiagramFromToParser at load, on each tick
    ''' and on ResetAll.
    ''' </summary>
    Public Property Von() As String
        Get
            Return GetValue(VonProperty)
        End Get
        Set(ByVal value As String)
            SetValue(VonProperty, value)
        End Set
    End Property

    Public Shared Sub VonChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try


        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_Bis As String

    '''' <summary>
    '''' Gibt die Einstellung Bis an
    '''' </summary>
    Public Shared ReadOnly BisProperty As DependencyProperty = DependencyProperty.Register("Bis", GetType(System.String), GetType(simonDiagramm), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf BisChanged))

    ''' <summary>
    ''' End of the requested range as text, resolved the same way as Von.
    ''' </summary>
    Public Property Bis() As String
        Get
            Return GetValue(BisProperty)
        End Get
        Set(ByVal value As String)
            SetValue(BisProperty, value)
        End Set
    End Property

    Private Shared Sub BisChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_FontColor As String

    '''' <summary>
    '''' Gibt die Einstellung Schriftfarbe an
    '''' </summary>
    Public Shared ReadOnly FontColorProperty As DependencyProperty = DependencyProperty.Register("FontColor", GetType(System.String), GetType(simonDiagramm), New FrameworkPropertyMetadata("Black", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf FontColorChanged))

    ''' <summary>
    ''' Text colour of the axes and legend entries, also used for the model's text colour when the
    ''' model is first created.
    ''' </summary>
    Public Property FontColor() As String
        Get
            Return GetValue(FontColorProperty)
        End Get
        Set(ByVal value As String)
            SetValue(FontColorProperty, value)
        End Set
    End Property

    Private Shared Sub FontColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_AxisBorderColor As String

    '''' <summary>
    '''' Gibt die Einstellung Farbe der Achsumrandung an
    '''' </summary>
    Public Shared ReadOnly AxisBorderColorProperty As DependencyProperty = DependencyProperty.Register("AxisBorderColor", GetType(System.String), GetType(simonDiagramm), New FrameworkPropertyMetadata("Black", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf AxisBorderColorChanged))

    Public Property AxisBorderColor() As String
        Get
            Return GetValue(AxisBorderColorProperty)
        End Get
        Set(ByVal value As String)
            SetValue(AxisBorderColorProperty, value)
        End Set
    End Property

    Private Shared Sub AxisBorderColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_ChartType As String

    '''' <summary>
    '''' Gibt die Einstellung Charttyp an
    '''' </summary>
    Public Shared ReadOnly ChartTypeProperty As DependencyProperty = DependencyProperty.Register("ChartType", GetType(System.String), GetType(simonDiagramm), New FrameworkPropertyMetadata("Line", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ChartTypeChanged))

    ''' <summary>
    ''' "Line" or "Bar". Decides the x-axis type, the series type, the highlight shape and the data
    ''' source for export.
    ''' </summary>
    Public Property ChartType() As String
        Get
            Return GetValue(ChartTypeProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ChartTypeProperty, value)
        End Set
    End Property

    Private Shared Sub ChartTypeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_ShowLegVis As System.Windows.Visibility

    '''' <summary>
    '''' Gibt die Einstellung Anzeige Legende an
    '''' </summary>
    Public Shared ReadOnly ShowLegVisProperty As DependencyProperty = DependencyProperty.Register("ShowLegVis", GetType(System.Windows.Visibility), GetType(simonDiagramm), New FrameworkPropertyMetadata(Visibility.Visible, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ShowLegVisChanged))

    ''' <summary>
    ''' When Visible, each series gets a legend entry and the legend grid is sized to LegendWidth.
    ''' </summary>
    Public Property ShowLegVis() As System.Windows.Visibility
        Get
            Return GetValue(ShowLegVisProperty)
        End Get
        Set(ByVal value As System.Windows.Visibility)
            SetValue(ShowLegVisProperty, value)
        End Set
    End Property

    Private Shared Sub ShowLegVisChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_LegendWidth As Double

    '''' <summary>
    '''' Gibt die Einstellung Legend Width an
    '''' </summary>
    Public Shared ReadOnly LegendWidthProperty As DependencyProperty = DependencyProperty.Register("LegendWidth", GetType(System.Double), GetType(simonDiagramm), New FrameworkPropertyMetadata(120.0, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf LegendWidthChanged))

    Public Property LegendWidth() As Double
        Get
            Return GetValue(LegendWidthProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(LegendWidthProperty, value)
        End Set
    End Property

    Private Shared Sub LegendWidthChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_ShowDateSelectionVis As System.Windows.Visibility

    '''' <summary>
    '''' Gibt die Einstellung Sichtbarkeit der Datumsauswahl an
    '''' </summary>
    Public Shared ReadOnly ShowDateSelectionVisProperty As DependencyProperty = DependencyProperty.Register("ShowDateSelectionVis", GetType(System.Windows.Visibility), GetType(simonDiagramm), New FrameworkPropertyMetadata(Visibility.Collapsed, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ShowDateSelectionVisChanged))

    Public Property ShowDateSelectionVis() As System.Windows.Visibility
        Get
            Return GetValue(ShowDateSelectionVisProperty)
        End Get
        Set(ByVal value As System.Windows.Visibility)
            SetValue(ShowDateSelectionVisProperty, value)
        End Set
    End Property

    Private Shared Sub ShowDateSelectionVisChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_ShowXAxisBool As Boolean

    '''' <summary>
    '''' Gibt die Einstellung Sichtbarkeit der X-Achse an
    '''' </summary>
    Public Shared ReadOnly ShowXAxisBoolProperty As DependencyProperty = DependencyProperty.Register("ShowXAxisBool", GetType(System.Boolean), GetType(simonDiagramm), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ShowXAxisBoolChanged))

    Public Property ShowXAxisBool() As Boolean
        Get
            Return GetValue(ShowXAxisBoolProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowXAxisBoolProperty, value)
        End Set
    End Property

    Private Shared Sub ShowXAxisBoolChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_ShowYAxisBool As Boolean

    '''' <summary>
    '''' Gibt die Einstellung Sichtbarkeit der Y-Achse an
    '''' </summary>
    Public Shared ReadOnly ShowYAxisBoolProperty As DependencyProperty = DependencyProperty.Register("ShowYAxisBool", GetType(System.Boolean), GetType(simonDiagramm), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ShowYAxisBoolChanged))

    Public Property ShowYAxisBool() As Boolean
        Get
            Return GetValue(ShowYAxisBoolProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowYAxisBoolProperty, value)
        End Set
    End Property

    Private Shared Sub ShowYAxisBoolChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_ShowLiveChanges As Boolean

    '''' <summary>
    '''' Gibt die Einstellung Anzeige der Live-Änderungen an
    '''' </summary>
    Public Shared ReadOnly ShowLiveChangesProperty As DependencyProperty = DependencyProperty.Register("ShowLiveChanges", GetType(System.Boolean), GetType(simonDiagramm), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ShowLiveChangesChanged))

    ''' <summary>
    ''' Enables appending live values from the ValueChanged events of the cached clsDataKonfig
    ''' objects.
    ''' </summary>
    Public Property ShowLiveChanges() As Boolean
        Get
            Return GetValue(ShowLiveChangesProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowLiveChangesProperty, value)
        End Set
    End Property

    Private Shared Sub ShowLiveChangesChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try


        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_ZoomBarVis As System.Windows.Visibility

    '''' <summary>
    '''' Gibt die Einstellung Anzeige der Zoomleiste an
    '''' </summary>
    Public Shared ReadOnly ZoomBarVisProperty As DependencyProperty = DependencyProperty.Register("ZoomBarVis", GetType(System.Windows.Visibility), GetType(simonDiagramm), New FrameworkPropertyMetadata(Visibility.Visible, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ZoomBarVisChanged))

    ''' <summary>
    ''' Visible keeps the zoom bar aligned with the plot area; any other value is applied to the
    ''' zoom bar grid as its visibility.
    ''' </summary>
    Public Property ZoomBarVis() As System.Windows.Visibility
        Get
            Return GetValue(ZoomBarVisProperty)
        End Get
        Set(ByVal value As System.Windows.Visibility)
            SetValue(ZoomBarVisProperty, value)
        End Set
    End Property

    Private Shared Sub ZoomBarVisChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try


        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_StaticYAxis As Boolean

    '''' <summary>
    '''' Gibt die Einstellung für StaticYAxis an
    '''' </summary>
    Public Shared ReadOnly StaticYAxisProperty As DependencyProperty = DependencyProperty.Register("StaticYAxis", GetType(Boolean), GetType(simonDiagramm), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf StaticYAxisChanged))

    ''' <summary>
    ''' Pins the y axis to StaticYAxis_Min..StaticYAxis_Max, taking precedence over the Min-only and
    ''' Max-only switches.
    ''' </summary>
    Public Property StaticYAxis() As Boolean
        Get
            Return GetValue(StaticYAxisProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(StaticYAxisProperty, value)
        End Set
    End Property

    Private Shared Sub StaticYAxisChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_StaticYAxis_MinOnly As Boolean

    '''' <summary>
    '''' Gibt die Einstellung für StaticYAxis_MinOnly
    '''' </summary>
    Public Shared ReadOnly StaticYAxis_MinOnlyProperty As DependencyProperty = DependencyProperty.Register("StaticYAxis_MinOnly", GetType(Boolean), GetType(simonDiagramm), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf StaticYAxis_MinOnlyChanged))

    Public Property StaticYAxis_MinOnly() As Boolean
        Get
            Return GetValue(StaticYAxis_MinOnlyProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(StaticYAxis_MinOnlyProperty, value)
        End Set
    End Property

    Private Shared Sub StaticYAxis_MinOnlyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_StaticYAxis_MaxOnly As Boolean

    '''' <summary>
    '''' Gibt die Einstellung für StaticYAxis_MaxOnly
    '''' </summary>
    Public Shared ReadOnly StaticYAxis_MaxOnlyProperty As DependencyProperty = DependencyProperty.Register("StaticYAxis_MaxOnly", GetType(Boolean), GetType(simonDiagramm), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf StaticYAxis_MaxOnlyChanged))

    Public Property StaticYAxis_MaxOnly() As Boolean
        Get
            Return GetValue(StaticYAxis_MaxOnlyProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(StaticYAxis_MaxOnlyProperty, value)
        End Set
    End Property

    Private Shared Sub StaticYAxis_MaxOnlyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_StaticYAxis_Min As Double

    '''' <summary>
    '''' Gibt die Einstellung für StaticYAxis_Min
    '''' </summary>
    Public Shared ReadOnly StaticYAxis_MinProperty As DependencyProperty = DependencyProperty.Register("StaticYAxis_Min", GetType(Double), GetType(simonDiagramm), New FrameworkPropertyMetadata(CDbl(0), FrameworkPropertyMetadataOptions.AffectsRender, AddressOf StaticYAxis_MinChanged))

    Public Property StaticYAxis_Min() As Double
        Get
            Return GetValue(StaticYAxis_MinProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(StaticYAxis_MinProperty, value)
        End Set
    End Property

    Private Shared Sub StaticYAxis_MinChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private m_StaticYAxis_Max As Double

    '''' <summary>
    '''' Gibt die Einstellung für StaticYAxis_Max
    '''' </summary>
    Public Shared ReadOnly StaticYAxis_MaxProperty As DependencyProperty = DependencyProperty.Register("StaticYAxis_Max", GetType(Double), GetType(simonDiagramm), New FrameworkPropertyMetadata(CDbl(100), FrameworkPropertyMetadataOptions.AffectsRender, AddressOf StaticYAxis_MaxChanged))

    Public Property StaticYAxis_Max() As Double
        Get
            Return GetValue(StaticYAxis_MaxProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(StaticYAxis_MaxProperty, value)
        End Set
    End Property

    Private Shared Sub StaticYAxis_MaxChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region

#Region "Date Pickers Handling"

    ''' <summary>
    ''' The picker check runs before VonDate is read, so an inverted pair is corrected first.
    ''' </summary>
    Private Sub dtpVon_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Nullable(Of DateTime)))
        Try
            DateValueChanged(True)
            VonDate = dtpVon.SelectedDateTime.Value
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    Private Sub dtpBis_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Nullable(Of DateTime)))
        Try
            DateValueChanged(False)
            BisDate = dtpBis.SelectedDateTime.Value
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps from ≤ to: when the pair is inverted, the picker that was not just changed is moved
    ''' one day away from the other. Example: picking a start one day after the end sets the end to
    ''' start + 1 day. Pickers without a value are ignored.
    ''' </summary>
    Private Sub DateValueChanged(vonValueChanged As Boolean)

        Try
            If dtpBis Is Nothing OrElse dtpVon Is Nothing Then Exit Sub
            Dim VonSelectedDateTime = dtpVon.SelectedDateTime
            Dim BisSelectedDateTime = dtpBis.SelectedDateTime
            If Not (VonSelectedDateTime.HasValue _
                AndAlso BisSelectedDateTime.HasValue) Then
                Exit Sub 'Cancel further processing. DatePickers were not ready
            End If
            Dim fromIsBeforeOrEqualTo As Boolean? = (VonSelectedDateTime.GetValueOrDefault <= BisSelectedDateTime.GetValueOrDefault)

            If Not fromIsBeforeOrEqualTo.GetValueOrDefault Then
                ' automatically select new from/to date 
                If vonValueChanged Then
                    dtpBis.SelectedDateTime = VonSelectedDateTime.Value.AddDays(+1)
                Else
                    dtpVon.SelectedDateTime = BisSelectedDateTime.Value.AddDays(-1)
                End If
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes the label count at 120 pixels per label when the width changes; for example, 720
    ''' pixels give 6 labels.
    ''' </summary>
    Sub GdMain_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        If e.WidthChanged Then
            barChartLabelAmount = CInt(Math.Floor(MyModel.Width / 120))
            CalculateMajorStep()
            MyModel.InvalidatePlot(False)
        End If
    End Sub

#End Region

End Class
