' Base class for OxyPlot diagram controls, driven by a clsDiagramSettings object and its data
' konfigs. Init builds the PlotModel, calls the BeforeBaseInit hook, creates a left linear Y axis,
' then calls AddSeries for each konfig and subscribes to PropertyChanged on each konfig and on the
' settings. Those handlers turn axis-visibility, color and hidden-state changes into model edits
' followed by a redraw queued on the dispatcher. Series creation, data updates, highlights and
' mouse handling are empty Overridable hooks for subclasses. CleanUp removes the handlers that
' Init added and clears the model, so it relies on CurrentSettings still holding the object passed
' to Init.
Imports OxyPlot
Imports OxyPlot.Axes
Imports OxyPlot.Series
Imports SiMon_Classes
Imports PelroVan.WPF.Business
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports SiMon_Languages.Language

Partial Public Class DiagramBase
    Inherits SimonControlBase

#Region "Fields"
    ''' <summary>
    ''' Two-digit year and 24-hour clock, with a " - " between date and time.
    ''' </summary>
    Protected ReadOnly _DateTimeFormat As String = "dd.MM.yy - HH:mm:ss"
    Protected ReadOnly _HighlightElementCollection As New Dictionary(Of String, FrameworkElement)

    Protected _MyModel As PlotModel
    ''' <summary>
    ''' Keyed by the konfig's DKSName; DiagramDKPropertyChangedHandler looks wrappers up by that
    ''' key.
    ''' </summary>
    Private _DiagramSeries As Dictionary(Of String, clsDiagramSeriesWrapper)
    Private _CurrentSettings As clsDiagramSettings
    Private _HighlightElementControl As Grid
    Private _IsCurrentlyZoomed As Boolean
#End Region

#Region "Properties"
    Public Property MyModel As PlotModel
        Get
            Return Me._MyModel
        End Get
        Set(ByVal value As PlotModel)
            Me._MyModel = value
            Me.RaisePropertyChanged("MyModel")
        End Set
    End Property
    ''' <summary>
    ''' The getter creates an empty dictionary when the field is Nothing. After CleanUp sets it to
    ''' Nothing, the next read returns a fresh empty dictionary instead of Nothing.
    ''' </summary>
    Public Property DiagramSeries As Dictionary(Of String, clsDiagramSeriesWrapper)
        Get
            If _DiagramSeries Is Nothing Then _DiagramSeries = New Dictionary(Of String, clsDiagramSeriesWrapper)
            Return _DiagramSeries
        End Get
        Set(ByVal value As Dictionary(Of String, clsDiagramSeriesWrapper))
            Me._DiagramSeries = value
            Me.RaisePropertyChanged("DiagramSeries")
        End Set
    End Property
    Public Property CurrentSettings As clsDiagramSettings
        Get
            Return Me._CurrentSettings
        End Get
        Set(ByVal value As clsDiagramSettings)
            Me._CurrentSettings = value
            Me.RaisePropertyChanged("CurrentSettings")
        End Set
    End Property
    Public Property HighlightElementControl As Grid
        Get
            If _HighlightElementControl Is Nothing Then _HighlightElementControl = New Grid '-> das Grid vorher erstellen, da die Elemente IMMER vorhanden sein sollen
            Return _HighlightElementControl
        End Get
        Set(ByVal value As Grid)
            Me._HighlightElementControl = value
            Me.RaisePropertyChanged("HighlightElementControl")
        End Set
    End Property
    Public Property IsCurrentlyZoomed As Boolean
        Get
            Return Me._IsCurrentlyZoomed
        End Get
        Set(ByVal value As Boolean)
            Me._IsCurrentlyZoomed = value
            Me.RaisePropertyChanged("IsCurrentlyZoomed")
        End Set
    End Property
#End Region

#Region "Initialize"
    ''' <summary>
    ''' The order matters. CurrentSettings is set first so CleanUp can find the subscribed objects.
    ''' InitModel must run before InitAxes, which dereferences MyModel.Axes. BeforeBaseInit sees a
    ''' model with no axes or series yet. Calling Init twice without CleanUp subscribes the handlers
    ''' twice.
    ''' </summary>
    Public Overridable Sub Init(ByVal settings As clsDiagramSettings)
        Me.CurrentSettings = settings
        Me.InitModel(settings)
        Me.BeforeBaseInit(settings)
        Me.InitAxes(settings)
        For Each dk As clsDiagramDataKonfig In settings.DatakonfigCollection
            Me.AddSeries(settings, dk)
            AddHandler dk.PropertyChanged, AddressOf DiagramDKPropertyChangedHandler
        Next
        AddHandler settings.PropertyChanged, AddressOf DiagramSettingsChangedHandler
    End Sub
    Protected Overridable Sub InitModel(ByVal settings As clsDiagramSettings)
        ' The legend is off and the background is transparent, so the WPF control's own background
        ' shows through the plot.
        Me.MyModel = New PlotModel With
            {
                .IsLegendVisible = False,
                .Background = ColorParser.ColorToOxyColor(Colors.Transparent),
                .TextColor = ColorParser.ParseStringColorToOxyColor(settings.FontColorString),
                .PlotAreaBorderColor = ColorParser.ParseStringColorToOxyColor(settings.AxisLineColorString)
            }
    End Sub
    Public Overridable Sub BeforeBaseInit(ByVal settings As clsDiagramSettings)
    End Sub
    Public Overridable Sub InitAxes(ByVal settings As clsDiagramSettings)
        Dim fontcolor As String = settings.FontColorString
        Dim showyaxis As Boolean = settings.ShowYAxis
        Dim axislinecolor As String = settings.AxisLineColorString
        ' Clearing first stops repeated calls from stacking a second left axis. GetCurrentYAxis
        ' returns only the first axis at the left position.
        Me.MyModel.Axes.Clear()

        '-> Y-Achsenwerte
        Dim yaxisl As New LinearAxis With
            {
                .Position = AxisPosition.Left,
                .IsZoomEnabled = False,
                .IsPanEnabled = False,
                .AxislineStyle = LineStyle.Solid,
                .TextColor = ColorParser.ParseStringColorToOxyColor(fontcolor),
                .AxislineColor = ColorParser.ParseStringColorToOxyColor(axislinecolor),
                .IsAxisVisible = showyaxis
            }
        ' No X axis is created here. GetCurrentXAxis returns Nothing until a subclass adds a
        ' bottom axis, and the X-axis branches of ShowAxis and SetFontColor then do nothing.
        Me.SetLinearYAxisMinMaxValues(yaxisl, settings)
        Me.MyModel.Axes.Add(yaxisl)
    End Sub
    Public Overridable Sub AddSeries(ByVal settings As clsDiagramSettings, ByVal diagdk As clsDiagramDataKonfig)
    End Sub
    Public Overridable Sub SetHighlights(ByVal pos As ScreenPoint)
    End Sub
#End Region

#Region "UpdateData"
    Public Overridable Sub UpdateData(Optional ByVal dksname As String = Nothing, Optional ByVal data As List(Of clsValueDate) = Nothing, Optional ByVal appendData As Boolean = False)
    End Sub
    ''' <summary>
    ''' Multi-series overload keyed by DKSName. Like the single-series overload above, it does
    ''' nothing unless overridden.
    ''' </summary>
    Public Overridable Sub UpdateData(ByVal values As Dictionary(Of String, List(Of clsValueDate)))
    End Sub
#End Region

#Region "Change on the fly"
    ''' <summary>
    ''' Only these four property names cause a change; all others are ignored. Exceptions are logged
    ''' rather than rethrown, because this runs inside the settings object's event raise.
    ''' </summary>
    Protected Overridable Sub DiagramSettingsChangedHandler(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        Try
            If TypeOf (sender) IsNot clsDiagramSettings Then
                Exit Sub
            End If
            Dim settings As clsDiagramSettings = DirectCast(sender, clsDiagramSettings)

            Select Case e.PropertyName
                Case "ShowXAxis"
                    Me.ShowAxis(AxisType.XAxis, settings.ShowXAxis)
                Case "ShowYAxis"
                    Me.ShowAxis(AxisType.YAxis, settings.ShowYAxis)
                Case "AxisLineColorString"
                    Me.SetAxisLineColor(settings.AxisLineColorString)
                Case "FontColorString"
                    Me.SetFontColor(settings.FontColorString)
            End Select
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' An axis type other than X or Y leaves myaxis as Nothing, so the method exits. Also skipping
    ''' when the visibility already matches avoids queuing a needless redraw.
    ''' </summary>
    Protected Overridable Sub ShowAxis(ByVal axisType As AxisType, ByVal showValue As Boolean)
        Dim myaxis As Axis = Nothing
        Select Case axisType
            Case AxisType.XAxis
                myaxis = Me.GetCurrentXAxis
            Case AxisType.YAxis
                myaxis = Me.GetCurrentYAxis
        End Select

        If myaxis Is Nothing OrElse myaxis.IsAxisVisible = showValue Then
            Exit Sub
        End If

        myaxis.IsAxisVisible = showValue
        ' False redraws without asking the series to re-read their data.
        Me.InvalidateModel(False)
    End Sub
    ''' <summary>
    ''' The text color goes on the model and on both axes. An axis-level TextColor would otherwise
    ''' keep the old color from InitAxes.
    ''' </summary>
    Protected Overridable Sub SetFontColor(ByVal colorString As String)
        Dim newcolor As OxyColor = ColorParser.ParseStringColorToOxyColor(colorString)
        Me.MyModel.TextColor = newcolor
        Dim xa As Axis = Me.GetCurrentXAxis
        If xa IsNot Nothing Then
            xa.TextColor = newcolor
        End If
        Dim ya As Axis = Me.GetCurrentYAxis
        If ya IsNot Nothing Then
            ya.TextColor = newcolor
        End If
        ' InvalidatePlotView is empty in this class, so the new color appears on the next redraw
        ' unless a subclass overrides it.
        Me.InvalidatePlotView(False)
    End Sub
    Protected Overridable Sub SetAxisLineColor(ByVal colorString As String)
        Dim newcolor As OxyColor = ColorParser.ParseStringColorToOxyColor(colorString)
        Me.MyModel.PlotAreaBorderColor = newcolor
        Me.InvalidatePlotView(False)
    End Sub
    ''' <summary>
    ''' Indexing DiagramSeries throws KeyNotFoundException when no wrapper is registered under the
    ''' konfig's DKSName. The Catch below logs that instead of propagating it into the konfig's
    ''' event.
    ''' </summary>
    Protected Overridable Sub DiagramDKPropertyChangedHandler(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        Try
            If TypeOf (sender) IsNot clsDiagramDataKonfig Then
                Exit Sub
            End If
            Dim diagdk As clsDiagramDataKonfig = DirectCast(sender, clsDiagramDataKonfig)
            Dim dksname As String = diagdk.DKSName

            Select Case e.PropertyName
                Case "DiagramColorString"
                    Dim wrapper As clsDiagramSeriesWrapper = Me.DiagramSeries(dksname)
                    Me.ChangeColor(wrapper, diagdk.DiagramColorString)
                Case "IsHidden"
                    Dim wrapper As clsDiagramSeriesWrapper = Me.DiagramSeries(dksname)
                    Me.SwitchSeriesVisibility(wrapper, diagdk.IsHidden)
            End Select
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The string is parsed once into a brush for the WPF parts (legend entry and highlight
    ''' element). The series override receives the raw string so it can build its own OxyColor. One
    ''' redraw follows all three updates.
    ''' </summary>
    Protected Sub ChangeColor(ByVal seriesWrapper As clsDiagramSeriesWrapper, ByVal colorString As String)
        If seriesWrapper Is Nothing Then
            Exit Sub
        End If
        Dim colorbrush As SolidColorBrush = ColorParser.ParseStringColorToBrush(colorString)
        Dim entry As clsDiagramLegendEntry = seriesWrapper.LegendEntry
        If entry IsNot Nothing Then entry.EntryBrushColor = colorbrush
        Me.ChangeHighlightItemColor(seriesWrapper, colorbrush)
        Me.ChangeSeriesColor(seriesWrapper, colorString)

        Me.InvalidateModel(False)
    End Sub
    Protected Overridable Sub ChangeSeriesColor(ByVal seriesWrapper As clsDiagramSeriesWrapper, ByVal colorString As String)
    End Sub
    ''' <summary>The wrapper's series as TSeries; Nothing when the wrapper holds none or another kind.</summary>
    Protected Function GetSeries(Of TSeries As OxyPlot.Series.Series)(ByVal seriesWrapper As clsDiagramSeriesWrapper) As TSeries
        Return TryCast(seriesWrapper?.Series, TSeries)
    End Function
    Public Overridable Sub UpdateDateLimits()
    End Sub
    ''' <summary>
    ''' The base class only flags the legend entry; hiding the plotted series itself is left to
    ''' overrides. A Nothing wrapper throws here, and DiagramDKPropertyChangedHandler catches and
    ''' logs it.
    ''' </summary>
    Protected Overridable Sub SwitchSeriesVisibility(ByVal seriesWrapper As clsDiagramSeriesWrapper, ByVal isHidden As Boolean)
        Dim entry As clsDiagramLegendEntry = seriesWrapper.LegendEntry
        If entry IsNot Nothing Then entry.IsCurrentlyHidden = isHidden
    End Sub
    Protected Overridable Sub ChangeHighlightItemColor(ByVal clsDiagramSeriesWrapper As clsDiagramSeriesWrapper, ByVal colorBrush As SolidColorBrush)
    End Sub
    ''' <summary>
    ''' The base class treats no point as visible.
    ''' </summary>
    Protected Overridable Function IsDataPointVisible(ByVal dp As DataPoint) As Boolean
        Return False
    End Function
#End Region

#Region "CleanUp"
    ''' <summary>
    ''' MyModel is dereferenced without a null check, so Init must have run first. RemoveHandler
    ''' needs the same method reference as the AddHandler calls in Init, and it only reaches konfigs
    ''' still in DatakonfigCollection at this point.
    ''' </summary>
    Public Overridable Sub CleanUp()
        Dim mysettings As clsDiagramSettings = Me.CurrentSettings
        If mysettings IsNot Nothing Then
            For Each dk As clsDiagramDataKonfig In mysettings.DatakonfigCollection
                RemoveHandler dk.PropertyChanged, AddressOf DiagramDKPropertyChangedHandler
            Next
            RemoveHandler mysettings.PropertyChanged, AddressOf DiagramSettingsChangedHandler
        End If
        Me.MyModel.Series.Clear()
        Me.MyModel.Axes.Clear()

        ' Clearing before dropping the reference empties the dictionary for anyone else still
        ' holding it.
        Me.DiagramSeries.Clear()
        Me.DiagramSeries = Nothing

        ' The lazy getter never yields Nothing here: it creates a Grid if needed.
        Me.HighlightElementControl.Children.Clear()
        Me.HighlightElementControl = Nothing
    End Sub
#End Region

#Region "Get last values"
    ''' <summary>
    ''' Returns Nothing for a Nothing konfig or for a value type other than bool, integer or
    ''' numeric. Bool and integer values are converted with CDbl.
    ''' </summary>
    Protected Function GetDKLastValueAsDouble(ByVal dk As clsDataKonfig) As Double?
        If dk Is Nothing Then
            Return Nothing
        End If
        Select Case dk.valuetyp
            Case clsDataKonfig.DataKonfigTyp._Bool
                Return CDbl(dk.lastvaluebool(True, 1))
            Case clsDataKonfig.DataKonfigTyp._Integer
                Return CDbl(dk.lastvalueint(True, 1))
            Case clsDataKonfig.DataKonfigTyp._Numeric
                Return dk.lastvaluenumeric(True, 1)
            Case Else
                Return Nothing
        End Select
    End Function
#End Region

#Region "Set min/max limits"
    ''' <summary>
    ''' Reapplies the settings' Y limits to the current left axis and queues a redraw. If that axis
    ''' is missing or not a LinearAxis, the limits are skipped but the redraw is still queued.
    ''' </summary>
    Protected Sub SetLinearYAxisMinMaxValues(ByVal settings As clsDiagramSettings)
        Dim getLinearAxis As Func(Of LinearAxis) = Function()
                                                        Dim currentAxis As Axis = Me.GetCurrentYAxis
                                                        If TypeOf (currentAxis) Is LinearAxis Then
                                                            Return DirectCast(currentAxis, LinearAxis)
                                                        End If
                                                        Return Nothing
                                                    End Function
        Dim linAxis As LinearAxis = getLinearAxis.Invoke()
        Me.SetLinearYAxisMinMaxValues(linAxis, settings)
        Me.InvalidateModel(False)
    End Sub
    ''' <summary>
    ''' A set limit goes into both the absolute and the current bound, so the axis starts at that
    ''' value and zoom or pan cannot go past it. For example, MinYAxisLimitSet with limit 0 pins the
    ''' bottom at 0. An unset limit uses NaN for the current bound, which lets OxyPlot scale from
    ''' the data, and widens the absolute bound to the full Double range.
    ''' </summary>
    Private Sub SetLinearYAxisMinMaxValues(ByVal linearAxis As LinearAxis, ByVal settings As clsDiagramSettings)
        If linearAxis Is Nothing Then
            Exit Sub
        End If

        If settings.MinYAxisLimitSet Then
            linearAxis.AbsoluteMinimum = settings.MinYAxisLimit
            linearAxis.Minimum = settings.MinYAxisLimit
        Else
            linearAxis.AbsoluteMinimum = Double.MinValue
            linearAxis.Minimum = Double.NaN
        End If

        If settings.MaxYAxisLimitSet Then
            linearAxis.AbsoluteMaximum = settings.MaxYAxisLimit
            linearAxis.Maximum = settings.MaxYAxisLimit
        Else
            linearAxis.AbsoluteMaximum = Double.MaxValue
            linearAxis.Maximum = Double.NaN
        End If
    End Sub
#End Region

#Region "InvalidateModel/Plot"
    ''' <summary>
    ''' BeginInvoke queues the work on the UI thread and returns at once, so callers on any thread
    ''' can use this. The null-conditional covers a model that has been removed. Raising MyModel
    ''' afterwards makes bindings pick up the redrawn model.
    ''' </summary>
    Public Sub InvalidateModel(ByVal updateData As Boolean)
        Application.Current.Dispatcher.BeginInvoke(Sub()
                                                       Me.MyModel?.InvalidatePlot(updateData)
                                                       Me.RaisePropertyChanged("MyModel")
                                                   End Sub)
    End Sub

    Public Overridable Sub InvalidatePlotView(Optional updateData As Boolean = True)
    End Sub
#End Region

#Region "Axis/Zoom helper"
    ''' <summary>
    ''' True when the visible range is narrower than the absolute bounds. For example, absolute
    ''' 0..100 with actual 10..100 gives True. When a limit is unset, the absolute bound is
    ''' Double.MinValue or Double.MaxValue, so any finite visible range reports True.
    ''' </summary>
    Protected Function IsAxisZoomed(axis As Axis) As Boolean
        Try
            If axis.AbsoluteMinimum < axis.ActualMinimum OrElse axis.ActualMaximum < axis.AbsoluteMaximum Then
                Return True
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Converts a WPF point to a data X value through both axes. Returns 0 when either axis is
    ''' missing or the transform throws.
    ''' </summary>
    Public Function PointToPlotModelXValue(p As Point, xAxis As Axis, yAxis As Axis) As Double
        Try
            If xAxis Is Nothing OrElse yAxis Is Nothing Then Return 0

            Return xAxis.InverseTransform(p.X, p.Y, yAxis).X
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Only the first element is probed via MoveNext, so the check does not walk the whole source.
    ''' A series that is not an ItemsSeries, or one whose check throws, is reported as empty.
    ''' </summary>
    Protected Function IsSeriesNullOrEmpty(series As OxyPlot.Series.Series) As Boolean
        Try
            If series Is Nothing Then
                Return True
            End If
            If TypeOf (series) Is ItemsSeries Then
                Dim items As ItemsSeries = DirectCast(series, ItemsSeries)
                Return items.ItemsSource Is Nothing OrElse
                       Not items.ItemsSource.GetEnumerator.MoveNext
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Only XYAxisSeries can map data to screen coordinates; any other series kind gives Nothing.
    ''' </summary>
    Protected Function TransformDataPointToScreenPoint(series As OxyPlot.Series.Series, point As DataPoint) As ScreenPoint?
        If TypeOf (series) Is XYAxisSeries Then
            Dim xySeries As XYAxisSeries = DirectCast(series, XYAxisSeries)
            Return xySeries.Transform(point)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps a screen position back to data using the current bottom and left axes.
    ''' </summary>
    Protected Function InverseTransform(pos As ScreenPoint) As DataPoint
        Return Axis.InverseTransform(pos, Me.GetCurrentXAxis, Me.GetCurrentYAxis)
    End Function
    ''' <summary>
    ''' Axes are identified by position only: bottom means X, left means Y. Each lookup returns
    ''' Nothing when no such axis exists.
    ''' </summary>
    Protected Function GetCurrentXAxis() As Axis
        Return Me.MyModel.Axes.FirstOrDefault(Function(currentAxis) currentAxis.Position = AxisPosition.Bottom)
    End Function
    Protected Function GetCurrentYAxis() As Axis
        Return Me.MyModel.Axes.FirstOrDefault(Function(currentAxis) currentAxis.Position = AxisPosition.Left)
    End Function

#End Region

#Region "Highlight"
    ''' <summary>
    ''' A wrapper without a legend entry throws inside the Try, and the exception is logged.
    ''' </summary>
    Protected Sub UpdateLegend(ByVal item As clsDiagramSeriesWrapper, ByVal x As String, ByVal y As String)
        If item Is Nothing Then
            Exit Sub
        End If
        Try
            Dim legendEntry As clsDiagramLegendEntry = item.LegendEntry
            legendEntry.UpdateLegendValues(x, y)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The loop runs on the UI thread over DiagramSeries as it is at that moment. It collapses each
    ''' wrapper's highlight element.
    ''' </summary>
    Protected Sub RemoveHighlights()
        Application.Current.Dispatcher.BeginInvoke(
            Sub()
                For Each kvp As KeyValuePair(Of String, clsDiagramSeriesWrapper) In Me.DiagramSeries
                    Dim wrapper As clsDiagramSeriesWrapper = kvp.Value
                    Dim element As FrameworkElement = wrapper.HighlightItem
                    element.Visibility = Visibility.Collapsed
                Next
            End Sub)
    End Sub
#End Region

#Region "Mouse handling"
    ''' <summary>
    ''' The mouse-catcher events only route to the Overridable Handle* hooks, which are all empty in
    ''' this class.
    ''' </summary>
    Protected Sub MouseCatcher_MouseMove(sender As Object, e As MouseEventArgs)
        Me.HandleMouseMove(e)
    End Sub
    Protected Sub MouseCatcher_MouseWheel(sender As Object, e As MouseWheelEventArgs)
        Me.HandleMouseWheel(e)
    End Sub
    ''' <summary>
    ''' A second press with ClickCount &gt; 1 goes to HandleMouseLeftDouble only. The first press of
    ''' a double click has already gone to HandleMouseLeftDown. Buttons other than left and right
    ''' are ignored.
    ''' </summary>
    Protected Sub MouseCatcher_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then
            If e.ClickCount > 1 Then
                Me.HandleMouseLeftDouble()
            Else
                Me.HandleMouseLeftDown(e)
            End If
        ElseIf e.ChangedButton = MouseButton.Right Then
            Me.HandleMouseRightDown(e)
        End If
    End Sub
    ''' <summary>
    ''' Release events follow the same left/right split as the press events, with no double-click
    ''' case.
    ''' </summary>
    Protected Sub MouseCatcher_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then
            Me.HandleMouseLeftUp(e)
        ElseIf e.ChangedButton = MouseButton.Right Then
            Me.HandleMouseRightUp(e)
        End If
    End Sub
    Protected Sub MouseCatcher_MouseLeave(sender As Object, e As MouseEventArgs)
        Me.HandleMouseLeave()
    End Sub
    Protected Overridable Sub HandleMouseLeftDown(e As MouseButtonEventArgs)
    End Sub
    Protected Overridable Sub HandleMouseRightDown(e As MouseButtonEventArgs)
    End Sub
    Protected Overridable Sub HandleMouseMove(e As MouseEventArgs)
    End Sub
    Protected Overridable Sub HandleMouseLeftUp(e As MouseButtonEventArgs)
    End Sub
    Protected Overridable Sub HandleMouseLeftDouble()
    End Sub
    Protected Overridable Sub HandleMouseRightUp(e As MouseButtonEventArgs)
    End Sub
    Protected Overridable Sub HandleMouseLeave()
    End Sub
    Protected Overridable Sub HandleMouseWheel(e As MouseWheelEventArgs)
    End Sub
#End Region

End Class
