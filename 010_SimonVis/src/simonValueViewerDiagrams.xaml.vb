' Hosts a vertical stack of ScottPlot diagrams, one per entry in Diagrams, built once on the first
' Loaded event from data configs looked up in the cache by name. Each diagram's view model shares
' its events with this control. Mouse moves are fanned out as markers to every diagram. Axis-limit
' changes are copied to the other diagrams that have the same X or Y sync flag. The add button
' fills a list of cached data configs that can be dragged out as a copy. _DiagramViewModels,
' filled during initialization, is the shared state the event handlers read.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives
Imports MahApps.Metro.Controls
Imports CommunityToolkit.Mvvm.Messaging
Imports ScottPlot
Imports ScottPlot.Plottables
Imports SiMon_Classes
Imports SiMon_ValueViewer.Controls.wpf
Imports SiMon_ValueViewer.Controls.wpf.Controls
Imports SiMon_ValueViewer.Controls.wpf.ViewModels
Imports SiMon_ValueViewer.Library
Imports SiMon_ValueViewer.Library.Models
Imports SiMon_ValueViewer.Library.Services
Imports SiMon_ValueViewer.Library.ViewModels.Base
Imports SiMon_ValueViewer.Library.Events


Public Class simonValueViewerDiagrams : Inherits SimonControlBase
#Region "XAML"

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()


        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

#End Region
#Region "Private Members"


    ''' <summary>
    ''' Set after the first Loaded event, so later Loaded events, such as when the control is
    ''' re-shown, do not rebuild the diagrams. It is set even when some diagrams failed, because
    ''' InitializeTab logs errors rather than throwing.
    ''' </summary>
    Private _InitDone As Boolean = False
    ''' <summary>
    ''' A view model is added only after its control is in the panel and its Regenerating call has
    ''' finished. Events it raises before that find no entry here.
    ''' </summary>
    Private _DiagramViewModels As New List(Of ScottPlotControlViewModel)

    ''' <summary>
    ''' Applies the base dark style first, then overrides colors from this control's brushes. The
    ''' data area takes BorderBrush, the figure takes Background, and the axes take Foreground. All
    ''' three brushes must be SolidColorBrush, or the casts throw.
    ''' </summary>
    Private Sub SetPlotStyle(diagViewModel As ScottPlotControlViewModel)
        ScottPlotViewModelBase.SetPlotControlStyle(diagViewModel.PlotControl, "#131519", "#262626",
                                                   "#95b8bf", False, Nothing, Nothing)


        Dim BorderColor = CType(BorderBrush, SolidColorBrush).Color
        Dim BackColor = CType(Background, SolidColorBrush).Color
        Dim ForeColor = CType(Foreground, SolidColorBrush).Color

        ' Each WPF color's alpha, red, green and blue channels are copied into a System.Drawing
        ' color before conversion to a ScottPlot color.
        diagViewModel.PlotControl.Plot.DataBackground.Color = ColorProvider.ConvertDrawingToScottPlot(System.Drawing.Color.FromArgb(BorderColor.A, BorderColor.R, BorderColor.G, BorderColor.B))
        Dim axesColor = ColorProvider.ConvertDrawingToScottPlot(System.Drawing.Color.FromArgb(ForeColor.A, ForeColor.R, ForeColor.G, ForeColor.B))
        Dim figBackColor = ColorProvider.ConvertDrawingToScottPlot(System.Drawing.Color.FromArgb(BackColor.A, BackColor.R, BackColor.G, BackColor.B))

        diagViewModel.PlotControl.Plot.FigureBackground.Color = figBackColor
        diagViewModel.PlotControl.Plot.Axes.Color(axesColor)
        ' Empties the plot control's context menu.
        diagViewModel.PlotControl.Menu.Clear()

        diagViewModel.LegendBackground = figBackColor
        diagViewModel.LegendForeground = ScottPlot.Color.FromHex("#78d7c3")

        diagViewModel.TimeSpanPicker.BackgroundColor = Background
        diagViewModel.TimeSpanPicker.BorderColor = BorderBrush
        diagViewModel.TimeSpanPicker.TextColor = Foreground
        diagViewModel.TimeSpanPicker.ShadowColor = CType(BorderBrush, SolidColorBrush).Color

    End Sub
    ''' <summary>
    ''' Rebuilds the list on each press from AddableDataKonfigs, matching each SName against the
    ''' cache keys. FirstOrDefault on the dictionary yields a default pair with a Nothing value when
    ''' no key matches, so unknown names are skipped. For example, SNames A and B with only A cached
    ''' give a one-item list.
    ''' </summary>
    Private Sub OnAddDkPressed(sender As Object, e As EventArgs)
        DKsListView.Items.Clear()
        For Each adb In AddableDataKonfigs
            Dim dkDb As clsDataKonfig = CacheInstance.NewDKCacheDictionary.
                FirstOrDefault(Function(x) x.Key = adb.SName).Value
            If IsNothing(dkDb) Then
                Continue For
            Else

                DKsListView.Items.Add(dkDb)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Fires from any diagram and moves the marker in every diagram, including the one under the
    ''' mouse.
    ''' </summary>
    Private Sub OnMouseMoved(sender As Object, e As MouseMoveEventArgs)
        'wenn Maus über einer Plot-Area ist und die Maus sich bewegt, dann muss 
        'auf allen anderen Plots ein Cursor erscheinen
        For Each diagViewModel In _DiagramViewModels
            diagViewModel.MoveMarker(e.Cords)
        Next

    End Sub


    ''' <summary>
    ''' Copies the sending plot's new axis limits to the other diagrams. It acts only when there are
    ''' at least two diagrams, the sender is exactly a Plot, and that plot holds a SignalXY, Scatter
    ''' or BarPlot. Exact type checks are used, so derived types do not count.
    ''' </summary>
    Private Sub OnAxesChanged(sender As Object, e As RenderDetails)
        If _DiagramViewModels.Count <= 1 Then Exit Sub
        If sender.GetType IsNot (GetType(Plot)) Then Exit Sub

        Dim sendingPlot As Plot = CType(sender, Plot)
        Dim plottableList = sendingPlot.PlottableList
        If plottableList.Any(Function(x) x.GetType Is (GetType(SignalXY)) _
                             OrElse x.GetType Is (GetType(Scatter)) _
                             OrElse x.GetType Is (GetType(BarPlot))) Then
            Dim limits = sendingPlot.Axes.GetLimits

            ' Finds the view model that owns the sending plot. A plot not yet registered, for
            ' example one still regenerating, yields nothing and no sync happens.
            Dim changedSyncedCharts = From vm In _DiagramViewModels Where (vm.GetType Is (GetType(ScottPlotControlViewModel)) AndAlso vm.PlotControl.Plot.Equals(sendingPlot))

            If changedSyncedCharts.Any Then
                Dim changedChart = changedSyncedCharts.FirstOrDefault
                If IsNothing(changedChart) Then Exit Sub
                'Wie wäre es mit einem Ansatz auf Basis desequenz des diagramm0array, damit die
                'einzelnen diagms über die indexnummer erkannt werden kennen und dann über einen
                'file-masterplan gesteuert abgeglichen werden. Sprich, ich könnte bei jedem 
                'diagramm angeben welches indexdramm im file masterplan (yaml) gerade angezeigt
                'wird(slotint). Der filemasterplan würde dann angeben welche diagrame syncronisiert 
                'bzw. gezeigt werden. Der masterplan wird neu aufgebaut und abgelegt sobald neue 
                'diagramme hinzugefügt, ein diagramm gelöscht, ein tab entfernt oder hinzugefügt wird.
                'Weiters könnte ich anhand des masterplans erkennen und sicherstellen dass möglicherweise
                'doppelte indexzuweisungen nicht berücksichtigt werden beim abgleich der diagramm achsen.
                'Ich kann dann leicht erkennen welche diagramme syncronisiert werden wollen (X oder  Y 
                'achse), allerdings, was wäre wenn ich die neupositionierung des datacursor auch synconisieren möchte?
                'Das spricht für einen ansatz mit dem sender(Plot= Chart(+ggf. Wrapper),
                'Und somit sind alle Änderungen im Datacursor oder der Charts über diesem Ding abräumbar.
                For Each viewModel In _DiagramViewModels
                    If viewModel.GetType IsNot GetType(ScottPlotControlViewModel) Then Continue For

                    Dim diagViewModel As ScottPlotControlViewModel = viewModel

                    If diagViewModel.PlotControl.Plot.Equals(sendingPlot) Then Continue For

                    ' The handler is detached while limits are set, so setting them does not raise
                    ' AxisLimitsChanged back into this method for each target. It is reattached
                    ' afterwards.
                    diagViewModel.PlotControl.Plot.RenderManager.AxisLimitsChanged = Nothing
                    ' X is copied only when both the source and the target are synced on X, and Y
                    ' is handled the same way. Example: A (SyncX) zooms to X 10..20. Target B
                    ' (SyncX) gets 10..20. Target C (no SyncX) keeps its limits but is still
                    ' refreshed.
                    If diagViewModel.IsSynchedX AndAlso changedChart.IsSynchedX Then
                        diagViewModel.PlotControl.Plot.Axes.SetLimitsX(limits.XRange.Min, limits.XRange.Max)
                    End If
                    If diagViewModel.IsSynchedY AndAlso changedChart.IsSynchedY Then
                        diagViewModel.PlotControl.Plot.Axes.SetLimitsY(limits.YRange.Min, limits.YRange.Max)
                    End If

                    diagViewModel.PlotControl.Plot.RenderManager.AxisLimitsChanged = AddressOf OnAxesChanged
                    diagViewModel.RefreshPlot(True)

                Next
            End If

        End If


    End Sub


    ''' <summary>
    ''' Read once, by InitializeTab on the first load. Replacing it later raises PropertyChanged but
    ''' does not rebuild the diagrams.
    ''' </summary>
    Private _Diagrams As ObservableCollection(Of clsValueViewerDiagramConfig) =
        New ObservableCollection(Of clsValueViewerDiagramConfig)
    Public Property Diagrams As ObservableCollection(Of clsValueViewerDiagramConfig)
        Get
            Return _Diagrams
        End Get
        Set(value As ObservableCollection(Of clsValueViewerDiagramConfig))
            _Diagrams = value
            RaisePropertyChanged("Diagrams")
        End Set
    End Property
    ''' <summary>
    ''' Source list for OnAddDkPressed. Each SName must equal a cache key to appear in the list.
    ''' </summary>
    Private _AddableDataKonfigs As ObservableCollection(Of clsDataKonfigIdentifier) =
        New ObservableCollection(Of clsDataKonfigIdentifier)
    Public Property AddableDataKonfigs As ObservableCollection(Of clsDataKonfigIdentifier)
        Get
            Return _AddableDataKonfigs
        End Get
        Set(value As ObservableCollection(Of clsDataKonfigIdentifier))
            _AddableDataKonfigs = value
            RaisePropertyChanged("AddableDataKonfigs")
        End Set
    End Property

    ''' <summary>
    ''' Starts a copy drag of the selected list item while the left button is held. Releasing the
    ''' button resets the flag. A call that finds the flag already set clears it and returns without
    ''' dragging. The flag is set before the blocking DoDragDrop call and cleared after it returns.
    ''' </summary>
    Private Sub Border_MouseMove(sender As Object, e As MouseEventArgs)
        'do the stuff with dragging the data from diag
        If Not (Mouse.LeftButton = MouseButtonState.Pressed) Then
            _CurrentlyDragging = False
            Exit Sub
        End If
        If _CurrentlyDragging Then
            _CurrentlyDragging = False
            Exit Sub
        Else
            _CurrentlyDragging = True

        End If

        If Not IsNothing(DKsListView.SelectedItem) Then
            DragDrop.DoDragDrop(Me, DKsListView.SelectedItem, DragDropEffects.Copy)
        End If
        _CurrentlyDragging = False

    End Sub

    Private _CurrentlyDragging As Boolean = False

#End Region
#Region "Focus"

#End Region
    ''' <summary>
    ''' On the first Loaded event, awaits building the diagrams and then marks initialization done.
    ''' </summary>
    Private Async Sub Control_Loaded(sender As Object, e As RoutedEventArgs)
        If Not _InitDone Then Await InitializeTab()

        _InitDone = True
    End Sub

    ''' <summary>
    ''' Clears the panel and builds one diagram per config entry, in order. An exception stops the
    ''' loop and is logged. Diagrams built before it stay in the panel and in _DiagramViewModels.
    ''' </summary>
    Private Async Function InitializeTab() As Task

        Try
            'destroy diagstackpanel
            DiagStackPanel.Children.Clear()
            For Each diagramDataKonfig In Diagrams
                'First build DiagramData
                Dim diagData As New DiagramData
                Dim diagKs As New List(Of clsDataKonfig)
                ' Resolves each identifier against the cache by SName. Names not found are left
                ' out, so a diagram can end up with fewer data configs than listed, or none.
                For Each adb In diagramDataKonfig.DKs

                    Dim dkDb As clsDataKonfig = CacheInstance.NewDKCacheDictionary.
                        FirstOrDefault(Function(x) x.Key = adb.SName).Value
                    If IsNothing(dkDb) Then
                        Continue For
                    Else
                        diagKs.Add(dkDb)
                    End If
                Next
                diagData.DataKonfigs = New ObservableCollection(Of clsDataKonfig)(diagKs)
                diagData.Title = diagramDataKonfig.Name
                diagData.IsSynchedX = diagramDataKonfig.SyncX
                diagData.IsSynchedY = diagramDataKonfig.SyncY

                ' A new messenger instance per diagram, so messages sent within one diagram's view
                ' model are not received by the others.
                Dim _Messenger = New WeakReferenceMessenger()
                Dim _LanguageProvider As New LanguageProvider

                Dim svViewModel As New ScottPlotControlViewModel(CacheInstance, CacheInstance.WebsocketSender, _Messenger,
                                                             _LanguageProvider, Nothing, Nothing, diagData)

                If Not IsNothing(diagData) Then
                    svViewModel.InitializeFromData(diagData)
                End If
                SetPlotStyle(svViewModel)

                Dim svControl As New ScottPlotControl With {
                    .DataContext = svViewModel,
                    .Foreground = Foreground,
                    .Background = Background,
                    .BorderBrush = BorderBrush
                }
                DiagStackPanel.Children.Add(svControl)
                ' Handlers are wired before Regenerating runs. Axis sync from this plot only takes
                ' effect once the view model is added to _DiagramViewModels after the await.
                AddHandler svViewModel.CustomMouseMove, AddressOf OnMouseMoved
                AddHandler svViewModel.AddDkPressed, AddressOf OnAddDkPressed
                svViewModel.PlotControl.Plot.RenderManager.AxisLimitsChanged = AddressOf OnAxesChanged
                Await svViewModel.Regenerating(True)
                _DiagramViewModels.Add(svViewModel)
            Next
        Catch ex As Exception
            Logging.LogError(ex)
        End Try


    End Function


End Class


''' <summary>
''' Identifies a data config by SName, which both lookups compare with the keys of
''' NewDKCacheDictionary. Description is not read by this control.
''' </summary>
Public Class clsDataKonfigIdentifier
    Public Property SName As String = ""

    Public Property Description As String = ""
End Class
