' Draws a column chart with one column per data configuration, each placed in its own category on
' a bottom category axis. AddSeries registers a wrapper per configuration in the shared
' DiagramSeries map and adds its column series and a hidden highlight rectangle. UpdateData then
' rebuilds every column: CreateColumnChartCategories numbers the distinct configuration names, and
' UpdateColumnChartValues binds those names to the axis and gives each series one ColumnItem at
' its category index. Color, visibility and Y-limit changes are applied to the existing series in
' place, and the plot is redrawn on the UI dispatcher.
Imports OxyPlot
Imports OxyPlot.Wpf
Imports OxyPlot.Series
Imports System.Windows
Imports System.Windows.Shapes
Imports OxyPlot.Axes

''' <summary>
''' A bar chart specialisation of DiagramBase whose X axis shows one category per observed
''' configuration rather than a time range.
''' </summary>
Public Class BarChart
    Inherits DiagramBase

#Region "Private properties"
    Private ReadOnly _CurrentCategories As List(Of String)
    Private ReadOnly _ColumnSeriesList As List(Of ColumnSeriesWrapper)
    Private ReadOnly _BarChartLabelAmount As Integer

#End Region


#Region "Overrides"

    Public Sub New()
        Me._ColumnSeriesList = New List(Of ColumnSeriesWrapper)
        Me._BarChartLabelAmount = 5
        InitializeComponent()
    End Sub

    Public Overrides Sub Init(settings As clsDiagramSettings)
        MyBase.Init(settings)
    End Sub

    ''' <summary>
    ''' Adds a bottom category axis whose labels are later replaced with configuration names by
    ''' UpdateColumnChartValues.
    ''' </summary>
    Public Overrides Sub InitAxes(settings As clsDiagramSettings)
        MyBase.InitAxes(settings)

        Dim showx As Boolean = settings.ShowXAxis
        Dim fcolor As String = settings.FontColorString

        ' X-Achse
        Dim catAxis As New CategoryAxis() With {
                .Position = AxisPosition.Bottom,
                .IsAxisVisible = showx,
                .IsTickCentered = True
            }
        ' Dafür sorgen,dass X-Achse mindestens 1 Intervall besitzt
        catAxis.ItemsSource = {DateTime.Now.ToString(Me._DateTimeFormat)}.ToList()
        catAxis.TextColor = PelroVan.WPF.Business.ColorParser.ParseStringColorToOxyColor(fcolor)
        ' Lets the view extend one unit left of category 0, so the first column is not clipped at
        ' the edge.
        catAxis.AbsoluteMinimum = -1
        ' in der Regel keine Gitterlinien bei Barcharts
        Me._MyModel.Axes.Add(catAxis)
    End Sub

    ''' <summary>
    ''' Builds the series, legend entry and highlight rectangle for one configuration and registers
    ''' them under the configuration's sName, the key that UpdateData and the category lookup use
    ''' later.
    ''' </summary>
    Public Overrides Sub AddSeries(settings As clsDiagramSettings, diagdk As clsDiagramDataKonfig)
        Dim dk As SiMon_Classes.clsDataKonfig = diagdk.DK
        Dim color As String = diagdk.DiagramColorString

        ' Highlight Recte
        Dim r As New Rectangle
        ' Same color as the column, drawn at alpha 128 so the highlight is half transparent.
        r.Fill = PelroVan.WPF.Business.ColorParser.ParseStringColorToBrush(color, 128)
        r.Tag = dk
        r.HorizontalAlignment = HorizontalAlignment.Left
        r.VerticalAlignment = VerticalAlignment.Top
        ' Aligns the highlight vertically with the current plot area; it stays collapsed until
        ' something makes it visible.
        r.Margin = New Thickness(0, Me.MyModel.PlotArea.Top, 0, 0)
        r.Height = Me.MyModel.PlotArea.Height
        r.Visibility = Visibility.Collapsed

        ' Serie definieren
        Dim cs As New ColumnSeries With {
                    .Title = dk.bez,
                    .FillColor = PelroVan.WPF.Business.ColorParser.ParseStringColorToOxyColor(color),
                    .Tag = dk,
                    .IsVisible = Not diagdk.IsHidden
                   }

        Dim ml As New clsDiagramLegendEntry(diagdk) With {.EntryTextColorBrush = PelroVan.WPF.Business.ColorParser.ParseStringColorToBrush(settings.LegendFontColorString)}
        ' The legend starts with the last update time and last value, and is refreshed by
        ' UpdateLegend on each data update.
        ml.X = dk.lastvalueupdate(True, 1).ToString
        ml.Y = dk.LastValue

        Dim seriesWrapper As New clsDiagramSeriesWrapper With {
            .DK = dk,
            .DKSName = dk.sName,
            .HighlightItem = r,
            .Series = cs,
            .LegendEntry = ml
        }

        Me.DiagramSeries.Add(seriesWrapper.DKSName, seriesWrapper)

        Me.MyModel.Series.Add(cs)

        ' Highlight-Recte definieren
        Me.HighlightElementControl.Children.Add(r)
    End Sub

    ''' <summary>
    ''' Applies the base color change, then recolors the column fill; a missing series or a blank
    ''' color string leaves the fill unchanged.
    ''' </summary>
    Protected Overrides Sub ChangeSeriesColor(seriesWrapper As clsDiagramSeriesWrapper, colorString As String)
        MyBase.ChangeSeriesColor(seriesWrapper, colorString)

        Dim cs As ColumnSeries = GetSeries(Of ColumnSeries)(seriesWrapper)
        If cs Is Nothing Then
            Exit Sub
        Else
            If String.IsNullOrWhiteSpace(colorString) Then
                Exit Sub
            Else
                cs.FillColor = PelroVan.WPF.Business.ColorParser.ParseStringColorToOxyColor(colorString)
            End If
        End If
    End Sub

    Protected Overrides Sub SwitchSeriesVisibility(seriesWrapper As clsDiagramSeriesWrapper, isHidden As Boolean)
        MyBase.SwitchSeriesVisibility(seriesWrapper, isHidden)

        ' Passing False to InvalidateModel redraws without reloading the column data.
        seriesWrapper.Series.IsVisible = Not isHidden
        InvalidateModel(False)
    End Sub

    ''' <summary>
    ''' Treats a point as visible only when its X index lies in the whole-number category range
    ''' currently shown, e.g. ActualMinimum -0.5 and ActualMaximum 2.5 give categories 0 to 2; a
    ''' non-category axis or any error yields False.
    ''' </summary>
    Protected Overrides Function IsDataPointVisible(dp As DataPoint) As Boolean
        ' Standardmäßig gehen wir davon aus, dass der Punkt NICHT in der aktuellen Achse enthalten ist.
        Try
            ' Aktuell angezeigten Wertebereich der X-Achse ermitteln
            Dim ax = GetCurrentXAxis()
            If TypeOf ax Is CategoryAxis Then
                Dim currentCatAx = CType(ax, CategoryAxis)
                ' Prüfen ob der übergebene DataPoint innerhalb der Achse liegt
                If Math.Ceiling(currentCatAx.ActualMinimum) <= dp.X AndAlso dp.X <= Math.Floor(currentCatAx.ActualMaximum) Then
                    Return True
                End If
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return False
    End Function

    Protected Overrides Sub DiagramSettingsChangedHandler(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        MyBase.DiagramSettingsChangedHandler(sender, e)

        Try
            If Not TypeOf sender Is clsDiagramSettings Then
                Exit Sub
            End If
            Dim settings As clsDiagramSettings = CType(sender, clsDiagramSettings)
            ' Only the Y-axis limit settings are handled here; every other property change is left
            ' to the base handler.
            Select Case e.PropertyName
                Case "MinYAxisLimitSet",
                     "MinYAxisLimit",
                     "MaxYAxisLimitSet",
                     "MaxYAxisLimit"
                    SetLinearYAxisMinMaxValues(settings)
                Case Else
            End Select
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Overrides Sub InvalidatePlotView(Optional updateData As Boolean = True)
        MyBase.InvalidatePlotView(updateData)
        ' Queued on the application dispatcher so the redraw runs on the UI thread even when
        ' called from elsewhere.
        Application.Current.Dispatcher.BeginInvoke(Sub() MainModel_PlotView.InvalidatePlot(updateData))
    End Sub

    Public Overrides Sub UpdateData(Optional dksname As String = Nothing, Optional data As List(Of SiMon_Classes.clsValueDate) = Nothing, Optional appendData As Boolean = False)
        MyBase.UpdateData(dksname, data, appendData)

        ' Wenn der Updateaufruf sich auf einen bestimmten Plot-Wert bezogen hat,
        ' prüfen ob Serie überhaup vorhanden ist
        If Not dksname Is Nothing AndAlso Not DiagramSeries.ContainsKey(dksname) Then
            Exit Sub
        End If

        ' Get all needed information from dictionary and fill series with values
        Me.UpdateColumnChartValues()

        ' Notify model
        InvalidateModel(True)
    End Sub
#End Region

#Region "Publics"
#End Region

#Region "Internals"
    ''' <summary>
    ''' Füllt die Column-Series mit Werten, die die Existenz der X-Achsen-Kategorien benötigt!
    ''' </summary>
    Private Sub UpdateColumnChartValues()
        ' Example: series A, B, C give categories A=0, B=1, C=2; if B's last value is 4.2, B's
        ' series receives ColumnItem(4.2, 1) and is drawn above the second label.
        Try
            ' Ermitteln der einzelnen Kategorien
            Dim categories As Dictionary(Of String, Integer) = Me.CreateColumnChartCategories()
            ' With no registered series there are no categories, so the axis keeps its placeholder
            ' label.
            If categories Is Nothing OrElse Not categories.Any Then
                Exit Sub
            End If

            ' Verfügbare Kategorien als ItemSource an die X-Achse binden => Anzeige in der Caterory-Axis
            Dim ax = GetCurrentXAxis()
            If TypeOf ax Is CategoryAxis = False Then
                Exit Sub
            End If
            Dim catAxis As CategoryAxis = CType(ax, CategoryAxis)
            catAxis.ItemsSource = categories.Select(Function(x) x.Key).ToList

            ' Am Maximum positionieren, so dass Werte von rechts nach links aufgebaut werden, analog zu ALM
            catAxis.AbsoluteMaximum = categories.Count

            For Each dicEntry In Me.DiagramSeries
                Dim diagramSeries = dicEntry.Value
                Dim dk = diagramSeries.DK
                Dim dataKonfigId = dk.sName
                Dim selItem = diagramSeries.Series

                ' Cast to ColumnSeries
                Dim columnSelItem As ColumnSeries = TryCast(selItem, ColumnSeries)
                ' Wrappers whose series is not a ColumnSeries are skipped.
                If columnSelItem Is Nothing Then
                    Continue For
                Else
                    Dim xValString As String = dk.lastvalueupdate(True, 1).ToString
                    Dim yValDouble As Double = 0
                    Dim yVal As Double? = Me.GetDKLastValueAsDouble(dk)
                    ' A configuration without a usable last value keeps its previous column and
                    ' legend text.
                    If Not yVal.HasValue Then
                        Continue For
                    Else
                        yValDouble = yVal.Value
                    End If
                    ' Looked up by sName, which matches the DKSName key given to the wrapper in
                    ' AddSeries.
                    Dim yValInt As Integer = categories(dataKonfigId)
                    Dim cdp As New ColumnItem(yValDouble, yValInt)
                    Dim l As New List(Of ColumnItem) From {cdp}
                    ' Each series holds exactly one item, replaced on every update rather than
                    ' appended.
                    columnSelItem.ItemsSource = l

                    UpdateLegend(diagramSeries, xValString, yValDouble.ToString)
                End If
            Next
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps each distinct configuration name, in DiagramSeries enumeration order, to a zero-based
    ''' index; on error an empty map is returned, which makes UpdateColumnChartValues stop early.
    ''' </summary>
    Private Function CreateColumnChartCategories() As Dictionary(Of String, Integer)
        Try
            Dim dsl = Me.DiagramSeries
            Dim observedDataKonfigsList As List(Of String) = dsl.Select(Function(wrapper) wrapper.Value.DKSName).Distinct.ToList()
            Dim dic = Enumerable.Range(0, observedDataKonfigsList.Count).ToDictionary(Function(index) observedDataKonfigsList(index), Function(index) index)
            Return dic
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return New Dictionary(Of String, Integer)
    End Function

#End Region


End Class
