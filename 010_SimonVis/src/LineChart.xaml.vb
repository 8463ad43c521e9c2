' Shows time-series values as an OxyPlot line chart with a date X axis, mouse zooming and panning,
' and a scrollbar that mirrors the visible range. AddSeries creates one LineSeries or
' StairStepSeries per data configuration and stores it in DiagramSeries, together with a highlight
' ellipse and a legend entry. The UpdateData overloads feed points through ItemsSource and derive
' the axis' absolute bounds from the data dates or from the settings. Left-drag selects a range to
' zoom into, right-drag pans, and plain movement highlights the nearest points. The mouse handlers
' share the selecting and panning flags, and IsCurrentlyZoomed decides whether incoming data
' resets the visible range.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports OxyPlot
Imports OxyPlot.Axes
Imports OxyPlot.Series
Imports SiMon_Classes
Imports PelroVan.WPF.Business
Imports SiMon_Languages
Imports SiMon_Logging
Imports SiMon_ViewerLibrary
Imports SimonVis.LineChart

Partial Public Class LineChart
    Inherits DiagramBase

#Region "Fields"

    ''' <summary>
    ''' Vertical line that follows the mouse X position; the NavigationBar getter creates it on
    ''' first access.
    ''' </summary>
    Private _NavigationBar As Grid
    ''' <summary>
    ''' Translucent rectangle spanning the dragged X range while a left-button selection is in
    ''' progress; the SelectionGrid getter creates it on first access.
    ''' </summary>
    Private _SelectionGrid As Shapes.Rectangle
    ''' <summary>
    ''' True from right-button down until right-button up or mouse leave; while set and no selection
    ''' is active, mouse moves pan the X axis instead of drawing highlights.
    ''' </summary>
    Private _CurrentlyPanning As Boolean
    ''' <summary>
    ''' Screen point of the previous pan step. HandleMouseMove overwrites it after each move, so
    ''' each Pan call receives only the movement since the last event.
    ''' </summary>
    Private _PanningStartPoint As Point
    ''' <summary>
    ''' Set once the axis has actually been panned during the current right-button drag;
    ''' HandleMouseRightUp uses it to decide whether to mark the release as handled.
    ''' </summary>
    Private _MovementDuringPanning As Boolean
    ''' <summary>
    ''' True from left-button down until left-button up or mouse leave; HandleMouseMove checks it
    ''' before the panning flag, so selection wins if both are set.
    ''' </summary>
    Private _CurrentlySelecting As Boolean
    ''' <summary>
    ''' Selection anchor and latest drag point in PlotGrid coordinates; HandleMouseLeftUp converts
    ''' both to axis values to find the zoom range.
    ''' </summary>
    Private _SelectionStartPoint As Point
    Private _SelectionEndPoint As Point

#End Region

#Region "Properties"

    ''' <summary>
    ''' Created lazily as a collapsed, left-aligned, black grid one unit wide; HandleMouseMove
    ''' positions it through its left margin. The setter swaps the instance and raises
    ''' PropertyChanged.
    ''' </summary>
    Public Property NavigationBar As Grid
        Get
            If _NavigationBar Is Nothing Then
                _NavigationBar = New Grid With {.Width = 1, .Background = Brushes.Black, .HorizontalAlignment = HorizontalAlignment.Left, .Visibility = Visibility.Collapsed}
            End If
            Return _NavigationBar
        End Get
        Set
            _NavigationBar = Value
            RaisePropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' Created lazily as a collapsed, left-aligned rectangle with 20 units of top and bottom
    ''' margin. The mouse handlers move it through its left margin and keep those 20-unit insets.
    ''' </summary>
    Public Property SelectionGrid As Shapes.Rectangle
        Get
            If _SelectionGrid Is Nothing Then
                _SelectionGrid = New Shapes.Rectangle With {.HorizontalAlignment = HorizontalAlignment.Left, .Visibility = Visibility.Collapsed, .Margin = New Thickness(0, 20, 0, 20)}
            End If
            Return _SelectionGrid
        End Get
        Set
            _SelectionGrid = Value
            RaisePropertyChanged()
        End Set
    End Property

#End Region

#Region "Constructors and Destructors"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

    End Sub

#End Region

#Region "Public Methods and Operators"

    Public Overrides Sub Init(settings As clsDiagramSettings)
        MyBase.Init(settings)
    End Sub

    ''' <summary>
    ''' The base class is invalidated synchronously, while the plot view redraw is queued on the
    ''' application dispatcher, so it runs later on the UI thread. updateData is passed on so
    ''' OxyPlot re-reads series data only when requested.
    ''' </summary>
    Public Overrides Sub InvalidatePlotView(Optional updateData As Boolean = True)
        ' Diagramm neu zeichnen
        MyBase.InvalidatePlotView(updateData)
        Application.Current.Dispatcher.BeginInvoke(Sub()
                                                       MainModel_PlotView.InvalidatePlot(updateData)
                                                   End Sub)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    '''     To be called if one ore more properties in the settings object have been changed.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Protected Overrides Sub DiagramSettingsChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        ' The base handler runs first. Here, any of the four Y-limit properties (the two flags and
        ' the two values) re-applies the Y axis limits from the whole settings object. Exceptions
        ' are logged and not rethrown, so a bad setting does not break the change notification.
        MyBase.DiagramSettingsChangedHandler(sender, e)

        Try
            If TypeOf sender Is clsDiagramSettings Then

                Dim settings = CType(sender, clsDiagramSettings)

                Select Case e.PropertyName

                    Case NameOf(settings.MinYAxisLimitSet), NameOf(settings.MinYAxisLimit), NameOf(settings.MaxYAxisLimitSet), NameOf(settings.MaxYAxisLimit)
                        SetLinearYAxisMinMaxValues(settings)
                    Case NameOf(settings.AxisLineColorString)

                End Select
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only LineThickness is handled here. The series is found through the configuration's DKSName,
    ''' and because StairStepSeries derives from LineSeries, both series kinds pass the type check.
    ''' The model is invalidated without a data update because only the stroke changed.
    ''' </summary>
    Protected Overrides Sub DiagramDKPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        MyBase.DiagramDKPropertyChangedHandler(sender, e)

        Try
            If TypeOf sender Is clsDiagramDataKonfig Then

                Dim diagdk = CType(sender, clsDiagramDataKonfig)
                Dim dk_sname = diagdk.DKSName

                Select Case e.PropertyName

                    Case NameOf(diagdk.LineThickness)

                        Dim LineThickness = diagdk.LineThickness
                        Dim DiagramSeriesWrapper As clsDiagramSeriesWrapper
                        Dim mySeries As OxyPlot.Series.Series

                        If DiagramSeries.ContainsKey(dk_sname) Then
                            DiagramSeriesWrapper = DiagramSeries(dk_sname)
                            mySeries = DiagramSeriesWrapper.Series
                            If DiagramSeriesWrapper IsNot Nothing Then
                                If TypeOf mySeries Is LineSeries Then
                                    Dim myLineSeries = CType(mySeries, LineSeries)
                                    myLineSeries.StrokeThickness = LineThickness
                                    InvalidateModel(False)
                                End If
                            End If
                        End If
                End Select
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Protected Overrides Sub ChangeSeriesColor(seriesWrapper As clsDiagramSeriesWrapper, colorString As String)
        MyBase.ChangeSeriesColor(seriesWrapper, colorString)

        ' A null or whitespace color string leaves the current line color unchanged, even though
        ' the base class has already processed the change.
        Dim mySeries = GetSeries(Of LineSeries)(seriesWrapper)

        If mySeries IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(colorString) Then
            mySeries.Color = ColorParser.ParseStringColorToOxyColor(colorString)
        End If
    End Sub

    ''' <summary>
    ''' Only Ellipse highlight items, as created in AddSeries, are recolored; a null wrapper or any
    ''' other element type is ignored.
    ''' </summary>
    Protected Overrides Sub ChangeHighlightItemColor(seriesWrapper As clsDiagramSeriesWrapper, colorBrush As SolidColorBrush)
        If seriesWrapper Is Nothing Then Return
        Dim highlightItem = seriesWrapper.HighlightItem
        If TypeOf highlightItem IsNot Ellipse Then Return
        Dim myEllipse = CType(highlightItem, Ellipse)
        myEllipse.Fill = colorBrush
    End Sub

    ''' <summary>
    ''' Expects a wrapper that holds a series. Hiding only toggles IsVisible, so the series keeps
    ''' its data and can be shown again without reloading.
    ''' </summary>
    Protected Overrides Sub SwitchSeriesVisibility(seriesWrapper As clsDiagramSeriesWrapper, isHidden As Boolean)
        MyBase.SwitchSeriesVisibility(seriesWrapper, isHidden)

        seriesWrapper.Series.IsVisible = Not isHidden

        InvalidateModel(True)
    End Sub

    Public Overrides Sub UpdateDateLimits()
        MyBase.UpdateDateLimits()
    End Sub

    ''' <summary>
    ''' Runs after the base axes are set up and adds the bottom DateTimeAxis. SetAbsoluteMinAndMax
    ''' and IsDataPointVisible only act when the current X axis is a DateTimeAxis. Its visibility
    ''' and text color come from ShowXAxis and FontColorString.
    ''' </summary>
    Public Overrides Sub InitAxes(settings As clsDiagramSettings)
        MyBase.InitAxes(settings)
        Dim ShowXAxis As Boolean = settings.ShowXAxis
        Dim FontColorString = settings.FontColorString

        Dim XValueAxis = New DateTimeAxis With {.Position = AxisPosition.Bottom, .IsAxisVisible = ShowXAxis, .TextColor = ColorParser.ParseStringColorToOxyColor(FontColorString)}
        MyModel.Axes.Add(XValueAxis)
    End Sub

    ''' <summary>
    ''' Builds everything needed for one data configuration: a 14×14 highlight ellipse filled with
    ''' the series color at alpha 128, a series, a legend entry and a wrapper. The wrapper is
    ''' registered under dk.sName, which is the key all later lookups use.
    ''' </summary>
    Public Overrides Sub AddSeries(settings As clsDiagramSettings, diagdk As clsDiagramDataKonfig)
        Dim ColorString = diagdk.DiagramColorString
        Dim dk = diagdk.DK

        Dim HighlightItem = New Ellipse With {.HorizontalAlignment = HorizontalAlignment.Left, .VerticalAlignment = VerticalAlignment.Top, .Height = 14, .Width = 14, .Stroke = Brushes.Black, .Fill = ColorParser.ParseStringColorToBrush(ColorString, CByte(128)), .StrokeThickness = 1, .Visibility = Visibility.Collapsed, .Tag = dk}


        ' An onlyOnChange value of 1 selects a stair-step series, which holds each value until the
        ' next point. Any other value draws straight segments between points.
        Dim NewSeries As LineSeries = If(dk.onlyOnChange = 1, New StairStepSeries(),
            New LineSeries())

        NewSeries.Title = dk.bez
        ' The tracker snaps to real data points instead of interpolated positions along the line.
        NewSeries.CanTrackerInterpolatePoints = False
        NewSeries.Color = ColorParser.ParseStringColorToOxyColor(ColorString)

        NewSeries.StrokeThickness = diagdk.LineThickness

        NewSeries.Tag = dk
        ' Hidden configurations still get a series and a highlight item; they are only made
        ' invisible, so SwitchSeriesVisibility can later toggle them.
        NewSeries.IsVisible = Not diagdk.IsHidden

        Dim LegendEntry = New clsDiagramLegendEntry(diagdk) With {.EntryTextColorBrush = ColorParser.ParseStringColorToBrush(settings.LegendFontColorString)}

        Dim SeriesWrapper = New clsDiagramSeriesWrapper With {.DK = dk, .DKSName = dk.sName, .HighlightItem = HighlightItem, .Series = NewSeries, .LegendEntry = LegendEntry}

        DiagramSeries.Add(SeriesWrapper.DKSName, SeriesWrapper)

        ' The ellipse is placed in the overlay panel, not in the plot. DrawHighlight positions it
        ' through its top-left margin, which is why AddSeries aligns it left and top.
        HighlightElementControl.Children.Add(HighlightItem)
        MyModel.Series.Add(NewSeries)
    End Sub

    Public Overrides Sub UpdateData(Optional dksname As String = Nothing, Optional data As List(Of clsValueDate) = Nothing, Optional appendData As Boolean = False)
        ' An unknown series name or null data returns without any change; the axis bounds are also
        ' left untouched.
        If dksname Is Nothing OrElse Not DiagramSeries.ContainsKey(dksname) OrElse data Is Nothing Then
            Return
        End If

        Dim wrapper As clsDiagramSeriesWrapper = DiagramSeries(dksname)
        Dim mySeries As OxyPlot.Series.Series = wrapper.Series

        ' Only ItemsSeries are updated, because UpdateSeries feeds data through ItemsSource.
        If TypeOf mySeries Is ItemsSeries Then
            UpdateSeries(dksname, mySeries, data)

            ' If there is no data, no highlights exist either, but would otherwise 
            ' point to the position of the last value that had first disappeared
            ' and is now restored.
            RemoveHighlights()

            ' Empty data yields the full DateTime range as a placeholder, unless the settings
            ' override it below. For example, dates from 3 to 7 Jan give bounds of 3 to 7 Jan
            ' before any adjustment.
            Dim minX = If(data.Count > 0, data.Min(Function(x) x.Datum), DateTime.MinValue)
            Dim maxX = If(data.Count > 0, data.Max(Function(x) x.Datum), DateTime.MaxValue)

            AdjustMinAndMaxDatesForSettings(minX, maxX)

            Dim minXConverted = DateTimeAxis.ToDouble(minX)
            Dim maxXConverted = DateTimeAxis.ToDouble(maxX)

            SetAbsoluteMinAndMax(minXConverted, maxXConverted)

            'maybe appending data could trigger zooming feature=>invalidate
            InvalidateModel(True)
        End If
    End Sub

    ''' <summary>
    ''' Updates several series at once and takes the axis bounds across all of them. For example,
    ''' series A spanning 1–5 Jan and series B spanning 3–9 Jan give 1–9 Jan.
    ''' </summary>
    Public Overrides Sub UpdateData(values As Dictionary(Of String, List(Of clsValueDate)))
        ' Sentinels start inverted, so the first real date replaces each of them.
        Dim minDate As DateTime = DateTime.MaxValue
        Dim maxDate As DateTime = DateTime.MinValue

        If values IsNot Nothing Then
            For Each kvp In values
                Dim dksname = kvp.Key
                ' ToList creates a separate list, and UpdateSeries projects from that list rather
                ' than from the caller's.
                Dim dataList = kvp.Value.ToList

                Dim wrapper As clsDiagramSeriesWrapper = DiagramSeries(dksname)

                ' Entries whose wrapper is Nothing are skipped; they affect neither the series nor
                ' the bounds.
                If wrapper Is Nothing Then Continue For

                Dim mySeries As OxyPlot.Series.Series = wrapper.Series

                If mySeries Is Nothing Then Continue For
                UpdateSeries(dksname, mySeries, dataList)

                ' Empty lists still clear their series through UpdateSeries but do not move the
                ' bounds.
                If dataList.Count > 0 Then
                    Dim fistDate = dataList.Min(Function(x) x.Datum)
                    Dim lastDate = dataList.Max(Function(x) x.Datum)

                    If fistDate < minDate Then
                        minDate = fistDate
                    End If

                    If lastDate > maxDate Then
                        maxDate = lastDate
                    End If
                End If
            Next
        End If

        Dim minX As DateTime
        Dim maxX As DateTime

        ' If the sentinels were never replaced, no series had data, and the bounds widen to the
        ' full DateTime range, as in the single-series overload.
        If minDate = DateTime.MaxValue Then
            minX = DateTime.MinValue
        Else
            minX = minDate
        End If

        If maxDate = DateTime.MinValue Then
            maxX = DateTime.MaxValue
        Else
            maxX = maxDate
        End If

        ' The summary log entry is written only for the debugger build setting.
        If values IsNot Nothing AndAlso AppSettings._DebuggerVersion Then
            Dim msg2 = String.Format(SiMon_Languages.Resources.line_chart_updated, NameOf(LineChart), values.Keys.Count, minX, maxX)
            Logging.LogInfo(msg2)
        End If

        AdjustMinAndMaxDatesForSettings(minX, maxX)

        Dim minXConverted = DateTimeAxis.ToDouble(minX)
        Dim maxXConverted = DateTimeAxis.ToDouble(maxX)
        SetAbsoluteMinAndMax(minXConverted, maxXConverted)

        'maybe appending data could trigger zooming feature=>invalidate

        InvalidateModel(True)
    End Sub

    ''' <summary>
    ''' Applies the settings to the data-derived bounds in a fixed order. An explicitly set FromDate
    ''' or ToDate replaces each bound on its own, and an enabled overwritten range then replaces
    ''' both bounds, so it takes precedence. Without current settings the bounds are left as passed.
    ''' </summary>
    Private Sub AdjustMinAndMaxDatesForSettings(ByRef minX As DateTime, ByRef maxX As DateTime)
        Dim settings = CurrentSettings

        If settings Is Nothing Then Return

        Dim currentlyShownToDate = settings.ToDate
        Dim currentlyShownFromDate = settings.FromDate


        If settings.FromDateHasBeenSet Then
            minX = currentlyShownFromDate
        End If

        If settings.ToDateHasBeenSet Then
            maxX = currentlyShownToDate
        End If

        If settings.OverwriteFromAndToDateRanges Then
            minX = settings.OverwrittenFromDate
            maxX = settings.OverwrittenToDate
        End If
    End Sub

    ''' <summary>
    '''     For oxyplot to show the items, the ItemsSource must be set
    ''' </summary>
    ''' <param name="dksname"></param>
    ''' <param name="targetSeries"></param>
    ''' <param name="data"></param>
    Private Sub UpdateSeries(dksname As String, targetSeries As OxyPlot.Series.Series, data As List(Of clsValueDate))
        If TypeOf targetSeries Is ItemsSeries Then
            Dim myItemsSeries = CType(targetSeries, ItemsSeries)
            Dim points = data.Select(Function(x)
                                         Dim p = New DataPoint(DateTimeAxis.ToDouble(x.Datum), x.WertNumeric)
                                         Return p
                                     End Function)
            myItemsSeries.ItemsSource = points

            Dim wrapper As clsDiagramSeriesWrapper = Nothing

            If DiagramSeries.TryGetValue(dksname, wrapper) Then
                Dim legendEntry = wrapper.LegendEntry

                If legendEntry IsNot Nothing Then
                    ' The legend entry gets the number of values passed in, which includes values
                    ' outside the visible range.
                    legendEntry.CurrentlyExistingValues = data.Count
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tests only whether the point's X lies within the visible axis range, inclusive at both ends;
    ''' Y is not checked. A non-DateTimeAxis X axis or an exception gives False.
    ''' </summary>
    Protected Overrides Function IsDataPointVisible(dp As DataPoint) As Boolean
        Try
            Dim xAxis = GetCurrentXAxis()

            If TypeOf xAxis Is DateTimeAxis Then

                Dim myDatetimeXAxis = CType(xAxis, DateTimeAxis)

                Dim xIsInBounds = myDatetimeXAxis.ActualMinimum <= dp.X AndAlso dp.X <= myDatetimeXAxis.ActualMaximum

                If xIsInBounds Then
                    Return True
                End If

            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Converts the mouse position to data coordinates, then, for each visible line series, picks
    ''' the point nearest in X and draws its highlight. The legend gets the point's date and value,
    ''' formatted with the default ToString.
    ''' </summary>
    Public Overrides Sub SetHighlights(pos As ScreenPoint)
        MyBase.SetHighlights(pos)
        Dim myMouseDataPoint = InverseTransform(pos)

        Dim nearestSeriesPoint As DataPoint?

        Dim ds = CurrentSettings

        Dim currentDataKonfigs As ObservableCollection(Of clsDiagramDataKonfig) = ds.DatakonfigCollection


        For Each kvp As KeyValuePair(Of String, clsDiagramSeriesWrapper) In DiagramSeries
            Dim itemKeyString = kvp.Key
            Dim seriesWrapper = kvp.Value
            Dim dataSeries = seriesWrapper.Series
            Dim diagramdk = currentDataKonfigs.FirstOrDefault(Function(item) item.DKSName.Equals(itemKeyString))

            ' Series whose configuration is marked hidden are skipped; series without a matching
            ' configuration are still processed.
            If diagramdk IsNot Nothing AndAlso diagramdk.IsHidden Then
                Continue For
            End If

            If TypeOf dataSeries IsNot LineSeries Then
                Continue For
            End If

            Dim myLineSeries = CType(dataSeries, LineSeries)

            ' Only the mouse X is used; the vertical distance between the mouse and the point does
            ' not matter.
            nearestSeriesPoint = GetNearestLineSeriesPointFromX(myLineSeries, myMouseDataPoint.X)

            If Not nearestSeriesPoint.HasValue Then
                Continue For
            End If

            ' A nearest point that has scrolled off the visible X range produces no highlight and
            ' no legend update for that series.
            If Not IsDataPointVisible(nearestSeriesPoint.Value) Then
                Continue For
            End If

            DrawHighlight(seriesWrapper, nearestSeriesPoint)

            Dim dateVal As String = DateTimeAxis.ToDateTime(nearestSeriesPoint.Value.X).ToString()
            Dim wert As String = nearestSeriesPoint.Value.Y.ToString()

            UpdateLegend(seriesWrapper, dateVal, wert)
        Next
    End Sub

    ''' <summary>
    ''' Makes a linear pass over all points, keeping the one closest in X. On a tie the later point
    ''' wins because the comparison is strict: with X = 10 and points at 8 and 12, the point at 12
    ''' is returned. A null series, null source or empty source gives Nothing.
    ''' </summary>
    Private Function GetNearestLineSeriesPointFromX(targetSeries As LineSeries, X As Double) As DataPoint?
        If targetSeries Is Nothing Then Return Nothing

        ' UpdateSeries sets ItemsSource to a sequence of DataPoint, which this cast relies on.
        Dim itemsSource = DirectCast(targetSeries.ItemsSource, IEnumerable(Of DataPoint))

        If itemsSource Is Nothing OrElse Not itemsSource.Any() Then
            Return Nothing
        End If

        Dim nearestPoint As DataPoint = itemsSource.Aggregate(Function(a, b) If(Math.Abs(a.X - X) < Math.Abs(b.X - X), a, b))

        Return nearestPoint
    End Function

    ''' <summary>
    ''' Positions the series' highlight ellipse over a data point once it has been converted to
    ''' pixels. If the pixel falls outside the plot area, the method returns and leaves the ellipse
    ''' as it was.
    ''' </summary>
    Private Sub DrawHighlight(seriesWrapper As clsDiagramSeriesWrapper, dataPoint As DataPoint?)
        If seriesWrapper Is Nothing OrElse Not dataPoint.HasValue Then Return

        Try
            Dim mySeries = seriesWrapper.Series

            If mySeries Is Nothing Then Return

            Dim pointAsPixel = TransformDataPointToScreenPoint(mySeries, dataPoint.Value)

            If Not pointAsPixel.HasValue Then Return

            Dim myPoint = pointAsPixel.Value

            If Not MyModel.PlotArea.Contains(myPoint) Then Return

            Dim highlightItem = seriesWrapper.HighlightItem

            ' The margin centers the ellipse on the point: a point at pixel (100, 50) with a 14×14
            ' ellipse gives a margin of (93, 43).
            highlightItem.Margin = New Thickness(myPoint.X - highlightItem.Width / 2, myPoint.Y - highlightItem.Height / 2, 0, 0)
            highlightItem.Visibility = Visibility.Visible

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing wrapper or for a series that is not a LineSeries; a
    ''' StairStepSeries passes the type check.
    ''' </summary>
    Private Function GetLineSeries(seriesWrapper As clsDiagramSeriesWrapper) As LineSeries
        If seriesWrapper Is Nothing Then Return Nothing

        Dim mySeries = seriesWrapper.Series

        If TypeOf mySeries IsNot LineSeries Then Return Nothing

        Dim myLineSeries = CType(mySeries, LineSeries)
        Return myLineSeries
    End Function

    ''' <summary>
    '''     First defines a start point and current endpoint in screen coordinates
    '''     and draws a selection grid. On mouseup, the actual selection is translated
    '''     to the plotmodel coordinates and applied as a zoom factor.
    '''     If any of the values overlaps the current plotmodel bounds, the zoom factor
    '''     to be applied is adjusted accordingly so the selection matchs to the window's
    '''     edge.
    ''' </summary>
    ''' <param name="e"></param>
    Protected Overrides Sub HandleMouseLeftDown(e As MouseButtonEventArgs)
        Try
            ' Start and end begin at the press point with zero width, so a click without movement
            ' is recognized on release as an empty selection.
            Dim pos = e.GetPosition(PlotGrid)
            _SelectionStartPoint = pos
            _SelectionEndPoint = pos
            SelectionGrid.Margin = New Thickness(pos.X, 20, 0, 20)
            SelectionGrid.Width = 0
            SelectionGrid.Fill = ColorParser.ParseStringColorToBrush("LimeGreen", CByte(128))
            SelectionGrid.Visibility = Visibility.Visible
            _CurrentlySelecting = True

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    '''     Saves a reference to the startpoint for the panning operation
    ''' </summary>
    ''' <param name="e"></param>
    Protected Overrides Sub HandleMouseRightDown(e As MouseButtonEventArgs)
        Try
            ' The movement flag is cleared at every press, so only panning within this drag counts
            ' toward marking the release as handled.
            _MovementDuringPanning = False
            _CurrentlyPanning = True
            _PanningStartPoint = e.GetPosition(PlotGrid)

            RemoveHighlights()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    '''     If the user is panning, the plot area will be shifted accordingly. Otherwise
    '''     the highlights are shown.
    ''' </summary>
    ''' <param name="e"></param>
    Protected Overrides Sub HandleMouseMove(e As MouseEventArgs)
        Try

            ' The navigation line tracks the mouse in every mode. After that exactly one branch
            ' runs: selection first, then panning, otherwise highlights.
            Dim pos = e.GetPosition(PlotGrid)

            NavigationBar.Margin = New Thickness(pos.X, 0, 0, 0)
            NavigationBar.Visibility = Visibility.Visible

            If _CurrentlySelecting Then
                ' Dragging right keeps the left edge at the anchor and grows the width. Dragging
                ' left moves the left edge to the mouse, with the width running back to the
                ' anchor. An equal X leaves the rectangle unchanged.
                If pos.X > _SelectionStartPoint.X Then
                    Dim selectionWidth = pos.X - _SelectionStartPoint.X
                    SelectionGrid.Width = selectionWidth
                ElseIf pos.X < _SelectionStartPoint.X Then
                    SelectionGrid.Margin = New Thickness(pos.X, 20, 0, 20)
                    SelectionGrid.Width = _SelectionStartPoint.X - pos.X
                End If

                _SelectionEndPoint = pos
            ElseIf _CurrentlyPanning Then
                Dim myAxis = GetCurrentXAxis()
                If myAxis Is Nothing Then Return
                ' The offset is the movement since the previous move event, because the start
                ' point is reset afterwards; passing the total offset would pan ever faster.
                Dim offset = pos.X - _PanningStartPoint.X
                myAxis.Pan(offset)
                ' After panning, invalidate the plot view to redraw with the new axis settings
                MyModel.InvalidatePlot(False)
                _PanningStartPoint = pos
                ' Panning changes the visible range, so the scrollbar is recomputed to match it.
                CalculateAndUpdateScrollbarValues()
                _MovementDuringPanning = True
            Else
                Dim myScreenPoint = New ScreenPoint(pos.X, pos.Y)

                SetHighlights(myScreenPoint)
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    '''     If the figure was dragged before, the axes are zoomed into the selected region.
    '''     If not, the selection is discarded.
    ''' </summary>
    ''' <param name="e"></param>
    Protected Overrides Sub HandleMouseLeftUp(e As MouseButtonEventArgs)
        ' Converts both selection ends to X-axis values and zooms to them in ascending order,
        ' whichever way the user dragged. Equal values, as from a click without movement, only
        ' hide the rectangle and end the selection without zooming.
        Try

            If _CurrentlySelecting Then

                Dim xAxis = GetCurrentXAxis()
                Dim yAxis = GetCurrentYAxis()

                Dim startXValue As Double = PointToPlotModelXValue(_SelectionStartPoint, xAxis, yAxis)
                Dim endXValue As Double = PointToPlotModelXValue(_SelectionEndPoint, xAxis, yAxis)

                If startXValue < endXValue Then
                    xAxis.Zoom(startXValue, endXValue)
                    IsCurrentlyZoomed = True
                ElseIf startXValue > endXValue Then
                    xAxis.Zoom(endXValue, startXValue)
                    IsCurrentlyZoomed = True
                Else
                    SelectionGrid.Visibility = Visibility.Collapsed
                    _CurrentlySelecting = False
                    Return
                End If

                MyModel.InvalidatePlot(False)
                CalculateAndUpdateScrollbarValues()

                SelectionGrid.Width = 0
                SelectionGrid.Visibility = Visibility.Collapsed
                _CurrentlySelecting = False
                ' Highlights are removed because their pixel positions no longer match the zoomed
                ' axis.
                RemoveHighlights()
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    '''     On doubleclick, the axes are reset to their original min-max settings to display the entire data set.
    ''' </summary>
    Protected Overrides Sub HandleMouseLeftDouble()
        Try
            ' The leave handling runs first, ending any selection or pan and clearing overlays
            ' before the zoom is reset.
            HandleMouseLeave()
            ResetZoom()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    '''     If the user was panning, the panning starting point is reset.
    ''' </summary>
    ''' <param name="e"></param>
    Protected Overrides Sub HandleMouseRightUp(e As MouseButtonEventArgs)
        ' When the drag actually panned, the release is marked as handled so WPF routing stops
        ' treating it as a plain right click; a click without movement stays unhandled.
        Try
            If _CurrentlyPanning Then
                _CurrentlyPanning = False

                If _MovementDuringPanning Then
                    e.Handled = True
                End If
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    '''     Removes the onscreen coordinates or highlights (if any) if the mouse has left the control
    ''' </summary>
    Protected Overrides Sub HandleMouseLeave()
        ' A selection still in progress is completed as if the button had been released, so
        ' leaving the control mid-drag still zooms. The event argument is Nothing, which
        ' HandleMouseLeftUp does not use.
        Try
            If _CurrentlySelecting Then
                HandleMouseLeftUp(Nothing)
            End If
            _CurrentlyPanning = False
            _CurrentlySelecting = False
            SelectionGrid.Visibility = Visibility.Collapsed
            NavigationBar.Visibility = Visibility.Collapsed
            RemoveHighlights()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    '''     Removes the highlights so the mouse can zoom without all these nasty highlights.
    ''' </summary>
    ''' <param name="e"></param>
    Protected Overrides Sub HandleMouseWheel(e As MouseWheelEventArgs)
        ' The event is forwarded to the plot view, which performs the zoom. The scrollbar is then
        ' recomputed, and a zoom factor other than 1 marks the chart as zoomed.
        Try
            RemoveHighlights()

            'seems like sometimes the plotModel does not receive any MouseWheel events. However, when the PlotView catches the event
            'it zooms correctly and the plotmodel's axes receive the new min and max values
            MainModel_PlotView.RaiseEvent(e)
            Dim zoomFactor = CalculateAndUpdateScrollbarValues()
            IsCurrentlyZoomed = (zoomFactor <> 1)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the zoom factor that was applied to the scrollbar, or -1 when there is no X axis or
    ''' the calculation fails.
    ''' </summary>
    Private Function CalculateAndUpdateScrollbarValues() As Double
        Try
            Dim myAxis = GetCurrentXAxis()
            If myAxis Is Nothing Then Return -1
            Dim zoomFactor As Double = CalculateZoomFactor(myAxis)
            Dim position As Double = CalculatePosition(myAxis)

            UpdateScrollBar(zoomFactor, position)

            Return zoomFactor
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

        Return -1
    End Function

    ''' <summary>
    ''' Returns the visible fraction of the absolute range. For example, absolute 0–100 with visible
    ''' 20–45 gives 25 / 100 = 0.25. Exceptions are logged and rethrown to the caller.
    ''' </summary>
    Private Function CalculateZoomFactor(myAxis As Axis) As Double
        Try
            Dim totalLength As Double = myAxis.AbsoluteMaximum - myAxis.AbsoluteMinimum
            Dim visibleLength As Double = myAxis.ActualMaximum - myAxis.ActualMinimum

            Dim zoomFactor = visibleLength / totalLength

            Return zoomFactor

        Catch ex As Exception
            Logging.LogError(ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the visible window's start as a fraction of the space it can move within. For
    ''' absolute 0–100 and visible 20–45, offset = 0.2, reversedOffset = 0.55 and zoom = 0.25, so
    ''' position = 0.2 / 0.75 ≈ 0.267. A position of 0 means the window sits at the start and 1 at
    ''' the end.
    ''' </summary>
    Private Function CalculatePosition(myAxis As Axis) As Double
        Try
            Dim totalLength As Double = myAxis.AbsoluteMaximum - myAxis.AbsoluteMinimum

            ' Define an acceptable tolerance for floating point comparison
            Dim tolerance As Double = 0.0

            If System.Math.Abs(myAxis.ActualMinimum - myAxis.AbsoluteMinimum) < tolerance Then

                Return 0 ' Position is at the start
            ElseIf System.Math.Abs(myAxis.ActualMaximum - myAxis.AbsoluteMaximum) < tolerance Then

                Return 1 ' Position is at the end
            Else
                Dim offset As Double = (myAxis.ActualMinimum - myAxis.AbsoluteMinimum) / totalLength
                Dim reversedOffset = (myAxis.AbsoluteMaximum - myAxis.ActualMaximum) / totalLength
                Dim zoomFactor = 1 - reversedOffset - offset
                Dim position = offset / (1 - zoomFactor)
                ' Position is somewhere in the middle
                Return position
            End If

        Catch ex As Exception
            Logging.LogError(ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Converts the visible fraction into the scrollbar's ViewportSize as z / (1 − z); for example,
    ''' 0.25 gives 1/3. A negative factor collapses the thumb to 0. A factor of zero or at least one
    ''' sets Double.MaxValue, which fills the track, and the value is updated only in the partially
    ''' zoomed case.
    ''' </summary>
    Private Sub UpdateScrollBar(zoomFactor As Double, position As Double)
        Try
            If zoomFactor < 0 Then
                OxyPlot_ScrollBar.ViewportSize = 0
            ElseIf 0 < zoomFactor AndAlso zoomFactor < 1 Then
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
    '''     Actually zooms to the new start and end values calculated
    '''     from the position and zoom factor provided by the scrollbar change event args
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub OxyPlot_ScrollBar_Scroll(sender As Object, e As ScrollEventArgs)
        ' Inverts CalculatePosition while keeping the current zoom. With position ≈ 0.267 and zoom
        ' 0.25 on absolute 0–100, the start is 100 × 0.267 × 0.75 = 20 and the length is 25, so
        ' the axis shows 20–45.
        Try
            Dim myAxis = GetCurrentXAxis()
            If myAxis Is Nothing Then Return

            Dim position As Double = e.NewValue

            Dim zoomFactor = CalculateZoomFactor(myAxis)
            Dim totalLength As Double = myAxis.AbsoluteMaximum - myAxis.AbsoluteMinimum
            Dim reversedOffset = position - (position * zoomFactor)
            Dim end0 As Double = totalLength * reversedOffset + myAxis.AbsoluteMinimum
            Dim length As Double = totalLength * zoomFactor

            myAxis.Zoom(end0, length + end0)

            MyModel.InvalidatePlot(False)


        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the X axis' absolute bounds from converted dates. A missing bound becomes the matching
    ''' DateTime extreme, and both bounds being zero or min ≥ max falls back to the full DateTime
    ''' range. For example, a single timestamp for both bounds widens to the full range.
    ''' </summary>
    Private Sub SetAbsoluteMinAndMax(newMinNullable As Double?, newMaxNullable As Double?, Optional forceRefresh As Boolean = False)
        Try
            If newMinNullable Is Nothing Then newMinNullable = DateTimeAxis.ToDouble(DateTime.MinValue)
            If newMaxNullable Is Nothing Then newMaxNullable = DateTimeAxis.ToDouble(DateTime.MaxValue)

            Dim newMin = CDbl(newMinNullable)
            Dim newMax = CDbl(newMaxNullable)

            If (newMin = 0 AndAlso newMax = 0) OrElse newMin >= newMax Then
                newMin = DateTimeAxis.ToDouble(DateTime.MinValue)
                newMax = DateTimeAxis.ToDouble(DateTime.MaxValue)
            End If

            If MyModel Is Nothing OrElse MyModel.Axes Is Nothing Then
                Return
            End If

            If MyModel.Axes.Count = 0 Then Return
            Dim xAxis = GetCurrentXAxis()

            If Not TypeOf xAxis Is DateTimeAxis Then Return

            Dim myDatetimeXAxis = DirectCast(xAxis, DateTimeAxis)

            ' The axis change is queued on the dispatcher. The absolute bounds are always updated,
            ' but the visible range is reset only when the user has not zoomed or a refresh is
            ' forced, so data refreshes keep a user's zoom.
            Application.Current.Dispatcher.BeginInvoke(Sub()
                                                           myDatetimeXAxis.AbsoluteMaximum = newMax
                                                           myDatetimeXAxis.AbsoluteMinimum = newMin
                                                           If Not IsCurrentlyZoomed OrElse forceRefresh Then
                                                               myDatetimeXAxis.Zoom(newMin, newMax)
                                                               InvalidateModel(True)
                                                           End If
                                                       End Sub)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Zooms back to the settings' date range rather than to the data extent, and uses the
    ''' overwritten range when it is enabled. It then redraws, realigns the scrollbar and clears the
    ''' zoomed flag, so later data updates may reset the visible range again.
    ''' </summary>
    Private Sub ResetZoom()
        Try
            Dim xAxis = GetCurrentXAxis()
            Dim currentDiagramSettings As clsDiagramSettings = CurrentSettings
            Dim currentlyShownFromDate = currentDiagramSettings.FromDate
            Dim currentlyShownToDate = currentDiagramSettings.ToDate

            If currentDiagramSettings.OverwriteFromAndToDateRanges Then
                currentlyShownFromDate = currentDiagramSettings.OverwrittenFromDate
                currentlyShownToDate = currentDiagramSettings.OverwrittenToDate
            End If

            xAxis.Zoom(DateTimeAxis.ToDouble(currentlyShownFromDate), DateTimeAxis.ToDouble(currentlyShownToDate))
            InvalidateModel(True)
            CalculateAndUpdateScrollbarValues()
            IsCurrentlyZoomed = False
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region

End Class
