' Shows a meter analysis chart whose view model is configured from this control's dependency
' properties, its list of meter key pairs and the shared cache. On the first Loaded event,
' InitializeMeterAnalasys builds the view model and a private messenger. It adds the meters found
' in the cache, styles the ScottPlot chart from the control's brushes and binds the result to
' MeterControl. It can then turn the TimePreset entries into dates and add one analysis per meter
' and date. Property-change callbacks do nothing until _InitDone is set, which happens only after
' that initialization has returned.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Media
Imports CommunityToolkit.Mvvm.Messaging
Imports ScottPlot

Imports SiMon_Classes
Imports SiMon_Common.Messages
Imports SiMon_Common.Services.Notifications
Imports SiMon_Common.Interfaces.Services
Imports SiMon_Common.Services
Imports SiMon_Common.ViewModels.Base
Imports SiMon_ValueViewer.Library.Interfaces
Imports SiMon_ValueViewer.Library.Models
Imports SiMon_ValueViewer.Library.Models.Enums
Imports SiMon_ValueViewer.Library.Services
Imports SiMon_ValueViewer.Library.ViewModels
Imports SiMon_ValueViewer.Library.ViewModels.Base
Imports SiMon_ValueViewer.Controls.WPF.ViewModels
Imports SiMon_ValueViewer.Controls.WPF.Controls

Public Class simonValueViewerMeter
    Inherits SimonControlBase

#Region "Fields"

    ''' <summary>
    ''' Stays Nothing until InitializeMeterAnalasys has finished building the view model; the change
    ''' callbacks read it only once _InitDone is True.
    ''' </summary>
    Dim _ViewModel As MeterAnalasysControlViewModel

    ''' <summary>
    ''' Set by Control_Loaded after the awaited initialization returns, even when it ended early or
    ''' logged an exception, so initialization is not started again on a later Loaded event.
    ''' </summary>
    Dim _InitDone As Boolean = False

    ''' <summary>
    ''' Pairs of cache keys: one names the meter's data configuration and the other supplies its
    ''' display name. They are read only during initialization, so entries added after loading add
    ''' no meters.
    ''' </summary>
    Dim _SourceMeterDKs As ObservableCollection(Of clsMeterNameDescriptionPair) = New ObservableCollection(Of clsMeterNameDescriptionPair)

    ''' <summary>
    ''' Derives the chart colours from the control's WPF brushes. Each brush must be a
    ''' SolidColorBrush, because any other brush type makes the cast fail and the caller's catch
    ''' logs it.
    ''' </summary>
    Private Sub SetPlotStyle(meterVM As MeterAnalasysControlViewModel)
        ScottPlotViewModelBase.SetMeterAnalasysPlotStyle(meterVM.PlotControl)
        Dim dataBorderColor = CType(BorderBrush, SolidColorBrush).Color
        Dim dataBackgroundColor = CType(Background, SolidColorBrush).Color
        Dim dataForeoundColor = CType(Foreground, SolidColorBrush).Color
        ' The plot's data area takes the border brush colour, not the background colour.
        meterVM.PlotControl.Plot.DataBackground.Color = ColorProvider.ConvertDrawingToScottPlot(System.Drawing.Color.FromArgb(dataBorderColor.A, dataBorderColor.R, dataBorderColor.G, dataBorderColor.B))
        Dim foreColor = ColorProvider.ConvertDrawingToScottPlot(System.Drawing.Color.FromArgb(dataForeoundColor.A, dataForeoundColor.R, dataForeoundColor.G, dataForeoundColor.B))
        Dim backColor = ColorProvider.ConvertDrawingToScottPlot(System.Drawing.Color.FromArgb(dataBackgroundColor.A, dataBackgroundColor.R, dataBackgroundColor.G, dataBackgroundColor.B))
        meterVM.PlotControl.Plot.FigureBackground.Color = backColor
        meterVM.PlotControl.Plot.Axes.Color(foreColor)
        meterVM.ScottBackground = backColor
        meterVM.ScottForeground = foreColor
        ' Clearing the menu leaves the plot without its context menu.
        meterVM.PlotControl.Menu.Clear()
    End Sub

    ''' <summary>
    ''' Turns one TimePreset entry into a (year, month, day) tuple at the granularity of
    ''' Aggregation, with unused parts left as Nothing. Returns Nothing to skip the entry. Any
    ''' aggregation other than Days, Months, Years or Decades, including the default Minutes, skips
    ''' every entry.
    ''' </summary>
    Private Function GetDateForPresetString(presetString As String) As (Integer?, Integer?, Integer?)?

        Dim modificator As String
        Dim modVal As Integer
        Dim referenceDate As DateTime = DateTime.Now

        ' The match is case-sensitive, so an entry starting with "Current" falls through to the
        ' absolute-number branch and fails to parse.
        If presetString.StartsWith("current") Then
            presetString = presetString.Substring(7)
            ' A bare "current" means now. With Months the result is this year and month with no
            ' day.
            If presetString.IsNullOrEmpty Then
                Select Case Aggregation
                    Case AggregationLevel.Days
                        Return (referenceDate.Year, referenceDate.Month, referenceDate.Day)
                    Case AggregationLevel.Months
                        Return (referenceDate.Year, referenceDate.Month, Nothing)
                    Case AggregationLevel.Years
                        Return (referenceDate.Year, Nothing, Nothing)
                    Case AggregationLevel.Decades
                        Return (referenceDate.Year, Nothing, Nothing)
                    Case Else
                        Return Nothing
                End Select
            End If
            ' Skips one character after "current", the '-' in "current-1", and parses the rest as
            ' the count of units to go back.
            modificator = presetString.Substring(1)
            If modificator.IsNullOrEmpty Then Return Nothing
            ' A non-numeric entry is skipped.
            If Not Integer.TryParse(modificator, modVal) Then Return Nothing
            ' "current-0" is skipped rather than treated as now.
            If modVal = 0 Then Return Nothing

            Select Case Aggregation
                Case AggregationLevel.Days
                    referenceDate = referenceDate.AddDays(-modVal)
                    Return (referenceDate.Year, referenceDate.Month, referenceDate.Day)
                Case AggregationLevel.Months
                    ' AddMonths crosses year boundaries, so "current-1" in January gives December
                    ' of the previous year.
                    referenceDate = referenceDate.AddMonths(-modVal)
                    Return (referenceDate.Year, referenceDate.Month, Nothing)
                Case AggregationLevel.Years
                    referenceDate = referenceDate.AddYears(-modVal)
                    Return (referenceDate.Year, Nothing, Nothing)
                ' Decades shift by tens of years, so "current-1" means the previous decade.
                Case AggregationLevel.Decades
                    ' The year is moved back by ten per unit and is not rounded to the start of a
                    ' decade. For example, "current-2" subtracts 20 years from the current year.
                    referenceDate = referenceDate.AddYears(-modVal * 10)
                    Return (referenceDate.Year, Nothing, Nothing)
                Case Else
                    Return Nothing
            End Select
        End If
        ' A plain number is absolute. For Days it is a day of the current month, for Months a
        ' month of the current year, and for Years and Decades the year itself. Zero, negative and
        ' out-of-range values are skipped, as are entries that are not a number.
        Dim timePeriod As Integer
        If Not Integer.TryParse(presetString, timePeriod) Then Return Nothing
        If Not timePeriod > 0 Then
            Return Nothing
        Else
            Select Case Aggregation
                Case AggregationLevel.Days
                    If timePeriod > 31 Then Return Nothing
                    Return (referenceDate.Year, referenceDate.Month, timePeriod)
                Case AggregationLevel.Months
                    If timePeriod > 12 Then Return Nothing
                    Return (referenceDate.Year, timePeriod, Nothing)
                Case AggregationLevel.Years
                    If timePeriod > 9999 Then Return Nothing
                    Return (timePeriod, Nothing, Nothing)
                Case AggregationLevel.Decades
                    If timePeriod > 9999 Then Return Nothing
                    Return (timePeriod, Nothing, Nothing)
                Case Else
                    Return Nothing
            End Select
        End If
    End Function

    ''' <summary>
    ''' Receives busy messages only from the messenger created in InitializeMeterAnalasys, which is
    ''' handed to the view model. It shows or collapses the overlay and its animation together.
    ''' </summary>
    Private Sub ReceiveBusyMessage(recipient As Object, message As BusyMessage)
        Dim newVisibility As Visibility
        If message.IsBusy Then newVisibility = Visibility.Visible Else newVisibility = Visibility.Collapsed
        BusyGrid.Visibility = newVisibility
        Animation.Visibility = newVisibility
    End Sub


#End Region

#Region "Properties"
    ''' <summary>
    ''' The setter raises a change notification, but meters are built from this collection only
    ''' once, during initialization.
    ''' </summary>
    Public Property SourceMeterDKs As ObservableCollection(Of clsMeterNameDescriptionPair)
        Get
            Return _SourceMeterDKs
        End Get
        Set
            _SourceMeterDKs = Value
            RaisePropertyChanged("SourceMeterDKs")
        End Set
    End Property

#Region "Diagram appearance"
    ''' <summary>
    ''' Defaults to Minutes. GetDateForPresetString does not handle that level, so presets need an
    ''' explicit aggregation.
    ''' </summary>
    Public Shared ReadOnly AggregationProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(Aggregation), GetType(AggregationLevel), GetType(simonValueViewerMeter),
        New FrameworkPropertyMetadata(AggregationLevel.Minutes, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf AggregationChanged)
    )

    Public Property Aggregation As AggregationLevel
        Get
            Return GetValue(AggregationProperty)
        End Get
        Set
            SetValue(AggregationProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' After initialization, the new level is passed to the view model as an Integer. Before that,
    ''' the value only reaches the view model through the DiagramData built at load.
    ''' </summary>
    Private Shared Sub AggregationChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim src = TryCast(d, simonValueViewerMeter)
            If src Is Nothing Then Exit Sub
            If Not src._InitDone Then Exit Sub
            src._ViewModel.SelectedAggregationLevel = CInt(e.NewValue)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly TimePresetProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(TimePreset), GetType(String), GetType(simonValueViewerMeter),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TimePresetChanged)
    )

    ''' <summary>
    ''' relative date to execute: e.g. 'current' or 'current-1' will be evaluated to the selected date minus 1 time unit
    ''' </summary>
    Public Property TimePreset As String
        Get
            Return GetValue(TimePresetProperty)
        End Get
        Set
            SetValue(TimePresetProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Only checks its guards. TimePreset is evaluated once, while the control initializes.
    ''' </summary>
    Private Shared Sub TimePresetChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim src = TryCast(d, simonValueViewerMeter)
            If src Is Nothing Then Exit Sub
            If Not src._InitDone Then Exit Sub
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly TimespanProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(Timespan), GetType(Integer), GetType(simonValueViewerMeter),
        New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TimespanChanged)
    )

    Public Property Timespan As Integer
        Get
            Return GetValue(TimespanProperty)
        End Get
        Set
            SetValue(TimespanProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Sets one view model selection flag per TimeLevel. A value equal to none of the four levels
    ''' clears all of them.
    ''' </summary>
    Private Shared Sub TimespanChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim src = TryCast(d, simonValueViewerMeter)
            If src Is Nothing Then Exit Sub
            If Not src._InitDone Then Exit Sub
            Dim newVal = e.NewValue
            ' e.NewValue is an Object, so the comparison with each TimeLevel value is resolved at
            ' run time.
            src._ViewModel.AllTimeIsSelected = (newVal = CInt(TimeLevel.AllTimes))
            src._ViewModel.YearsIsSelected = (newVal = CInt(TimeLevel.Years))
            src._ViewModel.MonthsIsSelected = (newVal = CInt(TimeLevel.Months))
            src._ViewModel.DaysIsSelected = (newVal = CInt(TimeLevel.Days))
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Defaults to 400. At load it goes into DiagramData.Height; after initialization a change
    ''' resizes the control itself.
    ''' </summary>
    Public Shared ReadOnly DiagramHeightProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(DiagramHeight), GetType(Integer), GetType(simonValueViewerMeter),
        New FrameworkPropertyMetadata(400, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf DiagramHeightChanged)
    )

    Public Property DiagramHeight As Integer
        Get
            Return GetValue(DiagramHeightProperty)
        End Get
        Set
            SetValue(DiagramHeightProperty, Value)
        End Set
    End Property

    Private Shared Sub DiagramHeightChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim src = TryCast(d, simonValueViewerMeter)
            If src Is Nothing Then Exit Sub
            If Not src._InitDone Then Exit Sub
            src.Height = e.NewValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region

#End Region

#Region "Init"

    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    ''' <summary>
    ''' Loaded can fire again when the control is put back into the visual tree; _InitDone stops a
    ''' second initialization after the first has returned.
    ''' </summary>
    Private Async Sub Control_Loaded(sender As Object, e As RoutedEventArgs)
        If Not _InitDone Then
            Await InitializeMeterAnalasys()
            _InitDone = True
        End If
    End Sub

    ''' <summary>
    ''' Order matters. The view model is built, filled with meters, styled and bound before the
    ''' presets are applied, and _ViewModel is assigned so the change callbacks can reach it
    ''' afterwards. Any exception is logged and not rethrown, so a failed load leaves the control
    ''' without a bound view model.
    ''' </summary>
    Private Async Function InitializeMeterAnalasys() As Task
        Try
            ' A private messenger rather than a shared one, so this control reacts only to busy
            ' messages sent through it.
            Dim busymsgRecipient As New WeakReferenceMessenger
            Dim lang As New LanguageProvider
            busymsgRecipient.Register(Of BusyMessage)(Me, AddressOf ReceiveBusyMessage)
            Dim meterVM = New MeterAnalasysControlViewModel(busymsgRecipient, CacheInstance, CacheInstance.WebsocketSender, lang, Nothing, Nothing)
            ' The initial view model state comes from the dependency properties as they stand at
            ' load time.
            Dim meterDia = New DiagramData With {
                .MeterElements = New List(Of MeterBasis),
                .Height = DiagramHeight,
                .AllTimeIsSelected = (Timespan = TimeLevel.AllTimes),
                .YearsIsSelected = (Timespan = TimeLevel.Years),
                .MonthsIsSelected = (Timespan = TimeLevel.Months),
                .DaysIsSelected = (Timespan = TimeLevel.Days),
                .SelectedAggregationLevel = Aggregation
            }
            meterVM.InitializeFromData(meterDia)
            For Each meterDKContainer In SourceMeterDKs
                Dim meterDK As clsDataKonfig = Nothing
                Dim name As String
                ' A meter is added only if its source key is found in the cache; other pairs are
                ' silently skipped.
                If CacheInstance.NewDKCacheDictionary.TryGetValue(meterDKContainer.SourceSName, meterDK) Then
                    Dim descDK As clsDataKonfig = Nothing
                    If CacheInstance.NewDKCacheDictionary.TryGetValue(meterDKContainer.DescriptionSName, descDK) Then
                        ' When the description key is itself a cached configuration, its last
                        ' value becomes the meter's name.
                        meterVM.TryAddMeterAndReturn(meterDK, descDK.LastValue)
                    Else
                        ' Otherwise the name falls back first to the description key text, then to
                        ' the configuration's bez, then to the source key. For example, an empty
                        ' description key and a blank bez give the source key as name.
                        name = meterDKContainer.DescriptionSName
                        If name.IsNullOrWhiteSpace Then name = meterDK.bez
                        If name.IsNullOrWhiteSpace Then name = meterDKContainer.SourceSName
                        meterVM.TryAddMeterAndReturn(meterDK, name)
                    End If
                End If
            Next

            SetPlotStyle(meterVM)

            MeterControl.DataContext = meterVM
            _ViewModel = meterVM


            ' Entries are separated by '|'. An empty preset yields one empty entry that fails to
            ' parse, so it ends in the log message below.
            If TimePreset Is Nothing = False Then
                'determine relevant date 
                Dim allDates As New List(Of (Year As Integer?, Month As Integer?, Day As Integer?))
                Dim date1 As (Year As Integer?, Month As Integer?, Day As Integer?)?
                Dim allPresets = TimePreset.Split("|", StringSplitOptions.None)
                For i As Integer = 0 To allPresets.Length - 1
                    Dim oneEntry = allPresets(i)
                    date1 = GetDateForPresetString(oneEntry)
                    If date1.HasValue = False Then Continue For
                    allDates.Add(date1.Value)
                Next
                ' If no entry gives a date, the method stops here: the left panel stays visible
                ' and the chart is not regenerated.
                If Not allDates.Count > 0 Then
                    Logging.LogInfo("Parsing TimePreset for simonValueViewerMeter was not successful")
                    Exit Function
                End If
                meterVM.ShowLeftPanel = False
                With meterVM
                    ' Adds one analysis per meter and date. For example, two meters with
                    ' "current|current-1" under Years give four analyses, each awaited in turn.
                    For Each meter In .Meters
                        For Each oneDate In allDates
                            Await .AddMeterToAnalasys(meter, oneDate.Year, oneDate.Month, oneDate.Day)
                        Next
                    Next
                End With

                ' Regenerates the chart once, after all analyses have been added.
                Await meterVM.Regenerating(True)
            End If



        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Function

#End Region

End Class
