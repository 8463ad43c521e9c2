' Hosts a SiMon schema view: it turns a named schema or a raw XAML string into WPF elements,
' places them in a named grid inside its template, and wires the SiMon controls in that tree to
' data configurations and navigation handlers. Both OnApplyTemplate and Loaded call LoadContent,
' which loads the start schema once and then runs a background task that drains cached debug logs
' into LoggingCollection. Button, timeout and refresh controls feed the ChangeXamlContent →
' BuildFrameworkElement → LoadXaml/ApplyFrameworkElement path. Unparented schema elements are
' reused from _CachedSchemaElements, and websocket schema updates evict entries from it.
' DataContext is the control itself, so the fallback properties and the indexer answer bindings
' that have no other source.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Threading
Imports MahApps.Metro.Controls
Imports SiMon_Classes
Imports PelroVan.WPF.Controls
Imports PelroVan.WPF.Services
Imports SiMon_Common.Services
Imports SiMon_Common.Interfaces.Services
Imports SiMon_Languages
Imports CommunityToolkit.Mvvm.Messaging.Abstractions
Imports CommunityToolkit.Mvvm.Messaging

''' <summary>
''' A lookless control. Its visual parts come from the default style named in the shared
''' constructor, and every template part it uses is optional and found by name.
''' </summary>
Public Class XamlDisplay
    Inherits UserControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised when a simonButton in the loaded content signals that it wants to quit. Closing the
    ''' host is left to the subscriber.
    ''' </summary>
    Public Event WantsToClose As EventHandler
    ''' <summary>
    ''' Raised after each content change made through a grid name, carrying the schema or content,
    ''' the grid name and the replaces. It is raised even when nothing was loaded.
    ''' </summary>
    Public Event NavigationToSchema As EventHandler(Of ChangeXamlEventArgs)
    ''' <summary>
    ''' Placeholder schema body that InitializeSiMonRefreshXAML stores for a refresh control whose
    ''' schema is not in the cache yet.
    ''' </summary>
    Private Const _DefaultReplaceXamlContent As String = "<Label Content=""RefreshXAML"" />"
    Private Shared ReadOnly _XamlReader As New XamlReader()

    Shared Sub New()
        ' The template with the parts OnApplyTemplate looks for is the default style in Themes/Generic.xaml.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(XamlDisplay), New FrameworkPropertyMetadata(GetType(XamlDisplay)))
    End Sub
    ''' <summary>
    ''' Shared store of data configurations, schemas, images and push/websocket sources. Popout
    ''' windows opened from here reuse the same instance, so clearing it affects them too.
    ''' </summary>
    Private ReadOnly _Cache As clsCache
    Private ReadOnly _XamlSchemaProvider As XamlSchemaProvider
    ''' <summary>
    ''' Passed to SiMonXamlLoader on every load. Popout displays created here always get False.
    ''' </summary>
    Private ReadOnly _IsLazy As Boolean
    Private ReadOnly _DatakonfigProvider As DatakonfigProvider
    ''' <summary>
    ''' Fallback returned by the indexer when a key has no data configuration. It is looked up once
    ''' per instance under a fixed name.
    ''' </summary>
    Private ReadOnly _DkNotFound As clsDataKonfig
    Private ReadOnly _LoggingThread As Thread
    Private ReadOnly _DialogService As ISimonDialogService
    Private ReadOnly _LoggingTaskCancellationTokenSource As CancellationTokenSource
    Private ReadOnly _XamlReplacer As IXamlReplacer
    Private ReadOnly _CultureInfo As CultureInfo
    ''' <summary>
    ''' Per-instance cache of parsed schema roots, keyed by schema name only. A single replace value
    ''' is not part of the key. Entries are added only for cacheable requests and removed by
    ''' websocket updates or ClearCachedSchemas.
    ''' </summary>
    Private ReadOnly _CachedSchemaElements As New Dictionary(Of String, CachedSchema)
    ''' <summary>
    ''' True for displays opened as popouts, where IsCacheableSchema turns caching off for the
    ''' initial schema.
    ''' </summary>
    Private ReadOnly _IsPopoutWindow As Boolean = False
    ''' <summary>
    ''' When False, the first load turns the cache's diagram storage timer on or off, depending on
    ''' whether a diagram control was met.
    ''' </summary>
    Private ReadOnly _HasNavigation As Boolean = True
    Private ReadOnly _TargetSchemaIsXamlString As Boolean
    ''' <summary>
    ''' Schema name, or XAML text when _TargetSchemaIsXamlString is set, loaded into gdMain. When
    ''' empty, the cache's start-up schema is used instead.
    ''' </summary>
    Private ReadOnly _InitialisingTargetSchema As String
    Private ReadOnly _InitialisingReplaces As String()
    ''' <summary>
    ''' Limits LoadContent to one run at a time, because OnApplyTemplate and Loaded can both start
    ''' it.
    ''' </summary>
    Private ReadOnly _LoadContentSemaphore As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Taken from the constructor. It decides whether LoadContent starts the log-draining task.
    ''' _IsLoggingTaskActive stops that task from being started twice.
    ''' </summary>
    Private _IsLoggingActive As Boolean = False
    Private _IsLoggingTaskActive As Boolean = False
    ''' <summary>
    ''' Cleared in LoadContent's Finally block, so the initial schema is attempted only once, even
    ''' when that attempt fails.
    ''' </summary>
    Private _IsFirstLoad As Boolean = True
    ''' <summary>
    ''' Set by GoThroughXamlItems when a simonDiagramm or simonDiagramm2 is walked, and never reset
    ''' here. Read only on the first load.
    ''' </summary>
    Private _HasDiagramControl As Boolean = False

    ''' <summary>
    ''' Parsed XAML of the last successful load, shown by ShowLatestXamlCode. Failed loads leave the
    ''' previous value.
    ''' </summary>
    Private _LatestGeneratedXamlCode As String

    ''' <summary>
    ''' Root content grid from the template. The grid name "gdMain" maps straight to it, and every
    ''' other target grid is searched for beneath it.
    ''' </summary>
    Private gdMain As Grid
    Private _OpenDetailsHyperlink As Hyperlink
    Private _CloseDetailsButton As Button

    ''' <summary>
    ''' Parameter-list constructor. Any service left as Nothing is built from the cache with Nothing
    ''' for the rest of its arguments. The culture falls back to CurrentCulture, and the version
    ''' falls back to the assembly version.
    ''' </summary>
    Public Sub New(cache As clsCache,
                   Optional targetSchema As String = "",
                   Optional replaces() As String = Nothing,
                   Optional startLoggingThread As Boolean = True,
                   Optional isPreviewView As Boolean = False,
                   Optional dialogService As ISimonDialogService = Nothing,
                   Optional showExceptionContent As Boolean = False,
                   Optional isPopoutWindow As Boolean = False,
                   Optional cultureInfo As CultureInfo = Nothing,
                   Optional targetSchemaIsXamlString As Boolean = False,
                   Optional xamlReplacer As IXamlReplacer = Nothing,
                   Optional datakonfigProvider As DatakonfigProvider = Nothing,
                   Optional xamlSchemaProvider As XamlSchemaProvider = Nothing,
                   Optional customVersion As Version = Nothing,
                   Optional isLazy As Boolean = False)
        _IsPopoutWindow = isPopoutWindow
        _Cache = cache
        _XamlSchemaProvider = If(xamlSchemaProvider, New XamlSchemaProvider(cache, Nothing))
        _IsLazy = isLazy

        _DatakonfigProvider = If(datakonfigProvider, New DatakonfigProvider(cache, Nothing))
        _DkNotFound = _DatakonfigProvider.GetDatakonfig("@xNetViewerDkNotFound")
        _DialogService = dialogService
        ' The replacer gets the cache's user XAML tag and is told the viewer version two lines
        ' below, before any load uses it.
        _XamlReplacer = If(xamlReplacer, New RegexXamlReplacer(cache, cache.UserXAMLTag, Nothing, Nothing, Nothing))
        _CultureInfo = If(cultureInfo, CultureInfo.CurrentCulture)
        _InitialisingReplaces = replaces
        _InitialisingTargetSchema = targetSchema
        _TargetSchemaIsXamlString = targetSchemaIsXamlString
        ShowExceptionNotification = showExceptionContent
        ViewerVersion = ResolveViewerVersion(customVersion)
        _XamlReplacer.SetCurrentVersion(ViewerVersion)
        ' Making the control its own DataContext is why LastValue, bez, Einheit, Datum and the
        ' indexer exist. Bindings in loaded content that carry no source resolve against this
        ' class.
        DataContext = Me
        _IsLoggingActive = startLoggingThread
        _LoggingTaskCancellationTokenSource = New CancellationTokenSource
        ' Subscribes to Loaded/Unloaded and to the cache's push and websocket sources. Those cache
        ' subscriptions are undone only by CleanUp.
        AddEventHandler()
    End Sub

    ''' <summary>
    ''' Same setup as the other constructor, but the services and options come in bundles, and a
    ''' Nothing bundle becomes a default instance. This is the only constructor that sets
    ''' _HasNavigation.
    ''' </summary>
    Public Sub New(cache As clsCache,
                   Optional targetSchema As String = "",
                   Optional targetSchemaIsXamlString As Boolean = False,
                   Optional replaces() As String = Nothing,
                   Optional services As XamlDisplayServiceManager = Nothing,
                   Optional options As XamlDisplayOptions = Nothing,
                   Optional isLazy As Boolean = False)
        services = If(services, New XamlDisplayServiceManager())
        options = If(options, New XamlDisplayOptions)
        _IsPopoutWindow = options.IsPopoutWindow
        _Cache = cache
        _XamlSchemaProvider = If(services.XamlSchemaProvider, New XamlSchemaProvider(cache, Nothing))
        _IsLazy = isLazy

        _DatakonfigProvider = If(services.DatakonfigProvider, New DatakonfigProvider(cache, Nothing))
        _DkNotFound = _DatakonfigProvider.GetDatakonfig("@xNetViewerDkNotFound")
        _DialogService = services.DialogService
        _XamlReplacer = If(services.XamlReplacer, New RegexXamlReplacer(cache, cache.UserXAMLTag, Nothing, Nothing, Nothing))
        _CultureInfo = If(options.Culture, CultureInfo.CurrentCulture)
        _InitialisingReplaces = replaces
        _InitialisingTargetSchema = targetSchema
        _TargetSchemaIsXamlString = targetSchemaIsXamlString
        _HasNavigation = options.HasNavigation
        ShowExceptionNotification = options.ShowExceptionContent
        ViewerVersion = ResolveViewerVersion(options.ViewerVersion)
        _XamlReplacer.SetCurrentVersion(ViewerVersion)
        DataContext = Me
        _IsLoggingActive = options.StartLoggingThread
        _LoggingTaskCancellationTokenSource = New CancellationTokenSource
        AddEventHandler()
    End Sub
    ''' <summary>
    ''' Opens a non-modal window over LoggingCollection, centred on the given owner.
    ''' </summary>
    Friend Sub ShowDebug(ownerWindow As Window)
        Dim debugWindow As New winDebugWindow(LoggingCollection) With {
            .Owner = ownerWindow,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner
        }
        debugWindow.Show()
    End Sub
    Friend Sub ShowLatestXamlCode(ownerWindow As Window)
        Dim xamlCodeWin As New CodeEditorWindow("Latest xaml code", _LatestGeneratedXamlCode) With {
            .IsReadOnly = True,
            .Owner = ownerWindow,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner
        }
        xamlCodeWin.Show()
    End Sub
    ''' <summary>
    ''' Shows the cache's whole data-configuration dictionary, not only the entries this display
    ''' touched.
    ''' </summary>
    Friend Sub ShowDKsInViewer(ownerWindow As Window)
        Dim debugDkWindow As New winDebugDKWindow(_Cache.NewDKCacheDictionary) With {
            .Owner = ownerWindow,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner
        }
        debugDkWindow.Show()
    End Sub
    ''' <summary>
    ''' Turns each dictionary value into a log entry that holds its last update time and its name.
    ''' Dictionary order is kept.
    ''' </summary>
    Private Function DKListToLog(inputList As clsObservableConcurrentDictionary(Of String, clsDataKonfig)) As ObservableCollection(Of LoggingHelper)
        Dim retval As New ObservableCollection(Of LoggingHelper)
        For Each kvp In inputList
            Dim itm = kvp.Value
            Dim logItem = New LoggingHelper(itm.LastValueUpdate, itm.sName)
            retval.Add(logItem)
        Next
        Return retval
    End Function

    Friend Sub ShowCachedSchemaInfo(ownerWindow As Window)
        Dim schemaInfoWindow = New CodeEditorWindow("Cached schema info", GetCachedSchemaInfo()) With {
            .IsReadOnly = True,
            .Owner = ownerWindow,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner
        }
        schemaInfoWindow.Show()
    End Sub


    ''' <summary>
    ''' Call this when the host goes away. It detaches from the cache's push and websocket sources
    ''' and cancels the token watched by LoggingHandler. Popout windows call it from their Closed
    ''' handler.
    ''' </summary>
    Public Sub CleanUp()
        RemoveEventHandler()
        _LoggingTaskCancellationTokenSource?.Cancel()
    End Sub

    ''' <summary>
    ''' Clears the shared cache's collections. Every display that uses the same cache instance sees
    ''' them emptied.
    ''' </summary>
    Public Sub CleanUpCache()
        _Cache.NewDKCacheDictionary.Clear()
        _Cache.CachedImages.Clear()
        _Cache.CachedSchemaXAML.Clear()
        _Cache.CachedXNSystem.Clear()
    End Sub

    ''' <summary>
    ''' Empties only this instance's parsed-element cache, so the next request for each schema is
    ''' parsed again.
    ''' </summary>
    Friend Sub ClearCachedSchemas()
        Dim oldCacheElementCount = _CachedSchemaElements.Count
        _CachedSchemaElements.Clear()
        Debug.WriteLine($"Cleared {oldCacheElementCount} cached elements.")
    End Sub

    Private Sub AddEventHandler()
        AddHandler Loaded, AddressOf XamlDisplay_Loaded
        AddHandler Unloaded, AddressOf XamlDisplay_Unloaded
        Dim pushDk = _Cache.xNetDKPush
        ' Each handler is attached only when its source exists when the control is built. A source
        ' set on the cache later is never subscribed, and RemoveEventHandler reads the same
        ' properties again when detaching.
        If pushDk IsNot Nothing Then AddHandler pushDk.PropertyChanged, AddressOf xNetDKPush_PropertyChangedHandler

        Dim websocketHandler = _Cache.WebsocketHandler
        If websocketHandler IsNot Nothing Then AddHandler websocketHandler.SchemaContentChanged, AddressOf WebsocketHandler_SchemaContentChanged
    End Sub

    Private Sub RemoveEventHandler()
        Dim pushDk = _Cache.xNetDKPush
        If pushDk IsNot Nothing Then RemoveHandler pushDk.PropertyChanged, AddressOf xNetDKPush_PropertyChangedHandler

        Dim websocketHandler = _Cache.WebsocketHandler
        If websocketHandler IsNot Nothing Then RemoveHandler websocketHandler.SchemaContentChanged, AddressOf WebsocketHandler_SchemaContentChanged
    End Sub

    Private Sub xNetDKPush_PropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        If Not String.Equals(e.PropertyName, NameOf(clsDataKonfig.LastValue)) Then Exit Sub
        Dim dk = TryCast(sender, clsDataKonfig)
        If dk Is Nothing Then Exit Sub
    End Sub

    ''' <summary>
    ''' For each updated schema, its own cache entry is dropped, and so is any entry whose
    ''' ContainedIncludes lists it. For example, an update to "Header" removes a cached "Header" and
    ''' a cached "Main" that includes it. Only names found directly in ContainedIncludes are
    ''' matched. Dependent names are gathered in a set and removed after the loops, because
    ''' _CachedSchemaElements cannot be changed while it is being enumerated.
    ''' </summary>
    Private Sub WebsocketHandler_SchemaContentChanged(sender As Object, updatedSchemas As List(Of clsSchemaXAML))
        If sender Is Nothing Then Exit Sub
        Dim schemasToRemoveFromCache As New HashSet(Of String)()
        For Each schemaXaml In updatedSchemas
            Dim schemaName = schemaXaml.sName
            Dim wasRemoved = _CachedSchemaElements.Remove(schemaName)
            If wasRemoved Then
                Debug.WriteLine($"Schema {schemaName} was updated. Removed cached reference.")
            End If
            For Each cacheElement In _CachedSchemaElements
                If cacheElement.Value.ContainedIncludes.Contains(schemaName) Then
                    schemasToRemoveFromCache.Add(cacheElement.Key)
                End If
            Next
        Next
        Dim debugSb As New System.Text.StringBuilder()
        debugSb.AppendLine("Removed schemas from active cache:")
        For Each schemaName In schemasToRemoveFromCache
            _CachedSchemaElements.Remove(schemaName)
            debugSb.AppendLine(schemaName)
        Next
        Debug.WriteLine(debugSb.ToString())
    End Sub
    ''' <summary>
    ''' Runs on every Loaded event, and only while visible. After the first load, LoadContent only
    ''' restarts logging if needed and reopens issue details.
    ''' </summary>
    Private Async Sub XamlDisplay_Loaded(sender As Object, e As RoutedEventArgs)
        If IsVisible Then
            Await LoadContent()
        End If
    End Sub
    Private Sub XamlDisplay_Unloaded(sender As Object, e As RoutedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub
    Private Sub OpenXamlDetails_Click(sender As Object, e As RoutedEventArgs)
        OpenXamlDetails()
    End Sub

    Private Sub CloseXamlDetails_Click(sender As Object, e As RoutedEventArgs)
        IsXamlIssueDetailOpen = False
    End Sub
    ''' <summary>
    ''' The flag is set before the editor check, so the details panel opens even without a code
    ''' editor part. UpdateLayout forces layout first, so the highlight and the scroll act on the
    ''' editor's current text. Any failure while highlighting is ignored.
    ''' </summary>
    Private Sub OpenXamlDetails()
        IsXamlIssueDetailOpen = True
        If _XamlCodeEditor Is Nothing Then Exit Sub
        Try
            _XamlCodeEditor.RemoveAllCustomLineHighlights()
            UpdateLayout()
            Dim line = XamlIssueLine
            _XamlCodeEditor.HighlightLine(line, Brushes.Black, Brushes.IndianRed)
            _XamlCodeEditor.ScrollToLine(line)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns the provider's data configuration, marked for refresh. A missing one is added to the
    ''' cache as a temporary string entry whose name and description are both sName and whose value
    ''' is "0". A newly added entry is returned without the refresh mark. If the provider or cache
    ''' throws, the error is logged and the result is Nothing.
    ''' </summary>
    Private Function AddToDataKCollIfNotExists(sName As String) As clsDataKonfig
        Dim retval As clsDataKonfig = Nothing
        Try
            retval = _DatakonfigProvider.GetDatakonfig(sName)
            If retval Is Nothing Then
                retval = _Cache.AddTempDataKonfig(sName, sName, "0", 0, 0, 0, 0, clsDataKonfig.DataKonfigTyp._String, "", 0, False, False, 0)
                Return retval
            End If
            retval.ToRefresh = 1
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Every message is traced. It is pushed only when the cache has a push data configuration and
    ''' the message is not blank, by writing it to that configuration's LastValue.
    ''' </summary>
    Public Sub ShowToast(message As String)
        Trace.TraceInformation(message)
        Dim push = _Cache.xNetDKPush
        If push Is Nothing Then Exit Sub
        If String.IsNullOrWhiteSpace(message) Then Exit Sub
        push.LastValue = message
    End Sub

    ''' <summary>
    ''' Invoke with Send priority runs the update synchronously and ahead of queued work. That way
    ''' the busy state and message are set before the caller starts loading, even when the call
    ''' comes from another thread.
    ''' </summary>
    Private Sub ShowBusy(busy As Boolean, Optional message As String = "")
        Dim uiDispatcher = Application.Current.Dispatcher
        uiDispatcher.Invoke(
            Sub()
                IsBusy = busy
                BusyMessage = message
                UpdateLayout()
            End Sub, DispatcherPriority.Send)
    End Sub

    ''' <summary>
    ''' An explicit version wins. Otherwise the assembly version is used.
    ''' </summary>
    Private Function ResolveViewerVersion(Optional customVersion As Version = Nothing) As Version
        If customVersion IsNot Nothing Then Return customVersion
        Return modAssembly.GetAssemblyVersion()
    End Function

    Private Sub LogMessage(message As String, Optional ex As Exception = Nothing)
        Dim item = New LoggingHelper(DateTime.Now, message, ex)

        AddLoggingToCollection(item)
    End Sub

    ''' <summary>
    ''' LoggingCollection is bound in the UI, so the add is marshalled to the application
    ''' dispatcher. The background LoggingHandler task is the main caller.
    ''' </summary>
    Private Sub AddLoggingToCollection(item As LoggingHelper)
        Dim uiDispatcher = Application.Current.Dispatcher
        uiDispatcher.Invoke(Sub() LoggingCollection.Add(item))
    End Sub


    ''' <summary>
    ''' Walks the logical content of a loaded schema depth first. It gives SiMon controls the cache
    ''' and dialog service, binds or registers their data configurations, and attaches navigation,
    ''' popout, quit and timeout handlers. The walk goes into tooltips, TreeViewItem headers, panel
    ''' children, items, content and decorator children. createBindings only matters for the early
    ''' exit when both flags are False. ApplyFrameworkElement always passes addEventHandler True, so
    ''' the walk always runs. Errors are logged per item, so a failing item stops only its own
    ''' subtree.
    ''' </summary>
    Private Sub GoThroughXamlItems(item As Object, createBindings As Boolean, addEventHandler As Boolean)
        Try
            If item Is Nothing Then Exit Sub
            If Not createBindings AndAlso Not addEventHandler Then Exit Sub

            If TypeOf item Is SimonControlBase Then
                Dim xamlControl = CType(item, SimonControlBase)
                xamlControl.CacheInstance = _Cache
                xamlControl.DialogService = _DialogService
            End If

            If TypeOf item Is FrameworkElement Then
                Dim frameworkElement = CType(item, FrameworkElement)
                If frameworkElement.ToolTip IsNot Nothing Then
                    GoThroughToolTipItems(item, createBindings, addEventHandler)
                End If
            End If

            ' A TreeViewItem is also an ItemsControl. Its header is walked here and its items by
            ' the branch below.
            If TypeOf item Is TreeViewItem Then
                Dim tvItem As TreeViewItem = CType(item, TreeViewItem)
                If tvItem.Header IsNot Nothing Then
                    GoThroughXamlItems(tvItem.Header, createBindings, addEventHandler)
                End If
            End If

            ' Only the first matching container kind is followed, so a type that is both an
            ' ItemsControl and something later in the chain is walked only through its items.
            If TypeOf item Is Panel Then
                For Each kid In CType(item, Panel).Children
                    GoThroughXamlItems(kid, createBindings, addEventHandler)
                Next
            ElseIf TypeOf item Is ItemsControl Then
                For Each kid In CType(item, ItemsControl).Items
                    GoThroughXamlItems(kid, createBindings, addEventHandler)
                Next
            ElseIf TypeOf item Is ContentControl Then
                GoThroughXamlItems(CType(item, ContentControl).Content, createBindings, addEventHandler)
            ElseIf TypeOf item Is Decorator Then
                GoThroughXamlItems(CType(item, Decorator).Child, createBindings, addEventHandler)
            End If

            'Einzelne items
            Select Case item.GetType
                Case GetType(simonLabel)
                    With CType(item, simonLabel)
                        Dim sName As String = .TargetDataKonfig
                        If Not String.IsNullOrEmpty(sName) Then
                            Dim dk = AddToDataKCollIfNotExists(sName)
                            ' Binding the DataContext to the data configuration lets the control's
                            ' own template bindings read that configuration's members.
                            CType(item, FrameworkElement).SetBinding(FrameworkElement.DataContextProperty, New Binding With {.Source = dk})
                        End If
                        Exit Select
                    End With
                Case GetType(simonTemplateLabel)
                    With CType(item, simonTemplateLabel)
                        Dim sName As String = .TargetDataKonfig
                        If Not String.IsNullOrEmpty(sName) Then
                            Dim dk = AddToDataKCollIfNotExists(sName)
                            CType(item, FrameworkElement).SetBinding(FrameworkElement.DataContextProperty, New Binding With {.Source = dk})
                        End If
                        Exit Select
                    End With
                Case GetType(simonText)
                    With CType(item, simonText)
                        Dim sName As String = .TargetDataKonfig
                        If Not String.IsNullOrEmpty(sName) Then
                            ' simonText only makes sure its data configuration exists and is
                            ' marked for refresh. No DataContext binding is set for it.
                            Dim dk = AddToDataKCollIfNotExists(sName)
                        End If
                        Exit Select
                    End With


                Case GetType(simonRefreshXAML)
                    Dim refreshXaml = CType(item, simonRefreshXAML)
                    InitializeSiMonRefreshXAML(refreshXaml)
                Case GetType(simonDataDisplay)
                    Dim dataDisplay = CType(item, simonDataDisplay)
                    InitializeSiMonDataDisplay(dataDisplay)
                Case GetType(simonComboBox)
                    With CType(item, simonComboBox)
                        Dim sName As String = .TargetDataKonfig
                        If Not String.IsNullOrEmpty(sName) Then
                            Dim dk = AddToDataKCollIfNotExists(sName)
                            CType(item, FrameworkElement).SetBinding(FrameworkElement.DataContextProperty, New Binding With {.Source = dk})
                        End If
                        Exit Select
                    End With

                Case GetType(simonMessageSiMonMulti)
                    With CType(item, simonMessageSiMonMulti)
                        .lstCalc.ItemsSource = _Cache.SiMonUDPList
                        Exit Select
                    End With

                Case GetType(simonControlToggle)
                    With CType(item, simonControlToggle)
                        Dim sNames As String = .TargetDataKonfig
                        If Not String.IsNullOrEmpty(sNames) Then
                            ' TargetDataKonfig can hold several names separated by "|". For
                            ' example, "A|B" registers "A" and "B" in turn.
                            For Each sName In sNames.Split("|")
                                Dim dk = AddToDataKCollIfNotExists(sName)
                            Next
                        End If
                        Exit Select
                    End With

                Case GetType(simonButton)
                    ' A cached element can be walked again each time it is reused. Removing the
                    ' handlers first keeps one subscription per event instead of one per walk.
                    Try
                        RemoveHandler CType(item, simonButton).sbOpenSchemaInNewWindow, AddressOf OpenSchemaInNewWindow
                        RemoveHandler CType(item, simonButton).sbChangeXAML, AddressOf SimonButtonClickHandler
                        RemoveHandler CType(item, simonButton).sbWantsToQuit, AddressOf XamlControlWantsToClose
                    Catch ex As Exception
                        Logging.LogError(ex)
                    End Try
                    AddHandler CType(item, simonButton).sbOpenSchemaInNewWindow, AddressOf OpenSchemaInNewWindow
                    AddHandler CType(item, simonButton).sbChangeXAML, AddressOf SimonButtonClickHandler
                    AddHandler CType(item, simonButton).sbWantsToQuit, AddressOf XamlControlWantsToClose

                Case GetType(simonPopout)
                    Try
                        RemoveHandler CType(item, simonPopout).sbOpenSchemaInNewWindow, AddressOf OpenSchemaInNewWindow
                    Catch ex As Exception
                        Logging.LogError(ex)
                    End Try
                    AddHandler CType(item, simonPopout).sbOpenSchemaInNewWindow, AddressOf OpenSchemaInNewWindow

                Case GetType(simonControl)
                    With CType(item, simonControl)
                        Dim sNames As String = .TargetDataKonfig
                        If Not String.IsNullOrEmpty(sNames) Then
                            For Each sName In sNames.Split("|")
                                Dim dk = AddToDataKCollIfNotExists(sName)
                            Next
                        End If
                        Exit Select
                    End With
                Case GetType(simonContainer)
                    Exit Select
                Case GetType(simonImage)
                    With CType(item, simonImage)
                        Dim sName As String = .TargetDataKonfig
                        If Not String.IsNullOrEmpty(sName) Then
                            Dim dk = AddToDataKCollIfNotExists(sName)
                            CType(item, FrameworkElement).SetBinding(FrameworkElement.DataContextProperty, New Binding With {.Source = dk})
                        End If
                        Exit Select
                    End With
                Case GetType(simonJogButton)
                    Exit Select
                Case GetType(simonZoom)
                    ' The inner content of a zoom control is walked explicitly, in addition to the
                    ' generic container branches above.
                    With CType(item, simonZoom)
                        Dim innerContent = .InnerContent
                        GoThroughXamlItems(innerContent, createBindings, addEventHandler)
                        Exit Select
                    End With

                Case GetType(simonTimeout)
                    With CType(item, simonTimeout)
                        Dim innerContent = .InnerContent
                        GoThroughXamlItems(innerContent, createBindings, addEventHandler)
                        Try
                            RemoveHandler CType(item, simonTimeout).stResetXAML, AddressOf SimonTimeoutResetHandler
                        Catch ex As Exception
                            Logging.LogError(ex)
                        End Try

                        AddHandler CType(item, simonTimeout).stResetXAML, AddressOf SimonTimeoutResetHandler
                        Exit Select
                    End With
                ' Only records that a diagram exists. LoadContent uses this on the first load to
                ' choose the diagram storage timer state.
                Case GetType(simonDiagramm)
                    _HasDiagramControl = True
                Case GetType(simonDiagramm2)
                    _HasDiagramControl = True
                Case Else
                    Exit Select

            End Select

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Walks whatever a FrameworkElement holds as its ToolTip, using the same container rules as
    ''' GoThroughXamlItems and handing each child back to it. A ToolTip that is a plain string or
    ''' another leaf is skipped.
    ''' </summary>
    Private Sub GoThroughToolTipItems(item As Object, createBindings As Boolean, addEventHandler As Boolean)
        Try

            If item Is Nothing Then Exit Sub
            If Not TypeOf item Is FrameworkElement Then Exit Sub
            Dim frameworkElement = CType(item, FrameworkElement)
            If frameworkElement.ToolTip Is Nothing Then Exit Sub
            If Not createBindings AndAlso Not addEventHandler Then Exit Sub

            Dim tooltipObj = frameworkElement.ToolTip

            If TypeOf item Is SimonControlBase Then
                Dim xamlControl = CType(item, SimonControlBase)
                xamlControl.CacheInstance = _Cache
                xamlControl.DialogService = _DialogService
            End If


            If TypeOf tooltipObj Is Panel Then
                For Each kid In CType(tooltipObj, Panel).Children
                    GoThroughXamlItems(kid, createBindings, addEventHandler)
                Next
            ElseIf TypeOf tooltipObj Is ItemsControl Then
                For Each kid In CType(tooltipObj, ItemsControl).Items
                    GoThroughXamlItems(kid, createBindings, addEventHandler)

                Next
            ElseIf TypeOf tooltipObj Is ContentControl Then
                GoThroughXamlItems(CType(tooltipObj, ContentControl).Content, createBindings, addEventHandler)

            ElseIf TypeOf tooltipObj Is Decorator Then
                GoThroughXamlItems(CType(tooltipObj, Decorator).Child, createBindings, addEventHandler)
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ensures the cache holds a schema under the control's DataKonfig name, seeding it with the
    ''' placeholder label. It then needs a matching entry in NewDKCacheDictionary, and without one
    ''' it stops before attaching anything. The control's RealXAML is bound to that configuration's
    ''' LastValue.
    ''' </summary>
    Private Sub InitializeSiMonRefreshXAML(item As simonRefreshXAML)
        If item Is Nothing Then Exit Sub
        Dim sName As String = item.DataKonfig
        If String.IsNullOrEmpty(sName) Then Exit Sub
        Dim schema = _Cache.CachedSchemaXAML.FirstOrDefault(Function(x) x.sName = sName)
        If schema Is Nothing Then
            Dim newSchema As New clsSchemaXAML With {.sName = sName, .bez = sName, .bXAML = _DefaultReplaceXamlContent}
            _Cache.CachedSchemaXAML.Add(newSchema)
            schema = newSchema
        End If

        If schema Is Nothing Then Exit Sub
        Dim currentDK As clsDataKonfig = Nothing
        If Not _Cache.NewDKCacheDictionary.TryGetValue(sName, currentDK) Then Exit Sub
        AddHandler item.RefreshContent, AddressOf SimonRefreshXAML_RefreshContent
        item.SetBinding(simonRefreshXAML.RealXAMLProperty,
                        New Binding With {.Source = currentDK, .Path = New PropertyPath(NameOf(clsDataKonfig.LastValue))})
        ' When the value is empty, the schema body is written into it, and the binding then
        ' carries it to RealXAML. For a new schema that body is the placeholder label.
        If Not currentDK.LastValue = "" Then
            currentDK.LastValue = currentDK.LastValue ' For updating the linked schema
        Else

            currentDK.LastValue = schema.bXAML
        End If

    End Sub

    ''' <summary>
    ''' Binds DisplayContent to the LastValue of the named data configuration. If the name is empty
    ''' or not found in NewDKCacheDictionary, the control is left unbound.
    ''' </summary>
    Private Sub InitializeSiMonDataDisplay(item As simonDataDisplay)
        If item Is Nothing Then Exit Sub
        Dim sName As String = item.TargetDataKonfig
        If String.IsNullOrEmpty(sName) Then Exit Sub

        Dim currentDK As clsDataKonfig = Nothing
        If Not _Cache.NewDKCacheDictionary.TryGetValue(sName, currentDK) Then Exit Sub

        item.SetBinding(simonDataDisplay.DisplayContentProperty,
                        New Binding With {.Source = currentDK, .Path = New PropertyPath(NameOf(clsDataKonfig.LastValue))})
    End Sub

    ''' <summary>
    ''' Matches only a Grid whose Name equals the target. It reports the match through the ByRef
    ''' argument.
    ''' </summary>
    Private Shared Function IsTargetGrid(item As Object, targetGridName As String, ByRef targetGrid As Grid) As Boolean
        If item Is Nothing Then Return False
        If TypeOf item IsNot Grid Then Return False
        Dim grd = CType(item, Grid)

        If Equals(grd.Name, targetGridName) Then
            targetGrid = grd
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Depth-first search under item for a Grid with the given name. The first match in traversal
    ''' order wins, and the early check on _retval stops every later branch once it is set. Only
    ''' Panels are tested, which covers Grid. Non-FrameworkElement content and tooltips are not
    ''' searched. When nothing matches, _retval stays Nothing.
    ''' </summary>
    Private Sub FindTargetGrid(item As Object, TargetName As String, ByRef _retval As Grid)
        Try
            If _retval IsNot Nothing Then Exit Sub
            If item Is Nothing Then Exit Sub
            If Not TypeOf item Is FrameworkElement Then Exit Sub

            If TypeOf item Is Panel Then
                If IsTargetGrid(item, TargetName, _retval) Then Exit Sub
                For Each kid In CType(item, Panel).Children
                    FindTargetGrid(kid, TargetName, _retval)
                Next
                Exit Sub
            End If

            If TypeOf item Is ItemsControl Then
                For Each kid In CType(item, ItemsControl).Items
                    FindTargetGrid(kid, TargetName, _retval)
                Next
                Exit Sub
            End If

            If TypeOf item Is ContentControl Then
                Dim content As Object = CType(item, ContentControl).Content
                FindTargetGrid(content, TargetName, _retval)
                Exit Sub
            End If

            If TypeOf item Is ContentPresenter Then
                Dim content = CType(item, ContentPresenter).Content
                FindTargetGrid(content, TargetName, _retval)
                Exit Sub
            End If

            If TypeOf item Is Decorator Then
                Dim content = CType(item, Decorator).Child
                FindTargetGrid(content, TargetName, _retval)
                Exit Sub
            End If

            Exit Sub
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the root element's ContextMenu with two entries. Both reopen this schema and its
    ''' replaces in a new window, and the second also lets the user edit the replaces first.
    ''' </summary>
    Private Sub AddPopupFeature(content As FrameworkElement, targetSchemaName As String, replaces As String())
        If content Is Nothing Then Exit Sub
        Try
            Dim args = New OpenSchemaInNewWindowEventArgs(targetSchemaName, replaces, False, Nothing)
            Dim menu = New ContextMenu
            Dim openInNewWindowArgs = New OpenSchemaInNewWindowEventArgs(targetSchemaName, replaces, False, Nothing)
            Dim openInNewWindowMenuItem As New MenuItem With {.Header = SiMon_Languages.Resources.element_in_new_view}
            AddHandler openInNewWindowMenuItem.Click, Sub() OpenSchemaInNewWindow(openInNewWindowArgs)
            menu.Items.Add(openInNewWindowMenuItem)
            Dim openInNewWindowScaryArgs = New OpenSchemaInNewWindowEventArgs(targetSchemaName, replaces, True, Nothing)
            Dim openInNewWindowScaryMenuItem As New MenuItem With {.Header = SiMon_Languages.Resources.element_in_new_view_edit_replaces}
            AddHandler openInNewWindowScaryMenuItem.Click, Sub() OpenSchemaInNewWindow(openInNewWindowScaryArgs)
            menu.Items.Add(openInNewWindowScaryMenuItem)
            content.ContextMenu = menu
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub OpenSchemaInNewWindow(sender As Object, e As OpenSchemaInNewWindowEventArgs)
        OpenSchemaInNewWindow(e)
    End Sub

    ''' <summary>
    ''' Builds a separate MetroWindow with its own messenger and dialog service. It shares this
    ''' display's cache, replacer, providers and version. The child is created as a popout, so its
    ''' initial schema is never cached. A different culture argument is not passed on, so the child
    ''' uses CurrentCulture.
    ''' </summary>
    Private Sub OpenSchemaInNewWindow(e As OpenSchemaInNewWindowEventArgs)
        Try
            If _Cache Is Nothing Then Exit Sub
            Dim editReplaces As Boolean = e.EditReplaces
            Dim schemaName As String = e.SchemaName
            Dim replaces() As String = e.Replaces
            Dim replaceColl As New List(Of String)
            Dim subWindow As New MetroWindow() With {
                .Language = XmlLanguage.GetLanguage(_CultureInfo.Name),
                .SizeToContent = SizeToContent.WidthAndHeight,
                .WindowStartupLocation = WindowStartupLocation.CenterScreen
            }
            ' Edited replaces are joined and split on "|" and each part is trimmed. For example,
            ' "A | B" becomes {"A","B"}. Cancelling the editor aborts the open. When replaces is
            ' Nothing the editor is never shown and the child gets no replaces.
            If replaces IsNot Nothing Then
                If editReplaces Then
                    Dim replaceEditor = New winStringEdit(String.Join("|", replaces))
                    If replaceEditor.ShowDialog() = True Then
                        Dim newReplaces = replaceEditor.CurrentValue.Split(New String() {"|"}, StringSplitOptions.None)
                        If newReplaces IsNot Nothing AndAlso newReplaces.Length > 0 Then
                            replaceColl.AddRange(newReplaces.Select(Function(s) s.Trim))
                        End If
                    Else
                        Exit Sub
                    End If
                Else
                    replaceColl.AddRange(replaces)
                End If

            End If

            Dim messenger As IMessenger = New WeakReferenceMessenger()
            Dim credentialHandler = New WindowsCredentialHandler()
            Dim credentialService = New DefaultCredentialService(credentialHandler)
            Dim localStorageService = New DefaultLocalStorageService(credentialService)
            Dim simonDialogService = New MetroDialogService(localStorageService, messenger, subWindow,
                                                            True)
            ' The positional arguments are: logging on, not a preview, the new dialog service,
            ' exception content hidden, popout True, default culture, name rather than XAML, the
            ' shared services, the current viewer version, and not lazy.
            Dim subDisplay = New XamlDisplay(_Cache, schemaName, replaceColl.ToArray, True, False, simonDialogService, False, True,
                                                Nothing, False,
                                                _XamlReplacer, _DatakonfigProvider, _XamlSchemaProvider,
                                                ViewerVersion, False)
            subWindow.Content = subDisplay
            ' Closing the popout detaches the child from the cache's push and websocket sources
            ' and stops its log task.
            AddHandler subWindow.Closed, Sub() subDisplay.CleanUp()
            subWindow.Show()
        Catch ex As Exception
            Logging.LogError(ex)

        End Try
    End Sub

    Private Sub OnNavigationToSchema(targetSchemaName As String, targetGridName As String, replaces() As String)
        RaiseEvent NavigationToSchema(Me, New ChangeXamlEventArgs(targetSchemaName, targetGridName, replaces))
    End Sub

    ''' <summary>
    ''' Looks up the template parts by name. A part that is missing leaves its field Nothing, and
    ''' the features that use it stay inactive. If gdMain is missing, the initial load only shows
    ''' the "target grid not found" toast. The first load is started here as well as from Loaded,
    ''' and the semaphore in LoadContent keeps those runs from overlapping.
    ''' </summary>
    Public Overrides Async Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        gdMain = TryCast(GetTemplateChild("gdMain"), Grid)
        _OpenDetailsHyperlink = TryCast(GetTemplateChild("PART_DetailsHyperlink"), Hyperlink)
        _CloseDetailsButton = TryCast(GetTemplateChild("PART_CloseDetailsButton"), Button)
        _ExceptionEditor = TryCast(GetTemplateChild("PART_ExceptionEditor"), BindableAvalonEditor)
        _XamlCodeEditor = TryCast(GetTemplateChild("PART_CodeEditor"), BindableAvalonEditor)
        _BusyControl = TryCast(GetTemplateChild("PART_BusyControl"), BusyControl)
        _ToastControl = TryCast(GetTemplateChild("PART_StatusToastControl"), ToastControl)
        If _OpenDetailsHyperlink IsNot Nothing Then AddHandler _OpenDetailsHyperlink.Click, AddressOf OpenXamlDetails_Click
        If _CloseDetailsButton IsNot Nothing Then AddHandler _CloseDetailsButton.Click, AddressOf CloseXamlDetails_Click

        Await LoadContent()
    End Sub

    ''' <summary>
    ''' Serialized by _LoadContentSemaphore. The first run loads the initial schema, and when
    ''' navigation is off it sets the diagram timer from what that load found. Each run starts the
    ''' log-draining task if logging is wanted and not yet running, then opens the issue details if
    ''' a parse problem is pending and notifications are on.
    ''' </summary>
    Private Async Function LoadContent() As Task
        Try
            Await _LoadContentSemaphore.WaitAsync()
            If _IsFirstLoad Then
                Await LoadInitialSchema()
                If Not _HasNavigation Then
                    If _HasDiagramControl Then
                        _Cache.EnableDiagramStorageTimer()
                    Else
                        _Cache.DisableDiagramStorageTimer()
                    End If
                End If
            End If
            If _IsLoggingActive AndAlso Not _IsLoggingTaskActive Then
                Dim token = _LoggingTaskCancellationTokenSource.Token
                ' The task is started without being awaited and is stopped only through the token
                ' cancelled in CleanUp.
                Task.Run(Sub() LoggingHandler(token))
                _IsLoggingTaskActive = True
                Trace.WriteLine("Logging task worker is now active")
            End If
            If ShowExceptionNotification AndAlso HasXamlIssue Then OpenXamlDetails()
        Catch ex As Exception
            Logging.LogError(ex)
        Finally
            _IsFirstLoad = False
            _LoadContentSemaphore.Release()
        End Try
    End Function

    ''' <summary>
    ''' Polls the cache's shared debug log collection every 100 ms and moves at most one message per
    ''' tick into LoggingCollection, which is roughly ten per second. Cancelling the token ends the
    ''' loop through the While check or through Task.Delay raising on cancellation.
    ''' </summary>
    Private Async Function LoggingHandler(token As CancellationToken) As Task
        Dim debugLogs = _Cache.XamlDebugLogs
        If debugLogs Is Nothing Then Exit Function
        Dim message As String = ""
        While Not token.IsCancellationRequested
            Await Task.Delay(100, token)
            If debugLogs.Count = 0 Then Continue While
            If Not debugLogs.TryTake(message) Then Continue While
            LogMessage(message, Nothing)
        End While
    End Function

    ''' <summary>
    ''' Always targets gdMain. With no configured target, the cache's StartUpSchema is loaded with
    ''' no replaces, as a schema name.
    ''' </summary>
    Private Async Function LoadInitialSchema() As Task
        If String.IsNullOrEmpty(_InitialisingTargetSchema) Then
            Await ChangeXamlContent(_Cache.StartUpSchema, "gdMain", Nothing, False, _IsPopoutWindow)
        Else
            Await ChangeXamlContent(_InitialisingTargetSchema, "gdMain", _InitialisingReplaces,
                                    _TargetSchemaIsXamlString, _IsPopoutWindow)
        End If
    End Function

    ''' <summary>
    ''' Reloads global resources, announces the refresh through the push value, then loads the
    ''' initial schema again. Clearing gdMain first detaches a previously cached root, so a cached
    ''' copy can be reused instead of parsed again.
    ''' </summary>
    Friend Async Function ManuallyUpdateXamlContent() As Task
        Try
            _Cache.CheckForGlobalResources()
            If _Cache.xNetDKPush IsNot Nothing Then _Cache.xNetDKPush.LastValue = SiMon_Languages.Resources.refresh_pressed
            Await LoadInitialSchema()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Async Sub event handler. Its failures are already logged inside ChangeXamlContent. Because
    ''' it passes no XAML-code or popout flag, the result is cacheable unless there are two or more
    ''' replaces.
    ''' </summary>
    Private Async Sub SimonButtonClickHandler(sender As Object, data As SimonButtonClickData)
        Dim targetGrid = data.TargetGrid
        Dim schemaName = data.SchemaName
        Dim replaces = data.Replaces
        Await ChangeXamlContent(schemaName, targetGrid, replaces, False, False)
    End Sub

    Private Async Sub SimonTimeoutResetHandler(sender As Object, data As SimonButtonClickData)
        Dim targetGrid = data.TargetGrid
        Dim schemaName = data.SchemaName
        Dim replaces = data.Replaces
        Await ChangeXamlContent(schemaName, targetGrid, replaces, False, False)
    End Sub

    ''' <summary>
    ''' A refresh control delivers new XAML text. The text is stored as the matching schema's body
    ''' and loaded as raw XAML into the control's own inner grid. Raw XAML is never cached. Nothing
    ''' becomes an empty string.
    ''' </summary>
    Private Async Sub SimonRefreshXAML_RefreshContent(sender As Object, e As RefreshXamlChangeContentEventArgs)
        Try
            Dim refreshXamlControl As simonRefreshXAML = e.RefreshControl
            Dim newXaml As String = e.XamlContent
            Dim sName As String = refreshXamlControl.DataKonfig
            Dim schema = _Cache.CachedSchemaXAML.FirstOrDefault(Function(f) f.sName = sName)
            Dim replaces = If(newXaml, "")
            If schema IsNot Nothing Then schema.bXAML = replaces ' Update schema, in case this is needed
            Await ChangeXamlContent(replaces, refreshXamlControl.gdsimonRefreshMain, Nothing, True, False)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Name-based entry point. "gdMain" maps straight to the template root, and any other name is
    ''' searched for beneath it. The busy overlay is shown for the whole call and hidden in Finally.
    ''' Navigation is reported after the load whether or not content appeared.
    ''' </summary>
    Private Async Function ChangeXamlContent(targetSchemaNameOrContent As String,
                                            targetGridName As String,
                                            Optional replaces() As String = Nothing,
                                            Optional targetSchemaIsXamlCode As Boolean = False,
                                            Optional isPopOutWindow As Boolean = False) As Task
        Try
            ShowBusy(True, "Loading xaml")
            Dim targetGrid As Grid = Nothing
            If targetGridName = "gdMain" Then
                targetGrid = gdMain
            Else
                FindTargetGrid(gdMain, targetGridName, targetGrid)
            End If
            Await ChangeXamlContent(targetSchemaNameOrContent, targetGrid, replaces, targetSchemaIsXamlCode, isPopOutWindow)
            OnNavigationToSchema(targetSchemaNameOrContent, targetGridName, replaces)
        Catch ex As Exception
            Logging.LogError(ex)
        Finally
            ShowBusy(False)
        End Try
    End Function

    ''' <summary>
    ''' Grid-based entry point. It delegates to BuildFrameworkElement, which applies the result to
    ''' the grid. Nothing is returned to the caller.
    ''' </summary>
    Public Async Function ChangeXamlContent(targetSchemaNameOrContent As String,
                                            targetGrid As Grid,
                                            Optional replaces() As String = Nothing,
                                            Optional targetSchemaIsXamlCode As Boolean = False,
                                            Optional isPopOutWindow As Boolean = False) As Task
        Try
            Dim resultFrameworkElement = Await BuildFrameworkElement(targetSchemaNameOrContent, targetGrid, replaces, targetSchemaIsXamlCode, isPopOutWindow)
            If resultFrameworkElement Is Nothing Then Exit Function

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Clears the target grid, then uses a cached root when one exists for a cacheable request, and
    ''' otherwise parses the XAML. A cached root that still has a parent is parsed afresh, because a
    ''' WPF element can have only one logical parent. Fresh cacheable results whose loader reports
    ''' them cacheable are stored. The chosen element is then decorated, walked and added to the
    ''' grid. Errors return Nothing.
    ''' </summary>
    Public Async Function BuildFrameworkElement(targetSchemaNameOrContent As String,
                                                    targetGrid As Grid,
                                                    Optional replaces() As String = Nothing,
                                                    Optional targetSchemaIsXamlCode As Boolean = False,
                                                    Optional isPopOutWindow As Boolean = False,
                                                    Optional applyToTargetGrid As Boolean = True) As Task(Of FrameworkElement)
        Try
            If targetGrid Is Nothing Then
                ShowToast(SiMon_Languages.Resources.targetgrid_not_found)
                Return Nothing
            End If
            ' Runs before the cache lookup. Clearing the grid releases the previously shown root,
            ' so a cached element that was displayed in this same grid becomes parentless and
            ' reusable.
            NullAllTargetGridChildren(targetGrid)
            Dim isFrameworkElementFromCache As Boolean = True
            Dim resultFrameworkElement As FrameworkElement = Nothing
            'Check for the cached schema first:
            If TryGetCachedSchema(targetSchemaNameOrContent, replaces,
                              targetSchemaIsXamlCode, isPopOutWindow, resultFrameworkElement) Then
                If resultFrameworkElement.Parent IsNot Nothing Then
                    Dim loaderResult = Await LoadXaml(targetSchemaNameOrContent, replaces, targetSchemaIsXamlCode)
                    resultFrameworkElement = loaderResult.ParsedElement
                Else
                    ' A reused cached root is passed on with createBindings False, which only
                    ' affects the early-exit check in GoThroughXamlItems.
                    isFrameworkElementFromCache = False
                    PrintCachedSchemas()
                End If
            Else
                'Not a cached schema. Means we need to do a full reload.
                Dim result = Await LoadXaml(targetSchemaNameOrContent, replaces, targetSchemaIsXamlCode)
                If result Is Nothing Then Exit Function
                resultFrameworkElement = result.ParsedElement
                Dim includes = result.Includes
                If IsCacheableSchema(replaces, targetSchemaIsXamlCode, isPopOutWindow) AndAlso result.IsCacheable Then
                    HandleSchemaCaching(targetSchemaNameOrContent, resultFrameworkElement, includes)
                    PrintCachedSchemas()
                End If
            End If
            Await ApplyFrameworkElement(resultFrameworkElement, targetSchemaNameOrContent, targetGrid, replaces, isFrameworkElementFromCache)
            Return resultFrameworkElement
        Catch ex As Exception
            Logging.LogError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' An existing entry only gets a new timestamp, and its element and includes are kept. A new
    ''' entry stores the element with its include set.
    ''' </summary>
    Private Sub HandleSchemaCaching(schemaName As String, loadedSchema As FrameworkElement, includes As HashSet(Of String))
        Dim isNewlyCached = False
        Dim cacheElement As CachedSchema = Nothing
        If _CachedSchemaElements.TryGetValue(schemaName, cacheElement) Then
            _CachedSchemaElements(schemaName).Timestamp = DateTime.Now
        Else
            cacheElement = New CachedSchema() With {
                .LoadedElement = loadedSchema,
                .Timestamp = DateTime.Now
            }
            cacheElement.UpdateIncludes(includes)
            _CachedSchemaElements.Add(schemaName, cacheElement)
            isNewlyCached = True
        End If
        If isNewlyCached Then
            Debug.WriteLine($"Schema {schemaName} has been cached")
            Exit Sub
        End If
        Debug.WriteLine($"Cached schema {schemaName} has been updated")
    End Sub
    Private Sub PrintCachedSchemas()
        Debug.WriteLine(GetCachedSchemaInfo())
    End Sub

    ''' <summary>
    ''' Column width is the longest cached name, but at least 14 ("Schema sName" plus two). For
    ''' example, keys of length 4 and 8 give 14, and a 20-character key gives 20. The dash rule is
    ''' one wider to cover the leading space. The include section lists each cached schema that has
    ''' includes, with the includes sorted alphabetically.
    ''' </summary>
    Friend Function GetCachedSchemaInfo() As String
        Dim sb As New Text.StringBuilder
        sb.AppendLine("=== Cached schemas ===").AppendLine()
        Dim maxNameLen As Integer = If(_CachedSchemaElements.Keys.ToList.Count > 0, _CachedSchemaElements.Keys.ToList.Max(Function(x) x.Length), 0)
        Dim minWidth As Integer = Math.Max(maxNameLen, "Schema sName".Length + 2)
        sb.Append(" ").Append(SizeStringToLength("Schema sName", minWidth, " "c, False)).Append(" | ") _
            .Append("Last caching").AppendLine()
        sb.Append("-"c, minWidth + 1).Append(" | ").Append("-"c, 25).AppendLine()
        For Each kvp In _CachedSchemaElements
            Dim sName = kvp.Key
            Dim schema = kvp.Value
            Dim timestamp = schema.Timestamp
            sb.AppendFormat(" {0} | {1}", SizeStringToLength(sName, minWidth, " "c, False), timestamp).AppendLine()
        Next
        sb.AppendLine()
        sb.AppendLine("=== Includes for cached schemas ===")
        sb.AppendLine()
        For Each kvp In _CachedSchemaElements
            Dim sName = kvp.Key
            Dim schema = kvp.Value
            Dim consumedIncludes = schema.ContainedIncludes
            If consumedIncludes.Count = 0 Then Continue For
            sb.AppendLine(New String("-"c, 50))
            sb.AppendFormat(" {0}", sName).AppendLine()
            sb.Append(New String("-"c, 50)).AppendLine("v")
            For Each [include] In consumedIncludes.OrderBy(Function(x) x)
                sb.AppendFormat("> {0}", [include]).AppendLine()
            Next
            sb.Append(New String("-"c, 50)).AppendLine("^")
            sb.AppendLine()
        Next

        Dim retval = sb.ToString()
        Return retval
    End Function

    ''' <summary>
    ''' Uncacheable requests return False before any lookup, so raw XAML text or popout loads never
    ''' reuse a cached element. True means outputElement is set.
    ''' </summary>
    Private Function TryGetCachedSchema(schemaNameOrContent As String, replaces As String(), targetSchemaIsXamlCode As Boolean, isPopOutWindow As Boolean,
                                        ByRef outputElement As FrameworkElement) As Boolean
        'IMPORTANT: Defaultvalue
        outputElement = Nothing
        If Not IsCacheableSchema(replaces, targetSchemaIsXamlCode, isPopOutWindow) Then Return False
        Dim cacheElement As CachedSchema = Nothing
        If _CachedSchemaElements.TryGetValue(schemaNameOrContent, cacheElement) AndAlso cacheElement IsNot Nothing Then
            outputElement = cacheElement.LoadedElement
        End If
        Return (outputElement IsNot Nothing)
    End Function

    ''' <summary>
    ''' Caching is allowed only for a schema name, outside a popout, with at most one replace. For
    ''' example, {"A"} is cacheable and {"A","B"} is not.
    ''' </summary>
    Private Function IsCacheableSchema(replaces As String(), targetSchemaIsXamlCode As Boolean, isPopOutWindow As Boolean) As Boolean
        If targetSchemaIsXamlCode Then Return False
        If isPopOutWindow Then Return False
        If replaces IsNot Nothing AndAlso replaces.Length > 1 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Acts only on failed results that carry a ParseException. It fills the issue text, parsed
    ''' code and line for the detail view, sets HasXamlIssue, and writes two log entries. The
    ''' details are opened later by LoadContent when notifications are enabled.
    ''' </summary>
    Private Sub HandleXamlLoadingIssue(result As XamlLoaderResult)
        If result Is Nothing OrElse result.Success Then Exit Sub

        Dim parseException = result.ParseException
        If parseException Is Nothing Then Exit Sub
        XamlExceptionContent = result.IssueDebugCode
        XamlIssueParseContent = result.ParsedXamlCode
        XamlIssueLine = parseException.LineNumber
        HasXamlIssue = True
        LogMessage("Exception while parsing xaml", parseException)
        LogMessage("Exception detail", New Exception(result.IssueDebugCode))
    End Sub

    ''' <summary>
    ''' The context menu is added before the walk, then the element is placed in the grid on the
    ''' dispatcher. Errors are logged and not rethrown.
    ''' </summary>
    Private Async Function ApplyFrameworkElement(resultFrameworkElement As FrameworkElement,
                                         targetSchemaNameOrContent As String, targetGrid As Grid,
                                         Optional replaces() As String = Nothing,
                                         Optional createBindings As Boolean = True) As Task
        Try
            AddPopupFeature(resultFrameworkElement, targetSchemaNameOrContent, replaces)
            GoThroughXamlItems(resultFrameworkElement, createBindings, True)
            Await AddItemToTargetGrid(targetGrid, resultFrameworkElement)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Each call resets HasXamlIssue before parsing. The loader runs on the application dispatcher
    ''' at Background priority, because the WPF elements it creates belong to the UI thread. Failed
    ''' results are recorded as an issue and turned into Nothing. Only successes update
    ''' _LatestGeneratedXamlCode.
    ''' </summary>
    Private Async Function LoadXaml(targetSchemaNameOrContent As String,
                                    Optional replaces() As String = Nothing,
                                    Optional targetSchemaIsXamlCode As Boolean = False) As Task(Of XamlLoaderResult)
        HasXamlIssue = False
        Dim xamlLoader As New SiMonXamlLoader(_XamlReplacer, _XamlSchemaProvider)
        Dim loadedElement As XamlLoaderResult = Nothing
        Await Application.Current.Dispatcher.BeginInvoke(Sub()
                                                             loadedElement = xamlLoader.LoadXaml(targetSchemaNameOrContent, replaces,
                                                                                          targetSchemaIsXamlCode, _IsLazy)
                                                         End Sub,
                                                     DispatcherPriority.Background)
        If loadedElement Is Nothing Then Return Nothing
        If Not loadedElement.Success Then
            HandleXamlLoadingIssue(loadedElement)
            'No valid xaml, return no content.
            Return Nothing
        End If
        _LatestGeneratedXamlCode = loadedElement.ParsedXamlCode
        Return loadedElement
    End Function

    ''' <summary>
    ''' Runs on the dispatcher at Background priority, after work queued at higher priority. The
    ''' Contains check keeps the item from being added twice when the existing children are kept.
    ''' </summary>
    Private Shared Async Function AddItemToTargetGrid(targetGrid As Grid, item As FrameworkElement, Optional clearTargetChildren As Boolean = True) As Task
        Await Application.Current.Dispatcher.BeginInvoke(Sub()
                                                             If clearTargetChildren Then
                                                                 targetGrid.Children.Clear()
                                                             End If
                                                             If targetGrid.Children.Contains(item) Then Exit Sub
                                                             targetGrid.Children.Add(item)
                                                         End Sub,
                                                         DispatcherPriority.Background)
    End Function


    ''' <summary>
    ''' Each child is processed in its own Try, so one failure does not keep the others from being
    ''' released before the grid is cleared.
    ''' </summary>
    Private Sub NullAllTargetGridChildren(targetGrid As Grid)
        If targetGrid Is Nothing Then Exit Sub
        For Each kid In targetGrid.Children
            Try
                NullItems(kid)
            Catch ex As Exception
                Debug.WriteLine($"Nulling items threw exception for item {kid}: {ex}")
            End Try

        Next
        targetGrid.Children.Clear()
    End Sub

    ''' <summary>
    ''' Reverses what GoThroughXamlItems attached. It walks the same containers and tooltips,
    ''' removes the button and refresh-control handlers, stops diagram refresh timers, and goes into
    ''' the userControl content of container-style SiMon controls. Children are processed before the
    ''' item's own type case.
    ''' </summary>
    Private Sub NullItems(item As Object)
        Try

            If item Is Nothing Then Exit Sub
            If TypeOf item Is FrameworkElement AndAlso CType(item, FrameworkElement).ToolTip IsNot Nothing Then
                NullToolTipItems(item)
            End If


            If TypeOf item Is TreeViewItem Then
                With CType(item, TreeViewItem)
                    ' Compares the result of the Is test with False, which means the header is
                    ' visited only when it is not Nothing.
                    If .Header Is Nothing = False Then
                        NullItems(.Header)
                    End If
                End With
            End If

            If TypeOf item Is Panel Then
                For Each kid In CType(item, Panel).Children
                    NullItems(kid)
                Next
            ElseIf TypeOf item Is ItemsControl Then
                For Each kid In CType(item, ItemsControl).Items
                    NullItems(kid)
                Next
            ElseIf TypeOf item Is ContentControl Then
                NullItems(CType(item, ContentControl).Content)
            ElseIf TypeOf item Is Decorator Then
                NullItems(CType(item, Decorator).Child)
            End If

            'Einzelne items
            Select Case item.GetType

                Case GetType(simonContainer)
                    NullItems(CType(item, simonContainer).userControl.Content)
                    item = Nothing
                Case GetType(simonButton)
                    With CType(item, simonButton)
                        Try
                            RemoveHandler .sbOpenSchemaInNewWindow, AddressOf OpenSchemaInNewWindow
                            RemoveHandler .sbChangeXAML, AddressOf SimonButtonClickHandler
                            RemoveHandler .sbWantsToQuit, AddressOf XamlControlWantsToClose
                        Catch ex As Exception
                            Logging.LogError(ex)
                        End Try

                        NullItems(.userControl.Content)
                        item = Nothing
                    End With
                Case GetType(simonRefreshXAML)
                    With CType(item, simonRefreshXAML)
                        RemoveHandler .RefreshContent, AddressOf SimonRefreshXAML_RefreshContent
                        item = Nothing
                        Exit Select
                    End With
                Case GetType(simonControl)
                    NullItems(CType(item, simonControl).userControl.Content)
                    item = Nothing
                Case GetType(simonControlToggle)
                    NullItems(CType(item, simonControlToggle).userControl.Content)
                    item = Nothing
                Case GetType(simonDiagramm)
                    CType(item, simonDiagramm).RefreshDTimer.Stop()
                    item = Nothing
                Case GetType(simonZoom)
                    With CType(item, simonZoom)
                        Dim innerContent = .InnerContent
                        NullItems(innerContent)
                    End With
                Case GetType(simonTimeout)
                    NullItems(CType(item, simonTimeout).userControl.Content)
                    item = Nothing
                Case Else
                    item = Nothing
            End Select
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Tooltip counterpart of NullItems. It follows the tooltip object through the same container
    ''' kinds and hands each child back to NullItems.
    ''' </summary>
    Private Sub NullToolTipItems(item As Object)
        Try

            If item Is Nothing Then Exit Sub
            If Not TypeOf item Is FrameworkElement Then Exit Sub
            Dim frameworkElement = CType(item, FrameworkElement)
            If frameworkElement.ToolTip Is Nothing Then Exit Sub
            Dim tooltipObj = frameworkElement.ToolTip
            If TypeOf tooltipObj Is Panel Then
                For Each kid In CType(tooltipObj, Panel).Children
                    NullItems(kid)
                Next
            ElseIf TypeOf tooltipObj Is ItemsControl Then
                For Each kid In CType(tooltipObj, ItemsControl).Items
                    NullItems(kid)
                Next
            ElseIf TypeOf tooltipObj Is ContentControl Then
                NullItems(CType(tooltipObj, ContentControl).Content)
            ElseIf TypeOf tooltipObj Is Decorator Then
                NullItems(CType(tooltipObj, Decorator).Child)
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Exceptions thrown by subscribers are swallowed here.
    ''' </summary>
    Private Sub XamlControlWantsToClose()
        Try
            RaiseEvent WantsToClose(Me, EventArgs.Empty)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Fallback for a LastValue binding that resolves against this control. It returns a fixed
    ''' string, traces a warning so stray bindings can be found, and ignores writes.
    ''' </summary>
    Public Property LastValue As String
        Get
            Trace.TraceWarning($"{NameOf(LastValue)}-binding was resolved by accessing lastvalue on {GetType(XamlDisplay).Name}")
            Return "0123456789"
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property bez As String
        Get
            Trace.TraceWarning($"{NameOf(bez)}-Binding was resolved by accessing bez on {GetType(XamlDisplay).Name}")
            Return "Default Description"
        End Get
        Set(value As String)
        End Set
    End Property
    Public Property Einheit As String
        Get
            Trace.TraceWarning($"{NameOf(Einheit)}-Binding was resolved by accessing Einheit on {GetType(XamlDisplay).Name}")
            Return "Default Unit"
        End Get
        Set(value As String)
        End Set
    End Property
    Public Property Datum As String
        Get
            Trace.TraceWarning($"{NameOf(Datum)}-Binding was resolved by accessing Datum on {GetType(XamlDisplay).Name}")
            Return "Default Date"
        End Get
        Set(value As String)
        End Set
    End Property

    ''' <summary>
    ''' A binding path that indexes into this DataContext fetches a data configuration by key.
    ''' Unknown keys get _DkNotFound instead of Nothing, so such bindings still have an object to
    ''' read.
    ''' </summary>
    Default Public ReadOnly Property Item(key As String) As clsDataKonfig
        Get
            Dim dk = _DatakonfigProvider.GetDatakonfig(key)
            If dk Is Nothing Then Return _DkNotFound
            Return dk
        End Get
    End Property
    Public Property LoggingCollection As ObservableCollection(Of LoggingHelper)
        Get
            Return _LoggingCollection
        End Get
        Set(value As ObservableCollection(Of LoggingHelper))
            _LoggingCollection = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property ShowExceptionNotification As Boolean
        Get
            Return _ShowExceptionNotification
        End Get
        Set(value As Boolean)
            _ShowExceptionNotification = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property HasXamlIssue As Boolean
        Get
            Return _HasXamlIssue
        End Get
        Set(value As Boolean)
            _HasXamlIssue = value
            RaisePropertyChanged()
        End Set
    End Property
    Public Property IsXamlIssueDetailOpen As Boolean
        Get
            Return _IsXamlIssueDetailOpen
        End Get
        Set(value As Boolean)
            _IsXamlIssueDetailOpen = value
            RaisePropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Also writes straight into the template's exception editor when it exists. Before
    ''' OnApplyTemplate, the value is only stored.
    ''' </summary>
    Public Property XamlExceptionContent As String
        Get
            Return _XamlExceptionContent
        End Get
        Set(value As String)
            _XamlExceptionContent = value
            If _ExceptionEditor IsNot Nothing Then
                _ExceptionEditor.Text = value
            End If
            RaisePropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Line reported by the parse exception. OpenXamlDetails highlights it and scrolls to it.
    ''' </summary>
    Public Property XamlIssueLine As Integer
        Get
            Return _XamlIssueLine
        End Get
        Set(value As Integer)
            _XamlIssueLine = value
            RaisePropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' Pushed directly into the code editor part when it is present, so the editor holds the text
    ''' that OpenXamlDetails highlights.
    ''' </summary>
    Public Property XamlIssueParseContent As String
        Get
            Return _XamlIssueParseContent
        End Get
        Set(value As String)
            _XamlIssueParseContent = value
            If _XamlCodeEditor IsNot Nothing Then
                _XamlCodeEditor.Text = value
            End If
            RaisePropertyChanged()
        End Set
    End Property

    Public Property ViewerVersion As Version
        Get
            Return _ViewerVersion
        End Get
        Set(value As Version)
            _ViewerVersion = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
        Set(value As Boolean)
            _IsBusy = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property BusyMessage As String
        Get
            Return _BusyMessage
        End Get
        Set(value As String)
            _BusyMessage = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName fills in the calling property's name, so each setter raises its own change
    ''' notification without passing a string.
    ''' </summary>
    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub


    Private _ExceptionEditor As BindableAvalonEditor
    Private _XamlCodeEditor As BindableAvalonEditor
    Private _BusyControl As BusyControl
    Private _ToastControl As ToastControl
    ''' <summary>
    ''' Starts empty and is filled only on the UI thread through AddLoggingToCollection.
    ''' </summary>
    Private _LoggingCollection As New ObservableCollection(Of LoggingHelper)
    Private _ShowExceptionNotification As Boolean
    Private _HasXamlIssue As Boolean
    Private _IsXamlIssueDetailOpen As Boolean
    Private _XamlExceptionContent As String = ""
    Private _XamlIssueLine As Integer
    Private _XamlIssueParseContent As String = ""
    Private _ViewerVersion As Version
    Private _IsBusy As Boolean
    Private _BusyMessage As String = ""

End Class
