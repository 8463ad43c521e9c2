' Shows the diagram's data sources as slices of one OxyPlot pie and keeps those slices and the
' legend in step with each source's latest value. BeforeBaseInit must run before AddSeries,
' because it creates the single PieSeries that every slice is added to. Each source's current
' slice is stored in a dictionary guarded by a lock. UpdateSlice builds a fresh slice, replaces
' the stored one and then calls Redraw, which rebuilds the series from the visible entries. Color
' changes, visibility switches and data updates all go through UpdateSlice.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Windows
Imports System.Windows.Threading
Imports OxyPlot
Imports OxyPlot.Series
Imports PelroVan.WPF.Business
Imports SiMon_Classes

Public Class PieChart
    Inherits DiagramBase
    ''' <summary>
    ''' The only series in the model; all slices of every data source live in it.
    ''' </summary>
    Private _PieSeries As PieSeries
    ''' <summary>
    ''' One current slice per data source. It is read and written only inside SyncLock on the lock
    ''' below, and callers copy out what they need before working outside the lock.
    ''' </summary>
    Private _PieSliceCollection As New Dictionary(Of clsDiagramDataKonfig, PieSlice)
    Private _PieSliceCollectionLock As New Object

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub

    Public Overrides Sub Init(settings As clsDiagramSettings)
        MyBase.Init(settings)

    End Sub

    Public Overrides Sub BeforeBaseInit(settings As clsDiagramSettings)
        MyBase.BeforeBaseInit(settings)


        ' A full circle starting at angle 0 with no hole (InnerDiameter 0), so the chart is a
        ' plain pie rather than a ring.
        _PieSeries = New PieSeries() With {.StrokeThickness = 2, .AngleSpan = 360, .StartAngle = 0, .InnerDiameter = 0, .InsideLabelPosition = 0.8}
        MyModel.Series.Add(_PieSeries)

    End Sub


    ''' <summary>
    ''' Does nothing and does not call the base version, so no axes are set up for the pie.
    ''' </summary>
    Public Overrides Sub InitAxes(settings As clsDiagramSettings)


    End Sub

    Public Overrides Sub AddSeries(settings As clsDiagramSettings, diagdk As clsDiagramDataKonfig)
        MyBase.AddSeries(settings, diagdk)

        Dim dk As clsDataKonfig = diagdk.DK
        Dim sname As String = diagdk.DKSName

        Dim currentSlice As PieSlice = CreatePieSlice(diagdk)

        ' The legend starts with the source's last update time as X and its last value as Y.
        Dim legendEntry As New clsDiagramLegendEntry(diagdk) With {.EntryTextColorBrush = ColorParser.ParseStringColorToBrush(settings.LegendFontColorString, Nothing), .X = dk.lastvalueupdate(True, 1).ToString, .Y = dk.LastValue}
        Dim newSeriesEntry As New clsDiagramSeriesWrapper With {.DK = dk, .DKSName = sname, .Series = _PieSeries, .LegendEntry = legendEntry}
        DiagramSeries.Add(sname, newSeriesEntry)

        SyncLock _PieSliceCollectionLock
            ' Dictionary.Add throws ArgumentException if the same data source is added twice.
            _PieSliceCollection.Add(diagdk, currentSlice)
        End SyncLock

        ' The slice is added even when the source is hidden; its value is then 0, and the next
        ' Redraw leaves it out.
        _PieSeries.Slices.Add(currentSlice)

    End Sub

    Private Function CreatePieSlice(diagdk As clsDiagramDataKonfig) As PieSlice
        Dim colorstring As String = diagdk.DiagramColorString

        Dim dkValueD As Double? = GetDKLastValueAsDouble(diagdk.DK)


        ' The slice value is the last value when one exists and the source is visible, otherwise
        ' 0. For example, a last value of 12.5 gives 12.5 while visible and 0 once hidden. A new
        ' slice is built on every call instead of changing the old one.
        Dim currentSlice As New PieSlice(diagdk.DKSName, If(Not dkValueD Is Nothing AndAlso Not diagdk.IsHidden, dkValueD.Value, 0)) With {.Fill = ColorParser.ParseStringColorToOxyColor(colorstring)}
        Return currentSlice
    End Function


    Public Overrides Sub SetHighlights(pos As ScreenPoint)
        MyBase.SetHighlights(pos)
    End Sub

    Public Overrides Sub UpdateData(Optional dksname As String = Nothing, Optional data As List(Of clsValueDate) = Nothing, Optional appendData As Boolean = False)
        MyBase.UpdateData(dksname, data, appendData)

        If dksname Is Nothing Then
            'update all slices
            Dim diagdks As New List(Of clsDiagramDataKonfig)

            ' Copies the keys under the lock so UpdateSlice, which takes the same lock, can run
            ' afterwards. Each UpdateSlice redraws, so updating N sources redraws N times.
            SyncLock _PieSliceCollectionLock
                diagdks.AddRange(_PieSliceCollection.Keys)
            End SyncLock

            For Each diagdk As clsDiagramDataKonfig In diagdks
                UpdateSlice(diagdk.DKSName)
            Next
        Else
            UpdateSlice(dksname)
        End If

    End Sub

    Private Sub UpdateSlice(dksname As String)

        Dim diagdk As clsDiagramDataKonfig = Nothing

        SyncLock _PieSliceCollectionLock
            ' Finds the source by name; an unknown name ends the update without changes.
            diagdk = _PieSliceCollection.Keys.FirstOrDefault(Function(x) x.DKSName.Equals(dksname))
        End SyncLock
        If diagdk Is Nothing Then
            Exit Sub
        End If

        Dim dk As clsDataKonfig = diagdk.DK

        Dim diagdkValueDateString As String = dk.lastvalueupdate(True, 1).ToString
        Dim dkValueD As Double? = GetDKLastValueAsDouble(dk)

        Dim currentSlice As PieSlice = CreatePieSlice(diagdk)
        If currentSlice Is Nothing Then
            Exit Sub
        End If

        SyncLock _PieSliceCollectionLock
            _PieSliceCollection(diagdk) = currentSlice
        End SyncLock

        'Updating legend
        Dim newSeriesEntry As clsDiagramSeriesWrapper = DiagramSeries(dksname)
        ' When the source has no numeric value, the Nullable's ToString gives an empty string for
        ' the legend.
        UpdateLegend(newSeriesEntry, diagdkValueDateString, dkValueD.ToString())

        Redraw()
    End Sub

    Private Sub Redraw()
        ' Rebuilds the series from scratch so that replaced slices and newly hidden sources drop
        ' out.
        _PieSeries.Slices.Clear()

        Dim templst As New List(Of PieSlice)
        SyncLock _PieSliceCollectionLock
            templst.AddRange(_PieSliceCollection.Where(Function(x) Not x.Key.IsHidden).Select(Function(x) x.Value))
        End SyncLock
        For Each piesl As PieSlice In templst
            _PieSeries.Slices.Add(piesl)
        Next

        InvalidateModel(True)
    End Sub

    Protected Overrides Sub DiagramSettingsChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        MyBase.DiagramSettingsChangedHandler(sender, e)


    End Sub

    Protected Overrides Sub DiagramDKPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        MyBase.DiagramDKPropertyChangedHandler(sender, e)


    End Sub

    Protected Overrides Sub ChangeSeriesColor(seriesWrapper As clsDiagramSeriesWrapper, colorString As String)
        MyBase.ChangeSeriesColor(seriesWrapper, colorString)

        ' The new color reaches the chart because CreatePieSlice reads it again when the slice is
        ' rebuilt.
        UpdateSlice(seriesWrapper.DKSName)

    End Sub

    Public Overrides Sub InvalidatePlotView(Optional updateData As Boolean = True)
        MyBase.InvalidatePlotView(updateData)
        ' BeginInvoke queues the redraw on the application's UI thread and returns at once, so
        ' this can be called from other threads.
        Application.Current.Dispatcher.BeginInvoke(Sub()
                                                       MainModel_PlotView.InvalidatePlot(updateData)
                                                   End Sub)
    End Sub

    Protected Overrides Sub SwitchSeriesVisibility(seriesWrapper As clsDiagramSeriesWrapper, isHidden As Boolean)

        MyBase.SwitchSeriesVisibility(seriesWrapper, isHidden)

        ' Rebuilding picks up the new hidden state, which gives value 0 and exclusion in Redraw.
        UpdateSlice(seriesWrapper.DKSName)

    End Sub

    Protected Overrides Sub ChangeHighlightItemColor(seriesWrapper As clsDiagramSeriesWrapper, colorBrush As Media.SolidColorBrush)

        MyBase.ChangeHighlightItemColor(seriesWrapper, colorBrush)


    End Sub


    Protected Overrides Function IsDataPointVisible(dp As DataPoint) As Boolean
        Dim retval As Boolean = MyBase.IsDataPointVisible(dp)


        Return retval
    End Function


End Class
