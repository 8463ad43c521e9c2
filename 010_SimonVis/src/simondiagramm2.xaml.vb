' Builds a line, bar or pie chart from its bound parameters or from a JSON settings file named
' after Filename, shows it in PlotGrid and keeps a legend collection in step with the chart's
' series. On Loaded, settings are derived from the parameters, replaced by the file's settings
' when the file can be read, and passed to CreateAndReplaceDiagram. CreateAndReplaceDiagram tears
' down the previous chart, builds a new DiagramBase, rewires the legend entries and re-subscribes
' with the cache's diagram data storage. The control never fetches data itself: every build,
' settings change, refresh or manual date range raises UpdateDataRangeRequest with the settings
' and an update behaviour, and a listener acts on it. Changes made in the options window or the
' color picker flow through the settings' PropertyChanged into the JSON file and into further
' requests, while the date-picker menu can pin a manual from/to range over the settings' own
' range.
Imports SiMon_Classes
Imports PelroVan.WPF
Imports Newtonsoft.Json
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports ColorPicker

''' <summary>
''' Every property the XAML binds to raises RaisePropertyChanged with its exact name as a string, so
''' renaming a property means updating that string too.
''' </summary>
Public Class simonDiagramm2
    Inherits SimonControlBase


    'Used to show a Progressbar while the Chart is Setting Up
    Private ReadOnly _LoadingControl As New ChartCurrentlyLoadingControl

    'JSON files will not be created if no filename is given!
    Private _FilenameHasBeenSet As Boolean = False

    'Window for displaying the options the see modifiable diagram settings
    Private _OptionWindow As Window

    ''' <summary>
    ''' Toggled only by Ctrl+Alt+Shift+D in the options window; switching it on needs
    ''' VerifyAdministrator to return True, switching it off needs no check.
    ''' </summary>
    Private _DeveloperModeActive As Boolean = False
    Private _HashHasBeenCalculated As Boolean = False
    Private _ParameterDataKonfigHash As Integer

    'Hash is acquired from the DKSettings List when creating the Diagram
    'Used to compare Diagrams in the MdiWindow class
    Private _DiagramHash As Integer

    'Identification used
    Private _Guid As Guid
    'Used to only have to calculate the HashCode once and to persist it until the diagram is changed
    Private _DiagramHashHasBeenCalculated As Boolean

    'Toastmessage to display a message to the user
    Private _ToastMessage As String
    Private _IsToastVisible As Boolean

    'DiagramBase object contains diagram information and data
    Private _CurrentDiagramControl As DiagramBase

    'User-defined Diagram View (Control hosting the Diagram)
    Private _CurrentDiagramView As UserControl = _LoadingControl

    'Holds the settings for all possible setting values
    Private _DiagramSettings As clsDiagramSettings

    'Used to manage the items of the legend (toggle items etc.)
    Private _LegendItemView As ICollectionView

    'Contains variations of the current configurationkeys (DKs)
    'If a change occurs, the Charttype and Label get recalculated
    Private _LegendItems As ObservableCollection(Of clsDiagramLegendEntry)

    'Holds the Value of the Background Color of the Legend
    Private _CurrentLegendBackgroundColor As SolidColorBrush

    ''' <summary>
    ''' Flag to indicate if the MiniMenu is open or not
    ''' </summary>
    Private _IsMiniMenuOpen As Boolean

    ''' <summary>
    ''' Flag to indicate if the Datepicker-Menu is open or not
    ''' </summary>
    Private _IsDatePickerMenuOpen As Boolean

    ''' <summary>
    ''' True from a successful ManualValueRequest_Button_Click until ManualValueReset_Button_Click
    ''' sets it back to False.
    ''' </summary>
    Private _ManualSelectionIsActive As Boolean

    ''' <summary>
    ''' Bound to the from-picker and seeded from settings.FromDate on every rebuild; Nothing while
    ''' the picker is cleared, which the change handler undoes by restoring the settings value.
    ''' </summary>
    Private _DatePickerFromDate As DateTime?

    ''' <summary>
    ''' Counterpart of DatePickerFromDate for the to-picker, seeded from settings.ToDate.
    ''' </summary>
    Private _DatePickerToDate As DateTime?


    ''' <summary>
    ''' Locks any changes made to the DK or L collection
    ''' </summary>
    Public ReadOnly UpdateLock As New Object

    Public Property DataUpdateCancellationTokenSource As CancellationTokenSource

    Private _DataUpdateActive As Boolean
    ''' <summary>
    ''' The only channel through which this control asks for data; the args carry the settings, a
    ''' DiagramDataUpdateBehaviour and optional from/to dates, which are Nothing except for a manual
    ''' range request.
    ''' </summary>
    Public Event UpdateDataRangeRequest As EventHandler(Of DiagramUpdateRequestEventArgs)
#Region "ParameterProperties"                                       'Properties passed by jobOperator
    ''' <summary>
    ''' Entries are matched by DKSName against the cache in InitParameterDKs; entries not in the
    ''' cache are left out of the settings, and the joined DKSNames feed CalculateDiagramHash.
    ''' </summary>
    Private _TargetDataKonfigs As New ObservableCollection(Of clsDiagramDataKonfig)
    ''' <summary>
    ''' Seconds between refreshes; ParseRefreshTimer turns values of 0 or below into no timer at
    ''' all.
    ''' </summary>
    Private _RefreshTimer As Integer
    Private _RefreshBehaviour As RefreshBehaviour = RefreshBehaviour.All
    Private _ShowLiveChanges As Boolean
    ''' <summary>
    ''' Passed unchanged into FromDateString; this control does not interpret the text, and a blank
    ''' value marks the from-date as not set.
    ''' </summary>
    Private _Von As String = "jetzt|-3|minutes"
    Private _Bis As String = "jetzt"
    ''' <summary>
    ''' Names the JSON settings file and is part of the diagram hash; a blank value switches off
    ''' both reading and writing of the file.
    ''' </summary>
    Private _Filename As String
    ''' <summary>
    ''' Matched in ParseDiagramType against the localized line/bar/pie resource strings; blank or
    ''' unmatched text gives a line chart.
    ''' </summary>
    Private _ChartType As String
#End Region

    Private m_FontColor As String

    ''' <summary>
    ''' Settings files live in the subfolder "diagramsettings" below this folder, which
    ''' CheckDiagramSettingsLocation creates on demand.
    ''' </summary>
    Private Shared ReadOnly _SiMonAppDataLocation As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "simon")

    Public Property DiagramHashHasBeenCalculated() As Boolean
        Get
            Return Me._DiagramHashHasBeenCalculated
        End Get
        Private Set(value As Boolean)
            Me._DiagramHashHasBeenCalculated = value
        End Set
    End Property

    Public Property ToastMessage() As String
        Get
            Return Me._ToastMessage
        End Get
        Set(value As String)
            Me._ToastMessage = value
            Me.RaisePropertyChanged("ToastMessage")
        End Set
    End Property

    Public Property IsToastVisible() As Boolean
        Get
            Return Me._IsToastVisible
        End Get
        Set(value As Boolean)
            Me._IsToastVisible = value
            Me.RaisePropertyChanged("IsToastVisible")
        End Set
    End Property

    Public Property Guid() As System.Guid
        Get
            Return Me._Guid
        End Get
        Private Set(value As System.Guid)
            Me._Guid = value
        End Set
    End Property

    Public Property DiagramHash() As Integer
        Get
            Return Me._DiagramHash
        End Get
        Private Set(value As Integer)
            Me._DiagramHash = value
        End Set
    End Property

    ''' <summary>
    ''' Computes once and then keeps returning the stored value, even if the parameters change
    ''' later; Control_Loaded already sets the flag, so after loading this returns the hash taken at
    ''' load time.
    ''' </summary>
    Public Function GetDiagramHash() As Integer
        If Me.DiagramHashHasBeenCalculated = False Then
            Me.DiagramHash = Me.CalculateDiagramHash()
            Me.DiagramHashHasBeenCalculated = True
        End If

        Return Me.DiagramHash
    End Function

    Public Property CurrentDiagramControl() As DiagramBase
        Get
            Return Me._CurrentDiagramControl
        End Get
        Set(value As DiagramBase)
            Me._CurrentDiagramControl = value
            Me.RaisePropertyChanged("CurrentDiagramControl")
        End Set
    End Property

    Public Property CurrentDiagramView() As UserControl
        Get
            Return Me._CurrentDiagramView
        End Get
        Set(value As UserControl)
            Me._CurrentDiagramView = value
            Me.RaisePropertyChanged("CurrentDiagramView")
        End Set
    End Property

    Public Property DiagramSettings() As clsDiagramSettings
        Get
            Return Me._DiagramSettings
        End Get
        Set(value As clsDiagramSettings)
            ' Detaching from the outgoing settings object first keeps a replaced settings object
            ' from still writing the JSON file or raising data requests through this control.
            If Me._DiagramSettings IsNot Nothing Then
                RemoveHandler Me._DiagramSettings.PropertyChanged, AddressOf Me.DiagramSettings_PropertyChangedHandler
            End If

            Me._DiagramSettings = value

            ' Assigning a non-null object writes it to the JSON file straight away (when a
            ' Filename is set); assigning Nothing, as CreateAndReplaceDiagram does mid-rebuild,
            ' only detaches.
            If Me._DiagramSettings IsNot Nothing Then
                AddHandler Me._DiagramSettings.PropertyChanged, AddressOf Me.DiagramSettings_PropertyChangedHandler
                Me.UpdateSettingsFile(value)
            End If

            Me.RaisePropertyChanged("DiagramSettings")
        End Set
    End Property

    Public Property LegendItemView() As ICollectionView
        Get
            Return Me._LegendItemView
        End Get
        Set(value As ICollectionView)
            Me._LegendItemView = value
            Me.RaisePropertyChanged("LegendItemView")
        End Set
    End Property

    Public Property LegendItems() As ObservableCollection(Of clsDiagramLegendEntry)
        Get
            Return Me._LegendItems
        End Get
        Set(value As ObservableCollection(Of clsDiagramLegendEntry))
            Me._LegendItems = value
            Me.RaisePropertyChanged("LegendItems")
        End Set
    End Property

    Public Property CurrentLegendBackgroundColor() As SolidColorBrush
        Get
            Return Me._CurrentLegendBackgroundColor
        End Get
        Set(value As SolidColorBrush)
            Me._CurrentLegendBackgroundColor = value
            Me.RaisePropertyChanged("CurrentLegendBackgroundColor")
        End Set
    End Property

    Public Property IsMiniMenuOpen() As Boolean
        Get
            Return Me._IsMiniMenuOpen
        End Get
        Set(value As Boolean)
            Me._IsMiniMenuOpen = value
            Me.RaisePropertyChanged("IsMiniMenuOpen")
        End Set
    End Property

    Public Property IsDatePickerMenuOpen() As Boolean
        Get
            Return Me._IsDatePickerMenuOpen
        End Get
        Set(value As Boolean)
            Me._IsDatePickerMenuOpen = value
            Me.RaisePropertyChanged("IsDatePickerMenuOpen")
        End Set
    End Property

    Public Property ManualSelectionIsActive() As Boolean
        Get
            Return Me._ManualSelectionIsActive
        End Get
        Set(value As Boolean)
            Me._ManualSelectionIsActive = value
            Me.RaisePropertyChanged("ManualSelectionIsActive")
        End Set
    End Property

    Public Property DatePickerFromDate() As DateTime?
        Get
            Return Me._DatePickerFromDate
        End Get
        Set(value As DateTime?)
            Me._DatePickerFromDate = value
            Me.RaisePropertyChanged("DatePickerFromDate")
        End Set
    End Property

    Public Property DatePickerToDate() As DateTime?
        Get
            Return Me._DatePickerToDate
        End Get
        Set(value As DateTime?)
            Me._DatePickerToDate = value
            Me.RaisePropertyChanged("DatePickerToDate")
        End Set
    End Property

    Public Property DataUpdateActive() As Boolean
        Get
            Return Me._DataUpdateActive
        End Get
        Set(value As Boolean)
            Me._DataUpdateActive = value
            Me.RaisePropertyChanged("DataUpdateActive")
        End Set
    End Property

    ''' <summary>
    ''' LegendItemView is the default view over this one collection instance;
    ''' CreateAndReplaceDiagram clears and refills it instead of replacing it, so the view stays
    ''' attached, whereas assigning a new LegendItems would need a new view as well.
    ''' </summary>
    Public Sub New()

        ' Initialize the diagram Component
        InitializeComponent()

        ' Initialize the collection
        Me.LegendItems = New ObservableCollection(Of clsDiagramLegendEntry)

        ' Initialize the view
        Me.LegendItemView = CollectionViewSource.GetDefaultView(Me.LegendItems)

    End Sub

    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs) Handles Control.Loaded

        Try
            ' Preview mode leaves the control without a Guid, settings or chart.
            If Me.IsPreviewView Then
                'Do not draw the actual Diagram when only in preview mode
                Exit Try
            End If

            'Create GUID for this Window
            Me.Guid = Guid.NewGuid

            'Write trace
            Dim strMessage = SiMon_Languages.Resources.loading_diagram
            Dim FINALmessage As String = String.Format(strMessage, Me.Guid)
            Trace.WriteLine(FINALmessage)


            'Try to read the Settings File 
            Dim DiagramSettingsFromFile As clsDiagramSettings = Nothing
            'Get the Settings as provided in the Script-File
            Dim DiagramSettingsFromScriptFile As clsDiagramSettings = Me.EvaluateParameterSettings
            ' EvaluateParameterSettings returns Nothing only when it threw; no chart is built in
            ' that case, even if a settings file exists.
            If DiagramSettingsFromScriptFile Is Nothing Then
                Exit Try
            End If

            'Check if the Filename has been set
            Me._FilenameHasBeenSet = Not String.IsNullOrWhiteSpace(Me.Filename)

            ' The Boolean result is not needed because the ByRef settings argument is left Nothing
            ' on every failure path, which the next check tests.
            If Me._FilenameHasBeenSet = True Then
                Dim status = Me.TryReadingSettingsFromFile(Me.Filename, DiagramSettingsFromFile)
            End If

            ' When the file was read, the script settings object is cleaned up because it is never
            ' assigned to the control; when it was not, the script settings are used directly.
            If DiagramSettingsFromFile Is Nothing = True Then
                'Settings-File has not been found or read correctly
                DiagramSettingsFromFile = DiagramSettingsFromScriptFile
            Else
                'The Settings-File has been read correctly, the settings from the Script-File are not needed
                DiagramSettingsFromScriptFile.CleanUp()

            End If

            'Get Diagramhash for set Parameters
            Me.DiagramHash = CalculateDiagramHash()
            ' The hash is taken from the parameters, not from the settings actually used, so two
            ' diagrams with equal parameters hash alike even if one of them loaded different
            ' settings from its file.
            Me.DiagramHashHasBeenCalculated = True

            ' cleanUpOldSettings is True so that, on a second Loaded after an unload, the settings
            ' object of the previous load is cleaned up before being replaced.
            CreateAndReplaceDiagram(DiagramSettingsFromFile, , , True)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The cache subscription is ended and any option window is closed. A later Loaded creates a
    ''' new Guid and rebuilds everything from scratch.
    ''' </summary>
    Private Sub Control_Unloaded(sender As Object, e As RoutedEventArgs) Handles Control.Unloaded

        Try
            CacheInstance.DiagramDataStorage.UnsubscribeWithDiagram(Me)

            ' CloseOptionControl actually closes the window; closing it by the user would only
            ' hide it.
            If Me._OptionWindow IsNot Nothing Then Me.CloseOptionControl()

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Function CalculateDiagramHash() As Integer
        ' The DKSNames are joined in collection order, so ["A","B"] gives "A|B" and ["B","A"]
        ' gives "B|A", and the two orders produce different hashes.
        Dim DKString = If(Me.TargetDataKonfigs Is Nothing, "", String.Join("|", Me.TargetDataKonfigs.Select(Function(x) x.DKSName)))
        Dim hashSource = New With {Key .dkHash = DKString,
                                   Key .vonHash = Me.Von,
                                   Key .bisHash = Me.Bis,
                                   Key .refreshTimerHash = Me.RefreshTimer,
                                   Key .liveChangeHash = Me.ShowLiveChanges,
                                   Key .diagramname = Me.Filename,
                                   Key .diagramType = Me.ChartType}
        ' All members of the anonymous type are declared with Key, so its GetHashCode combines all
        ' seven values; changing any one parameter changes the hash.
        Return hashSource.GetHashCode
    End Function

    'Both methods have to be called from the UI Thread
    Private Sub CreateAndReplaceDiagram(settings As clsDiagramSettings, Optional updateHashcode As Boolean = False, Optional cleanUpOldChart As Boolean = True, Optional cleanUpOldSettings As Boolean = False)

        ' Runs teardown and rebuild in a fixed order: clean up the old chart and optionally the
        ' old settings, unsubscribe from the cache, null the control and settings, show the
        ' loading control, unhook and clear the legend, build the new chart, refill the legend,
        ' assign the settings, seed the pickers, optionally rehash, resubscribe and raise a
        ' DataAndBehaviour request. If the new chart cannot be built, the loading control stays
        ' and the legend stays empty, but the settings are still assigned and the request is still
        ' raised.
        Try
            Dim strMessage = SiMon_Languages.Resources.create_replace_diagram
            Dim FINALmessage As String = String.Format(strMessage, Me.Guid)
            Trace.WriteLine(FINALmessage)

            Dim oldDiagramSettingsHash = 0

            'Clean up current diagram item (which is not the LoadingControl)
            Dim oldDiagram = Me.CurrentDiagramControl
            ' All callers shown pass True here, so the old chart is always cleaned up before it is
            ' dropped.
            If oldDiagram IsNot Nothing AndAlso cleanUpOldChart = True Then
                oldDiagram.CleanUp()
            End If

            Dim oldDiagramSettings = Me.DiagramSettings
            If oldDiagramSettings IsNot Nothing Then
                oldDiagramSettingsHash = oldDiagramSettings.SettingsHash
                ' Only Loaded and the reset handler pass True, because they swap in a different
                ' settings object; the type-change handler passes the same object back in, and
                ' cleaning it up would damage the settings about to be reused.
                If cleanUpOldSettings = True Then
                    oldDiagramSettings.CleanUp()
                End If

            End If

            'Unsubscribe whilst creating and replacing the diagram object

            CacheInstance.DiagramDataStorage.UnsubscribeWithDiagram(Me)

            Me.CurrentDiagramControl = Nothing
            ' Setting Nothing here goes through the property setter, which removes the
            ' PropertyChanged handler and skips the file write while the chart is rebuilt.
            Me.DiagramSettings = Nothing
            Me.ChangeDiagramView(Me._LoadingControl)

            ' Handlers are removed before Clear so that discarded entries no longer call back into
            ' this control's legend view.
            For Each legendItem In Me.LegendItems
                RemoveHandler legendItem.LegendRefreshRequest, AddressOf Me.LegendRequestRefreshHandler
            Next

            Me.LegendItems.Clear()

            'Initiate new DiagramControl 
            Dim newDiagramControl As DiagramBase = Me.CreateDiagramControl(settings)

            If newDiagramControl IsNot Nothing Then
                'Successfully created Diagramobject
                Me.CurrentDiagramControl = newDiagramControl
                Me.ChangeDiagramView(newDiagramControl)
                'Get the LegendEntries out of the Series
                Dim LegendEntries = newDiagramControl.DiagramSeries.Select(Function(keyVal) keyVal.Value).Select(Function(wrapper) wrapper.LegendEntry)

                For Each legendItem In LegendEntries
                    Me.LegendItems.Add(legendItem)
                    'Wire EventHandler
                    AddHandler legendItem.LegendRefreshRequest, AddressOf Me.LegendRequestRefreshHandler
                Next

            Else
                'NOT SUCCESSFUL

            End If

            ' The setter hooks PropertyChanged and, when a Filename is set, writes the settings to
            ' the JSON file, so each rebuild leaves the file matching the chart just built.
            Me.DiagramSettings = settings

            ' The pickers show the range computed by the settings, which also discards any manual
            ' range previously shown in them.
            Me.DatePickerFromDate = settings.FromDate
            Me.DatePickerToDate = settings.ToDate

            ' Only type changes and resets pass True; this then calls
            ' UpdateDiagramSettingsHash(True), unlike EvaluateParameterSettings, which calls it
            ' with False.
            If updateHashcode = True Then
                Me.DiagramSettings.UpdateDiagramSettingsHash(True)
            End If

            'Resubscribe the Diagram in the CacheInstance
            CacheInstance.DiagramDataStorage.SubscribeWithDiagram(Me)

            ' Requests both data and behaviour for the new chart, as the chart has just been
            ' created without data.
            Me.RaiseUpdateDataRangeRequest(settings, DiagramDataUpdateBehaviour.DataAndBehaviour)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' PlotGrid always holds exactly one element; clearing first is required because
    ''' _LoadingControl is a single instance reused on every rebuild, and WPF throws when an element
    ''' that is still a child is added again.
    ''' </summary>
    Private Sub ChangeDiagramView(diagramItem As FrameworkElement)

        Me.PlotGrid.Children.Clear()

        Me.PlotGrid.Children.Add(diagramItem)
    End Sub

    Private Sub OpenSettings_Button_Click(sender As Object, e As RoutedEventArgs)
        Try
            Me.OpenSettingsWindow()

        Catch ex As Exception
            Logging.LogError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' The window is built once and reused: its Closing handler hides instead of closing, so
    ''' reopening shows the same simonDiagramOptions, bound to the DiagramSettings object that
    ''' existed when the window was built. Without settings no window is shown.
    ''' </summary>
    Private Sub OpenSettingsWindow()
        Try
            If Me.DiagramSettings Is Nothing Then
                Exit Try
            End If

            If Me._OptionWindow Is Nothing Then
                Dim diagramOptionControl As New simonDiagramOptions(Me,
                                                                    Me.DiagramSettings) With {.CacheInstance = Me.CacheInstance}

                Me._OptionWindow = New Window With {.Content = diagramOptionControl,
                                                    .Title = SiMon_Languages.Resources.diagram_settings,
                                                    .Height = 500,
                                                    .Width = 750}

                'Subscribe to the events of the SimonDiagramOptions control
                AddHandler diagramOptionControl.ChangeDiagramType, AddressOf Me.ChangeDiagramTypeHandler
                AddHandler diagramOptionControl.RequestDataUpdate, AddressOf Me.RequestDataUpdateHandler
                AddHandler diagramOptionControl.RequestReset, AddressOf Me.RequestResetHandler

                'Subscribe to some events of the Window
                AddHandler Me._OptionWindow.KeyDown, AddressOf Me.OptionWindowKeyDownHandler
                AddHandler Me._OptionWindow.Closing, AddressOf Me.OptionWindowClosingHandler
            End If

            ' Show on an already visible window does nothing; Activate brings it to the
            ' foreground.
            Me._OptionWindow.Show()
            Me._OptionWindow.Activate()
            Me._OptionWindow.BringIntoView()

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tears down the options window completely and clears the field, so the next
    ''' OpenSettingsWindow builds a fresh window around the current settings. If the content is not
    ''' a simonDiagramOptions, the method leaves both the window and the field untouched.
    ''' </summary>
    Private Sub CloseOptionControl()

        Try
            Dim optionWindowTemp As Window = Me._OptionWindow
            If optionWindowTemp Is Nothing Then
                Exit Try
            End If

            Dim contentTemp As Object = optionWindowTemp.Content

            If TypeOf contentTemp Is simonDiagramOptions = False Then
                Exit Try
            End If

            Dim optionControlTemp As simonDiagramOptions = contentTemp

            'Remove Eventsubscriptions
            RemoveHandler optionControlTemp.ChangeDiagramType, AddressOf Me.ChangeDiagramTypeHandler
            RemoveHandler optionControlTemp.RequestDataUpdate, AddressOf Me.RequestDataUpdateHandler
            RemoveHandler optionControlTemp.RequestReset, AddressOf Me.RequestResetHandler

            RemoveHandler optionWindowTemp.KeyDown, AddressOf Me.OptionWindowKeyDownHandler
            ' The Closing handler has to be removed before Close below, otherwise
            ' OptionWindowClosingHandler would cancel the close and only hide the window.
            RemoveHandler optionWindowTemp.Closing, AddressOf Me.OptionWindowClosingHandler

            optionControlTemp.CleanUp()

            optionWindowTemp.Close()

            Me._OptionWindow = Nothing

        Catch ex As Exception
            Logging.LogError(ex)

        End Try

    End Sub

    Private Sub ManualRefresh_Button_Click(sender As Object, e As RoutedEventArgs)
        Try
            Me.RefreshData()

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Re-enables the refresh timer, which a manual range switches off, and asks for data only;
    ''' OverwriteFromAndToDateRanges is left as it is, so a manual range stays in the settings.
    ''' </summary>
    Private Sub RefreshData()
        Try
            Dim currentDiagramSettings = Me.DiagramSettings
            If currentDiagramSettings Is Nothing Then
                Exit Try
            End If

            currentDiagramSettings.DisableRefreshTimer = False

            Me.RaiseUpdateDataRangeRequest(currentDiagramSettings, DiagramDataUpdateBehaviour.Data)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Bar and Pie charts display one value per series; Line and every other type get the whole
    ''' series.
    ''' </summary>
    Private Function DiagramTypeUsesOnlyLastValue(diagramType As DiagramType) As Boolean
        Dim onlyLastValue As Boolean
        Select Case diagramType
            Case DiagramType.Bar, DiagramType.Pie
                onlyLastValue = True
            Case DiagramType.Line
                onlyLastValue = False
            Case Else
                onlyLastValue = False
        End Select

        Return onlyLastValue
    End Function

    ''' <summary>
    ''' Setting SelectedDiagramType and OnlyLastValue on the live settings raises PropertyChanged,
    ''' so the JSON file is written and data requests may be raised before the rebuild. The rebuild
    ''' then reuses the same settings object, which is why cleanUpOldSettings keeps its default of
    ''' False.
    ''' </summary>
    Private Sub ChangeDiagramTypeHandler(sender As Object, newType As DiagramType)
        Try
            If Me.DiagramSettings Is Nothing Then
                Exit Try
            Else
                'Apply new type to settings
                Me.DiagramSettings.SelectedDiagramType = newType
            End If

            'Change OnlyLastValue setting
            Me.DiagramSettings.OnlyLastValue = Me.DiagramTypeUsesOnlyLastValue(newType)

            'Apply the new settings to the chart control
            Me.CreateAndReplaceDiagram(Me.DiagramSettings, True, True)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub RequestDataUpdateHandler(sender As Object, e As EventArgs)
        Try
            Me.RefreshData()

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The options window is closed first because its control holds the settings about to be
    ''' discarded; deleting the JSON file makes later loads fall back to parameters, and the rebuild
    ''' writes a fresh file from them at once when a Filename is set. With a blank or invalid
    ''' Filename the location is Nothing, and File.Exists(Nothing) returns False, so nothing is
    ''' deleted.
    ''' </summary>
    Private Sub RequestResetHandler(sender As Object, e As EventArgs)
        Try
            If Me._OptionWindow IsNot Nothing Then Me.CloseOptionControl()

            'Find the JSON file that holds the setting values (to restore all settings)
            Dim jsonFileToDelete = Me.GetSettingsFileLocation(Me.Filename)
            If IO.File.Exists(jsonFileToDelete) Then
                IO.File.Delete(jsonFileToDelete)
            End If

            'Generate new default settings
            Dim settings As clsDiagramSettings = Me.EvaluateParameterSettings()
            If settings IsNot Nothing Then
                Me.CreateAndReplaceDiagram(settings, True, True, True)
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cancelling the close and hiding keeps the window and its options control alive for
    ''' OpenSettingsWindow to show again; only CloseOptionControl really closes it.
    ''' </summary>
    Private Sub OptionWindowClosingHandler(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Try
            If TypeOf sender Is Window = False Then
                Exit Try
            End If

            Dim targetWindow As Window = DirectCast(sender, Window)
            targetWindow.Hide()
            e.Cancel = True

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Async so the administrator check can be awaited on the UI thread; only the left-hand Ctrl,
    ''' Alt and Shift keys are tested, and the resulting state is written to the console, not to the
    ''' trace.
    ''' </summary>
    Private Async Sub OptionWindowKeyDownHandler(sender As Object, e As KeyEventArgs)
        Try
            If TypeOf sender Is Window = False Then
                Exit Try
            End If

            Dim targetWindow As Window = sender
            Dim windowContent As Object = targetWindow.Content

            If TypeOf windowContent Is simonDiagramOptions = False Then
                Exit Try
            End If

            Dim optionControl As simonDiagramOptions = windowContent

            'Ctrl + Alt + Shift + D toggles the developer mode
            If e.Key = Key.D AndAlso Keyboard.IsKeyDown(Key.LeftCtrl) AndAlso Keyboard.IsKeyDown(Key.LeftAlt) AndAlso Keyboard.IsKeyDown(Key.LeftShift) Then
                Dim devModeActive As Boolean = Me._DeveloperModeActive

                If devModeActive = False Then
                    ' The check runs only when switching developer mode on; a False result leaves
                    ' the mode unchanged.
                    Dim isAdministrator As Boolean = Await Me.VerifyAdministrator()
                    If isAdministrator = False Then
                        Exit Try
                    End If
                End If

                Me._DeveloperModeActive = Not devModeActive
                optionControl.SetDeveloperMode(Me._DeveloperModeActive)

                Dim strMessage = SiMon_Languages.Resources.developer_mode_active
                Dim FINALmessage As String = String.Format(strMessage, Me._DeveloperModeActive)
                Console.WriteLine(FINALmessage)
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    'Create Settings from script parameters
    'Used when creating a new Diagram control
    Private Function EvaluateParameterSettings() As clsDiagramSettings

        ' Converts the bound parameters into a new clsDiagramSettings: colors are normalized to
        ' hex strings with black as fallback, timer fields are filled only for a positive
        ' RefreshTimer, and Y limits are applied only when their text parses. Any exception is
        ' logged and Nothing is returned, which callers treat as no settings.
        Try
            Dim evaluatedType As DiagramType = Me.ParseDiagramType(Me.ChartType)

            Dim refreshTimerTimeSpan = Me.ParseRefreshTimer

            Dim onlyLastValue As Boolean = Me.DiagramTypeUsesOnlyLastValue(evaluatedType)

            Dim fromDateString As String = Me.Von
            ' Blank Von leaves FromDateHasBeenSet False; the string itself is still stored as-is.
            Dim fromDateHasBeenSet As Boolean = Not String.IsNullOrWhiteSpace(fromDateString)

            Dim toDateString As String = Me.Bis
            Dim toDateHasBeenSet As Boolean = Not String.IsNullOrWhiteSpace(toDateString)

            Dim evaluatedFontColor = Me.EvaluateParameterColor(Me.FontColor)
            Dim evaluatedAxisColor = Me.EvaluateParameterColor(Me.AxisBorderColor)
            Dim evaluatedLegendFontColor = Me.EvaluateParameterColor(Me.LegendFontColor)
            Dim evaluatedLegendBackgroundColor = Me.EvaluateParameterColor(Me.LegendBackgroundColor)

            Dim settings As New clsDiagramSettings

            'Create DiagramDKs
            Dim diagramPDKs = InitParameterDKs()

            'Get DK from each entry
            If diagramPDKs IsNot Nothing Then
                For Each tdk In diagramPDKs
                    settings.AddDK(tdk)
                Next
            End If

            settings.SelectedDiagramType = evaluatedType
            settings.ShowZoomBar = Me.ShowZoomBar
            settings.MaxDataLimit = Me.MaxDataCount

            ' With no timer, the four timer fields keep whatever defaults clsDiagramSettings gives
            ' them.
            If refreshTimerTimeSpan.HasValue Then
                settings.RefreshTimerTimespan = refreshTimerTimeSpan.Value
                settings.RefreshTimerValue = Me.RefreshTimer
                settings.RefreshTimerBehaviour = Me.RefreshBehaviour
                settings.RefreshTimerHasBeenSet = True
            End If

            settings.ShowLiveChanges = ShowLiveChanges
            settings.OnlyLastValue = onlyLastValue

            settings.FromDateString = fromDateString
            settings.FromDateHasBeenSet = fromDateHasBeenSet
            settings.ToDateString = toDateString
            settings.ToDateHasBeenSet = toDateHasBeenSet

            'Show and Limit of X Axis
            settings.ShowXAxis = Me.ShowXAxis

            'Show and Limit of Y Axis are defined here
            settings.ShowYAxis = Me.ShowYAxis

            Dim minYLimitParsed As Double = 0
            ' The default of both limit parameters is "", which does not parse, so
            ' MinYAxisLimitSet and MaxYAxisLimitSet stay False unless a number is supplied.
            If Me.StaticYAxis_Min IsNot Nothing AndAlso modCultureExtensions.TryParseDoubleForViewerCulture(Me.StaticYAxis_Min, minYLimitParsed) Then
                settings.MinYAxisLimit = minYLimitParsed
                settings.MinYAxisLimitSet = True
            End If


            Dim maxYLimitParsed As Double = 0
            If Me.StaticYAxis_Max IsNot Nothing AndAlso modCultureExtensions.TryParseDoubleForViewerCulture(Me.StaticYAxis_Max, maxYLimitParsed) Then
                settings.MaxYAxisLimit = maxYLimitParsed
                settings.MaxYAxisLimitSet = True
            End If

            'Show Legend and its options are defined here
            settings.ShowLegend = Me.ShowLegend
            settings.LegendPlacement = Me.LegendPlacement
            settings.LegendWidth = Me.LegendWidth


            settings.FontColorString = evaluatedFontColor
            settings.AxisLineColorString = evaluatedAxisColor
            settings.LegendFontColorString = evaluatedLegendFontColor
            settings.LegendBackgroundColorString = evaluatedLegendBackgroundColor

            ' The hash is computed here with False; rebuilds after a type change or reset
            ' recompute it with True.
            settings.UpdateDiagramSettingsHash(False)
            Return settings
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns True and hands back settings only when the file exists and deserializes to a
    ''' non-null object; every other path, including an exception, sets settings to Nothing and
    ''' returns False.
    ''' </summary>
    Private Function TryReadingSettingsFromFile(filename As String, ByRef settings As clsDiagramSettings) As Boolean
        Try
            If String.IsNullOrWhiteSpace(filename) = True Then
                Exit Try
            End If

            'Check if the Settings folder has been created
            Dim jsonFileLocation As String = Me.GetSettingsFileLocation(filename)

            If String.IsNullOrWhiteSpace(jsonFileLocation) Then
                Exit Try
            End If

            If IO.File.Exists(jsonFileLocation) = False Then
                Exit Try
            End If

            'Try reading the file
            Dim jsonString As String = IO.File.ReadAllText(jsonFileLocation)
            Dim diagramSettingsFromFile As clsDiagramSettings = JsonConvert.DeserializeObject(Of clsDiagramSettings)(jsonString)
            If diagramSettingsFromFile IsNot Nothing Then
                'The collection has just been read from File --DKsName and Refreshtimer are available but not DK and ExtendeDataKonfigs

                'Convert from ExtDataCollection with only Information in the filename into a DataCollection with DataKonfigs
                For Each ExtDataKonfig In diagramSettingsFromFile.DatakonfigCollection
                    Dim iExtendedDK As clsDataKonfig = Nothing

                    iExtendedDK = Me.CacheInstance.GetDKFromCacheBySname(ExtDataKonfig.DKSName)

                    If iExtendedDK IsNot Nothing Then
                        'Dataset found, assign it to the DataKonfig
                        ExtDataKonfig.DK = iExtendedDK
                    Else
                        'No matching dataset, log it
                        Dim strMessage = SiMon_Languages.Resources.dk_not_found
                        Dim FINALmessage As String = String.Format(strMessage, ExtDataKonfig.DKSName)
                        Logging.LogInfo(FINALmessage)
                    End If

                Next

                ' Filename is set from the argument rather than taken from the file, so the
                ' settings always refer to the name they were loaded under.
                diagramSettingsFromFile.Filename = filename
                diagramSettingsFromFile.InitDatakonfigs()

                settings = diagramSettingsFromFile

                Return True
            End If

        Catch ex As Exception
            Logging.LogError(ex)

        End Try

        settings = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Every property change rewrites the whole JSON file (when a Filename is set), then three
    ''' legend properties are pushed into the UI, then the property's attribute decides whether data
    ''' is requested. Properties without an attribute, or marked OnlyUIChange, raise no request.
    ''' </summary>
    Private Sub DiagramSettings_PropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        Try
            If TypeOf sender Is clsDiagramSettings = False Then
                Exit Try
            End If

            Dim senderSettings As clsDiagramSettings = sender

            If Me._FilenameHasBeenSet = True Then Me.UpdateSettingsFile(senderSettings)

            Select Case e.PropertyName
                Case "LegendBackgroundColorString"

                    Dim strColor = senderSettings.LegendBackgroundColorString

                    Dim parsedbrush = PelroVan.WPF.Business.ColorParser.ParseStringColorToBrush(strColor, Nothing)

                    Me.CurrentLegendBackgroundColor = parsedbrush

                Case "LegendFontColorString"
                    Dim strColor = senderSettings.LegendFontColorString

                    Dim parsedbrush = PelroVan.WPF.Business.ColorParser.ParseStringColorToBrush(strColor, Nothing)

                    ' The new brush is applied to every current legend entry; entries created by a
                    ' later rebuild are not given it here.
                    For Each legendItem In Me.LegendItems
                        legendItem.EntryTextColorBrush = parsedbrush
                    Next

                Case "ShowLegend"
                    Dim bShowLegend = senderSettings.ShowLegend

                    ' Writing the dependency property keeps the legend visibility bound to
                    ' ShowLegend in step with the settings.
                    Me.ShowLegend = bShowLegend


            End Select

            Dim simonPropertyAttribute = DiagramSettingAttributeHelper.GetDiagramPropertySetting(GetType(clsDiagramSettings), e.PropertyName)

            If simonPropertyAttribute IsNot Nothing Then
                If simonPropertyAttribute.OnlyUIChange = False Then
                    ' The attribute's own DataUpdateBehaviour decides whether the listener reloads
                    ' data only or data and behaviour.
                    Me.RaiseUpdateDataRangeRequest(senderSettings, simonPropertyAttribute.DataUpdateBehaviour)
                End If
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the JSON file by deleting and rewriting it with indented formatting; when the old
    ''' file cannot be removed, no new content is written. Nothing is written without settings or
    ''' without a Filename.
    ''' </summary>
    Private Sub UpdateSettingsFile(settings As clsDiagramSettings)
        Try
            If settings Is Nothing Then
                Exit Try
            End If

            If Me._FilenameHasBeenSet = False Then
                Exit Try
            End If

            'Check if the Settings folder has been created
            Dim filename As String = Me.Filename
            Dim jsonFileLocation As String = Me.GetSettingsFileLocation(filename)

            If String.IsNullOrWhiteSpace(jsonFileLocation) Then
                Exit Try
            End If

            'Make sure the old file is gone
            If IO.File.Exists(jsonFileLocation) Then
                IO.File.Delete(jsonFileLocation)
            End If

            If IO.File.Exists(jsonFileLocation) Then
                'File still exists
                Exit Try
            End If

            'Write the File
            Dim jsonstring As String = JsonConvert.SerializeObject(settings, Newtonsoft.Json.Formatting.Indented)

            IO.File.WriteAllText(jsonFileLocation, jsonstring)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Directory.CreateDirectory returns the existing directory when it is already there, so this
    ''' runs on every lookup; any failure is logged and gives Nothing.
    ''' </summary>
    Private Function CheckDiagramSettingsLocation() As IO.DirectoryInfo
        Try
            Dim targetLocation = IO.Path.Combine(_SiMonAppDataLocation, "diagramsettings")
            Dim diagramSettingsDirectory = IO.Directory.CreateDirectory(targetLocation)
            Return diagramSettingsDirectory
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for a blank name or one containing characters invalid in a file name, for
    ''' example a path separator as in "a/b", so a Filename cannot name subfolders. ChangeExtension
    ''' replaces any extension: "chart" and "chart.v1" both map to "chart.json" in the settings
    ''' folder.
    ''' </summary>
    Private Function GetSettingsFileLocation(filename As String) As String
        If String.IsNullOrWhiteSpace(filename) = True Then
            Return Nothing
        Else
            If filename.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 Then
                Return Nothing
            End If
            Dim diagramSettingsDirectory = Me.CheckDiagramSettingsLocation
            If diagramSettingsDirectory Is Nothing Then
                Return Nothing
            End If

            'Create Filename from Settings folder and Input filename
            Dim jsonSettingsFilePath = IO.Path.Combine(diagramSettingsDirectory.FullName, filename)
            Dim jsonSettingsFileLocation = IO.Path.ChangeExtension(jsonSettingsFilePath, ".json")
            Return jsonSettingsFileLocation

        End If
    End Function

    ''' <param name="currentDKIndex">The index of the currently evaluated DK</param>
    Private Function EvaluateDKColor(parameterColors() As String, currentDKIndex As Integer) As String
        ' Picks a color per DK index: no colors gives "#000000"; a single color applies to every
        ' index; otherwise index i takes entry i. Example: ["Red","Blue"] gives index 1 the hex of
        ' Blue and index 2 "#000000", since 2 is outside the array.
        Dim newColorHex As String = "#000000" 'black

        If parameterColors Is Nothing OrElse parameterColors.Length = 0 Then
            Return newColorHex
        End If

        'If there has been only one color provided, use it for all DKs
        If parameterColors.Length = 1 Then
            Dim colorString = parameterColors(0)
            newColorHex = Me.EvaluateParameterColor(colorString)
            Return newColorHex
        End If

        If currentDKIndex < parameterColors.Length Then
            Dim colorString = parameterColors(currentDKIndex)
            newColorHex = Me.EvaluateParameterColor(colorString)
            Return newColorHex
        End If


        Return newColorHex
    End Function

    ''' <summary>
    ''' A color the parser cannot turn into hex falls back to "#000000".
    ''' </summary>
    Private Function EvaluateParameterColor(colorValue As String) As String
        colorValue = PelroVan.WPF.Business.ColorParser.ParseStringColorToHex(colorValue)

        If colorValue Is Nothing Then
            Return "#000000"
        End If

        Return colorValue
    End Function


    Private Function InitParameterDKs() As List(Of clsDiagramDataKonfig)

        ' The returned list is new, but its items are the same objects as in TargetDataKonfigs, so
        ' assigning DK here also changes the entries of TargetDataKonfigs. Entries whose DKSName
        ' is missing from the cache dictionary, or maps to Nothing, are skipped; any exception,
        ' for instance a Nothing TargetDataKonfigs, gives an empty list.
        Try
            Dim masterCache As clsCache = Me.CacheInstance

            'Create List as copy to iterate through
            Dim targetDKs As New List(Of clsDiagramDataKonfig)
            For Each clonedDK In Me.TargetDataKonfigs
                'Find DK in cache
                If masterCache.NewDKCacheDictionary.ContainsKey(clonedDK.DKSName) Then
                    Dim dKfromCache = masterCache.NewDKCacheDictionary(clonedDK.DKSName)
                    If dKfromCache Is Nothing Then
                        Continue For
                    End If

                    clonedDK.DK = dKfromCache
                    targetDKs.Add(clonedDK)

                End If
            Next

            Return targetDKs

        Catch ex As Exception
            Logging.LogError(ex)
        End Try

        'Error, return empty list
        Return New List(Of clsDiagramDataKonfig)
    End Function

    Private Function CreateDiagramControl(settings As clsDiagramSettings) As DiagramBase

        ' Maps the selected type to a chart class, then calls Init with the settings,
        ' InvalidateModel(True) and assigns CacheInstance in that order. A type outside Line, Bar
        ' and Pie, or any exception, returns Nothing, which leaves the loading control on screen.
        Try
            Dim newBaseControl As DiagramBase = Nothing

            Select Case settings.SelectedDiagramType
                Case DiagramType.Line
                    newBaseControl = New LineChart
                Case DiagramType.Bar
                    newBaseControl = New BarChart
                Case DiagramType.Pie
                    newBaseControl = New PieChart

            End Select

            If newBaseControl IsNot Nothing Then
                newBaseControl.Init(settings)

                newBaseControl.InvalidateModel(True)

                newBaseControl.CacheInstance = Me.CacheInstance

                Return newBaseControl
            End If

        Catch ex As Exception
            Logging.LogError(ex)

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Used for every request except a manual range; the from/to dates are passed as Nothing.
    ''' </summary>
    Private Sub RaiseUpdateDataRangeRequest(settings As clsDiagramSettings, behaviour As DiagramDataUpdateBehaviour)
        RaiseEvent UpdateDataRangeRequest(Me, New DiagramUpdateRequestEventArgs(settings, behaviour, Nothing, Nothing))
    End Sub


    Private Sub RaiseUpdateDataRangeRequest(settings As clsDiagramSettings, behaviour As DiagramDataUpdateBehaviour, fromDate As DateTime, toDate As DateTime)
        RaiseEvent UpdateDataRangeRequest(Me, New DiagramUpdateRequestEventArgs(settings, behaviour, fromDate, toDate))
    End Sub
    ''' <summary>
    ''' Parses the RefreshTimer Parameter
    ''' </summary>
    ''' <returns>A TimeSpan when a RefreshTimer Parameter has been provided. Otherwise nothing is returned</returns>
    Private Function ParseRefreshTimer() As TimeSpan?
        ' Example: 30 gives a TimeSpan of 30 seconds; 0 or any negative value returns Nothing,
        ' meaning no refresh timer.
        Try
            If Me.RefreshTimer > 0 Then
                Return TimeSpan.FromSeconds(Me.RefreshTimer)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

        'No valid RefreshTimer has been provided
        Return Nothing
    End Function

    ''' <summary>
    ''' The input is lowercased but the resource strings are compared as stored, so a match needs
    ''' the resource text to be lowercase too.
    ''' </summary>
    Private Function ParseDiagramType(valueString As String) As DiagramType
        If String.IsNullOrWhiteSpace(valueString) Then
            Return DiagramType.Line
        Else
            Select Case valueString.ToLower
                Case SiMon_Languages.Resources.line
                    Return DiagramType.Line
                Case SiMon_Languages.Resources.bar
                    Return DiagramType.Bar
                Case SiMon_Languages.Resources.pie
                    Return DiagramType.Pie
            End Select
        End If
        Return DiagramType.Line
    End Function

    ''' <summary>
    ''' Setting IsToastVisible to False first gives a toast that is already showing a False-to-True
    ''' change, so bindings on it react again to the new message.
    ''' </summary>
    Private Sub ShowToastMessage(message As String)
        Me.IsToastVisible = False
        Me.ToastMessage = message
        Me.IsToastVisible = True
    End Sub

    Private Sub DatePicker_SelectedFromDateChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Date?))
        'Check if the ToDate is earlier than the FromDate, if it is the ToDate gets adjusted
        Dim targetWindow = Me.DiagramSettings
        Dim targetFromDate = Me.DatePickerFromDate
        Dim targetToDate = Me.DatePickerToDate

        If targetFromDate Is Nothing Then
            Dim oldDateTime = targetWindow?.FromDate
            If oldDateTime IsNot Nothing Then
                Me.DatePickerFromDate = oldDateTime
            End If

            Exit Sub
        Else
            If targetToDate Is Nothing Then
                'No to date has been set, just exit
                Exit Sub
            End If

            If DateTime.Compare(targetToDate.Value, targetFromDate.Value) < 0 Then
                Me.DatePickerToDate = targetFromDate.Value.AddMinutes(5)
                Me.ShowToastMessage("To-date has been adjusted")
            End If

            Me.CloseDateTimePicker(sender)

            Exit Sub

        End If
    End Sub

    Private Sub DatePicker_SelectedToDateChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Date?))
        'Check if the FromDate is greater than the ToDate, if it is the FromDate gets adjusted
        Dim targetWindow = Me.DiagramSettings
        Dim targetFromDate = Me.DatePickerFromDate
        Dim targetToDate = Me.DatePickerToDate

        If targetToDate Is Nothing Then
            Dim oldDateTime = targetWindow?.ToDate
            If oldDateTime IsNot Nothing Then
                Me.DatePickerToDate = oldDateTime
            End If
            Exit Sub
        Else
            If targetFromDate Is Nothing Then
                'No from date has been set, just exit
                Exit Sub
            End If

            If DateTime.Compare(targetToDate.Value, targetFromDate.Value) < 0 Then
                Me.DatePickerFromDate = targetToDate.Value.AddMinutes(-5)
                Me.ShowToastMessage("From-date has been adjusted")
            End If

            Me.CloseDateTimePicker(sender)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Only closes MahApps DateTimePicker drop-downs; other senders are ignored.
    ''' </summary>
    Private Sub CloseDateTimePicker(sender As Object)
        If sender Is Nothing Then
            Exit Sub
        End If

        If TypeOf sender Is MahApps.Metro.Controls.DateTimePicker = False Then
            Exit Sub
        End If

        Dim dateTimePicker As MahApps.Metro.Controls.DateTimePicker = sender

        dateTimePicker.IsDropDownOpen = False
    End Sub


    Private Sub ManualValueRequest_Button_Click(sender As Object, e As RoutedEventArgs)

        ' Both dates are required, and equal dates are accepted because only a from-date strictly
        ' later than the to-date is rejected. The refresh timer is switched off so the pinned
        ' range is not replaced by timed refreshes, and the request carries the dates explicitly,
        ' even when there are no settings.
        Dim targetFromDate = Me.DatePickerFromDate
        Dim targetToDate = Me.DatePickerToDate
        Dim diagramSettings = Me.DiagramSettings

        If targetFromDate Is Nothing Then
            Exit Sub
        End If

        If targetToDate Is Nothing Then
            Exit Sub
        End If

        Dim fromDateValue = targetFromDate.Value
        Dim toDateValue = targetToDate.Value

        If DateTime.Compare(fromDateValue, toDateValue) > 0 Then
            Me.ShowToastMessage("From-date greater than to-date")
            Exit Sub
        End If

        If diagramSettings IsNot Nothing Then
            diagramSettings.DisableRefreshTimer = True

            diagramSettings.OverwriteFromAndToDateRanges = True
            diagramSettings.OverwrittenFromDate = fromDateValue
            diagramSettings.OverwrittenToDate = toDateValue
        End If

        Me.ManualSelectionIsActive = True

        Me.IsDatePickerMenuOpen = False

        Me.RaiseUpdateDataRangeRequest(diagramSettings,
                                       DiagramDataUpdateBehaviour.Data,
                                       fromDateValue,
                                       toDateValue)

    End Sub

    Private Sub ManualValueReset_Button_Click(sender As Object, e As RoutedEventArgs)
        Dim diagramSettings As clsDiagramSettings = Me.DiagramSettings

        'Reset DatePickerFrom and ToDate
        If diagramSettings IsNot Nothing Then
            'this is needed to "reload" the pickers
            Me.DatePickerFromDate = DateTime.MinValue
            Me.DatePickerToDate = diagramSettings.ToDate
            'Load the From/Todate Values from the settings object
            Me.DatePickerFromDate = diagramSettings.FromDate

            diagramSettings.DisableRefreshTimer = False

            diagramSettings.OverwriteFromAndToDateRanges = False
            ' The overwritten range is reset to the widest values DateTime allows, alongside
            ' clearing the overwrite flag.
            diagramSettings.OverwrittenFromDate = DateTime.MinValue
            diagramSettings.OverwrittenToDate = DateTime.MaxValue

        End If

        Me.ManualSelectionIsActive = False

        ' A data-only request without dates, so the listener goes back to the range in the
        ' settings.
        Me.RaiseUpdateDataRangeRequest(diagramSettings, DiagramDataUpdateBehaviour.Data)
        Me.IsDatePickerMenuOpen = False
    End Sub

#Region "Properties from the Event Subscription"
    ''' <summary>
    ''' Changing these properties raises PropertyChanged but neither rebuilds the chart nor rehashes
    ''' it; new values take effect on the next Loaded or reset, which read them through
    ''' EvaluateParameterSettings.
    ''' </summary>
    Public Property TargetDataKonfigs() As ObservableCollection(Of clsDiagramDataKonfig)
        Get
            Return Me._TargetDataKonfigs
        End Get
        Set(value As ObservableCollection(Of clsDiagramDataKonfig))
            Me._TargetDataKonfigs = value
            Me.RaisePropertyChanged("TargetDataKonfigs")
        End Set
    End Property

    Public Property RefreshTimer() As Integer
        Get
            Return Me._RefreshTimer
        End Get
        Set(value As Integer)
            Me._RefreshTimer = value
            Me.RaisePropertyChanged("RefreshTimer")
        End Set
    End Property
    Public Property RefreshBehaviour() As RefreshBehaviour
        Get
            Return Me._RefreshBehaviour
        End Get
        Set(value As RefreshBehaviour)
            Me._RefreshBehaviour = value
            Me.RaisePropertyChanged("RefreshBehaviour")
        End Set
    End Property


    Public Property ShowLiveChanges() As Boolean
        Get
            Return Me._ShowLiveChanges
        End Get
        Set(value As Boolean)
            Me._ShowLiveChanges = value
            Me.RaisePropertyChanged("ShowLiveChanges")
        End Set
    End Property

    Public Property Von() As String
        Get
            Return Me._Von
        End Get
        Set(value As String)
            Me._Von = value
            Me.RaisePropertyChanged("Von")
        End Set
    End Property

    Public Property Bis() As String
        Get
            Return Me._Bis
        End Get
        Set(value As String)
            Me._Bis = value
            Me.RaisePropertyChanged("Bis")
        End Set
    End Property


    Public Property Filename() As String
        Get
            Return Me._Filename
        End Get
        Set(value As String)
            Me._Filename = value
            Me.RaisePropertyChanged("Filename")
        End Set
    End Property


    Public Property ChartType() As String
        Get
            Return Me._ChartType
        End Get
        Set(value As String)
            Me._ChartType = value
            Me.RaisePropertyChanged("ChartType")
        End Set
    End Property

#End Region

#Region "Dependency Properties"


    ''' <summary>
    ''' Copied into MaxDataLimit by EvaluateParameterSettings; the default is -1. Like the other
    ''' dependency properties copied there, a later change reaches the chart only through the next
    ''' Loaded or reset.
    ''' </summary>
    Public Property MaxDataCount() As Integer
        Get
            Return CType(GetValue(MaxDataCountProperty), Integer)
        End Get
        Set(ByVal value As Integer)
            SetValue(MaxDataCountProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MaxDataCountProperty As DependencyProperty = DependencyProperty.Register(
           "MaxDataCount",
           GetType(Integer),
           GetType(simonDiagramm2),
           New FrameworkPropertyMetadata(-1, System.Windows.FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf MaxDataCountChanged)))

    Private Shared Sub MaxDataCountChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    Public Property ShowXAxis() As Boolean
        Get
            Return CType(GetValue(ShowXAxisProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowXAxisProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowXAxisProperty As DependencyProperty = DependencyProperty.Register(
           "ShowXAxis",
           GetType(Boolean),
           GetType(simonDiagramm2),
           New FrameworkPropertyMetadata(True, System.Windows.FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf ShowXAxisChanged)))

    Private Shared Sub ShowXAxisChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub


    Public Property ShowYAxis() As Boolean
        Get
            Return CType(GetValue(ShowYAxisProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowYAxisProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowYAxisProperty As DependencyProperty = DependencyProperty.Register(
           "ShowYAxis",
           GetType(Boolean),
           GetType(simonDiagramm2),
           New FrameworkPropertyMetadata(True, System.Windows.FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf ShowYAxisChanged)))

    Private Shared Sub ShowYAxisChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' A string so that it can be left empty; EvaluateParameterSettings parses it with the viewer
    ''' culture and sets a Y limit only on success.
    ''' </summary>
    Public Property StaticYAxis_Min() As String
        Get
            Return DirectCast(GetValue(StaticYAxis_MinProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(StaticYAxis_MinProperty, value)
        End Set
    End Property

    Public Shared ReadOnly StaticYAxis_MinProperty As DependencyProperty = DependencyProperty.Register(
               "StaticYAxis_Min",
               GetType(String),
               GetType(simonDiagramm2),
               New FrameworkPropertyMetadata("", System.Windows.FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf StaticYAxis_MinChanged)))

    ''' <summary>
    ''' A Nothing value makes ToString throw here, which is caught and logged.
    ''' </summary>
    Private Shared Sub StaticYAxis_MinChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Trace.WriteLine(e.NewValue.ToString)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub


    Public Property StaticYAxis_Max() As String
        Get
            Return DirectCast(GetValue(StaticYAxis_MaxProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(StaticYAxis_MaxProperty, value)
        End Set
    End Property

    Public Shared ReadOnly StaticYAxis_MaxProperty As DependencyProperty = DependencyProperty.Register(
               "StaticYAxis_Max",
               GetType(String),
               GetType(simonDiagramm2),
               New FrameworkPropertyMetadata("", System.Windows.FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf StaticYAxis_MaxChanged)))

    Private Shared Sub StaticYAxis_MaxChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Trace.WriteLine(e.NewValue.ToString)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub


    Public Property ShowMiniMenu() As Boolean
        Get
            Return DirectCast(GetValue(ShowMiniMenuProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowMiniMenuProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowMiniMenuProperty As DependencyProperty = DependencyProperty.Register(
           "ShowMiniMenu",
           GetType(Boolean),
           GetType(simonDiagramm2),
           New FrameworkPropertyMetadata(True, System.Windows.FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf ShowMiniMenuChanged)))

    Private Shared Sub ShowMiniMenuChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub


    Public Property ShowZoomBar() As Boolean
        Get
            Return CType(GetValue(ShowZoomBarProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowZoomBarProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowZoomBarProperty As DependencyProperty = DependencyProperty.Register(
           "ShowZoomBar",
           GetType(Boolean),
           GetType(simonDiagramm2),
           New FrameworkPropertyMetadata(True, System.Windows.FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf ShowZoomBarChanged)))

    Private Shared Sub ShowZoomBarChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The default color of the fonts, labels and axis, specified as Color, e.g. Red, #FF0000 etc
    ''' </summary>
    Public Property FontColor() As String
        Get
            ' Converted to hex by EvaluateParameterColor; the default "Black" and any named or
            ' #RRGGBB text the parser accepts can be used.
            Return DirectCast(GetValue(FontColorProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(FontColorProperty, value)
        End Set
    End Property

    Public Shared ReadOnly FontColorProperty As DependencyProperty = DependencyProperty.Register(
           "FontColor",
           GetType(String),
           GetType(simonDiagramm2),
           New FrameworkPropertyMetadata("Black", System.Windows.FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf FontColorChanged)))

    Private Shared Sub FontColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' The border color of outer graph canvas, specified as Color, e.g. Red, #FF0000 etc
    ''' </summary>
    Public Property AxisBorderColor() As String
        Get
            Return DirectCast(GetValue(AxisBorderColorProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(AxisBorderColorProperty, value)
        End Set
    End Property

    Public Shared ReadOnly AxisBorderColorProperty As DependencyProperty = DependencyProperty.Register(
           "AxisBorderColor",
           GetType(String),
           GetType(simonDiagramm2),
           New FrameworkPropertyMetadata("Black", System.Windows.FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf AxisBorderColorChanged)))

    Private Shared Sub AxisBorderColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Controls the Legends Fontcolor
    ''' </summary>
    Public Property LegendFontColor() As String
        Get
            Return DirectCast(GetValue(LegendFontColorProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(LegendFontColorProperty, value)
        End Set
    End Property
    Public Shared ReadOnly LegendFontColorProperty As DependencyProperty = DependencyProperty.Register(
          "LegendFontColor",
          GetType(String),
          GetType(simonDiagramm2),
          New FrameworkPropertyMetadata("Black", System.Windows.FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf LegendFontColorChanged)))
    Private Shared Sub LegendFontColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Controls the Legends Background color
    ''' </summary>
    Public Property LegendBackgroundColor() As String
        Get
            Return DirectCast(GetValue(LegendBackgroundColorProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(LegendBackgroundColorProperty, value)
        End Set
    End Property
    Public Shared ReadOnly LegendBackgroundColorProperty As DependencyProperty = DependencyProperty.Register(
       "LegendBackgroundColor",
       GetType(String),
       GetType(simonDiagramm2),
       New FrameworkPropertyMetadata("Transparent", System.Windows.FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf LegendBackgroundColorChanged)))

    Private Shared Sub LegendBackgroundColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub


    ''' <summary>
    ''' Besides being read into the settings, this is written back by the settings' PropertyChanged
    ''' handler, so toggling ShowLegend in the settings changes this property on the live control.
    ''' </summary>
    Public Property ShowLegend() As Boolean
        Get
            Return CType(GetValue(ShowLegendProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowLegendProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowLegendProperty As DependencyProperty = DependencyProperty.Register(
           "ShowLegend",
           GetType(Boolean),
           GetType(simonDiagramm2),
           New FrameworkPropertyMetadata(True, System.Windows.FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf ShowLegVisChanged)))

    Private Shared Sub ShowLegVisChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub


    Public Property LegendPlacement() As LegendPlacement
        Get
            Return DirectCast(GetValue(LegendPlacementProperty), LegendPlacement)
        End Get
        Set(ByVal value As LegendPlacement)
            SetValue(LegendPlacementProperty, value)
        End Set
    End Property

    Public Shared ReadOnly LegendPlacementProperty As DependencyProperty = DependencyProperty.Register(
           "LegendPlacement",
           GetType(LegendPlacement),
           GetType(simonDiagramm2),
           New FrameworkPropertyMetadata(LegendPlacement.Right, System.Windows.FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf LegendPlacementChanged)))

    Private Shared Sub LegendPlacementChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub


    ''' <summary>
    ''' Default width 150, copied into the settings' LegendWidth.
    ''' </summary>
    Public Property LegendWidth() As Double
        Get
            Return DirectCast(GetValue(LegendWidthProperty), Double)
        End Get
        Set(ByVal value As Double)
            SetValue(LegendWidthProperty, value)
        End Set
    End Property

    Public Shared ReadOnly LegendWidthProperty As DependencyProperty = DependencyProperty.Register(
           "LegendWidth",
           GetType(Double),
           GetType(simonDiagramm2),
           New FrameworkPropertyMetadata(150.0, System.Windows.FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf LegendWidthChanged)))

    Private Shared Sub LegendWidthChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    'Only used to create the DiagramPropertyAttributeCollection
    Private Sub GetDependencyPropertyCollection(Optional printConsole As Boolean = False)
        ' Collects the names of the public shared DependencyProperty fields with "Property"
        ' removed and sorted, e.g. "MaxDataCountProperty" becomes "MaxDataCount"; nothing is
        ' written unless printConsole is True.
        Dim members = Me.GetType().GetFields(Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public)

        Dim most = members.Where(Function(x) x.FieldType.Equals(GetType(DependencyProperty))).Select(Function(x) x.Name).Select(Function(x) x.Replace("Property", "")).OrderBy(Function(x) x)

        If printConsole = True Then
            Console.WriteLine(String.Join(Environment.NewLine, most))
            Console.WriteLine()
        End If
    End Sub
#End Region

    Private Async Sub LegendRequestRefreshHandler(sender As Object, e As EventArgs)
        Try
            ' The refresh is marshalled to the dispatcher so legend entries may raise their
            ' refresh request from any thread; exceptions are swallowed.
            Await Dispatcher.BeginInvoke(Sub() Me.LegendItemView?.Refresh())
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Splitview_PaneClosing(sender As Object, e As MahApps.Metro.Controls.SplitViewPaneClosingEventArgs)

    End Sub

    Private Sub OpenColorPicker(sender As Object, e As MouseButtonEventArgs)
        Try
            If TypeOf sender Is FrameworkElement = False Then
                Exit Try
            End If

            ' The legend entry is taken from the sender's Tag; senders without one open no picker.
            Dim senderElement As FrameworkElement = sender
            Dim legendEntry As clsDiagramLegendEntry = senderElement.GetTag(Of clsDiagramLegendEntry)

            If legendEntry Is Nothing Then
                Exit Try
            End If

            Dim targetDK As clsDiagramDataKonfig = legendEntry.DiagramDK
            Dim newPicker As New winColorPicker
            ' The two-way binding with PropertyChanged trigger writes each color picked straight
            ' into the entry's DiagramColor while the dialog is still open.
            Dim targetBinding As New Binding() With {.Source = targetDK,
                                                     .Path = New PropertyPath("DiagramColor"),
                                                     .Mode = BindingMode.TwoWay,
                                                     .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged}
            newPicker.SetBinding(winColorPicker.ColorProperty, targetBinding)

            newPicker.ShowDialog()

            ' ShowDialog blocks until the picker closes; clearing the property then removes the
            ' binding so the discarded picker stays detached from the DK entry.
            newPicker.ClearValue(winColorPicker.ColorProperty)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Compares if the settings of the currently displayed DiagramSettings 
    ''' are equal to the one from another SimonControlBase
    ''' </summary>
    ''' <param name="other"></param>
    ''' <returns></returns>
    Public Function SettingsHashEqualTo(other As simonDiagramm2) As Boolean
        ' Compares the hashes held by the two settings objects, not the hashes of the diagram
        ' parameters.
        Return Me.DiagramSettings.HashEqualTo(other.DiagramSettings)
    End Function

    ''' <summary>
    ''' Compares if the settings of the currently displayed DiagramSettings 
    ''' are equal to another provided clsDiagramSettings type
    ''' </summary>
    ''' <param name="otherSettings"></param>
    ''' <returns></returns>
    Public Function SettingsHashEqualTo(otherSettings As clsDiagramSettings) As Boolean
        Return Me.DiagramSettings.HashEqualTo(otherSettings)
    End Function

End Class
