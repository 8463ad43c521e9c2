Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Media
Imports CommunityToolkit.Mvvm.Messaging
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Classes
Imports PelroVan.WPF.Controls
Imports PelroVan.WPF.Services
Imports PelroVan.WPF.ViewModels
Imports PelroVan.WPF.Views
Imports SiMon_Common.Interfaces.Services
Imports SiMon_Common.Messages
Imports SiMon_Common.Messages.Async
Imports SiMon_Common.Services

Public Class ViewerControl
    Implements INotifyPropertyChanged

#Region "Cache"

    Private ReadOnly _Cache As clsCache

    Private ReadOnly _DialogService As ISimonDialogService
    Private ReadOnly _Messenger As IMessenger

    Private _WebsocketHandler As clsWebsocketHandler
    Private _WebsocketSender As clsWebsocketSender

    Private _Websocket As IWebsocket

    Private _BusyCancellationTokenSource As CancellationTokenSource

    Private _StartupSchema As String

    Private _UserXamlTag As String

    Private _StartUpHostLogCount As Integer

    Private counterType As Integer = 1

#End Region

#Region "Constructor"

    Public Sub New(dialogService As ISimonDialogService, Optional culture As CultureInfo = Nothing)
        ' The culture is applied before InitializeComponent, so resource strings and the XAML
        ' language are in place while the control is built.
        SetCulture(culture)

        InitializeComponent()

        Dim dispatcherService As New WindowsDispatcherService()
        _Cache = New clsCache(dispatcherService, False, 1000)
        _DialogService = dialogService
        ' dialogService must not be Nothing, because the messenger is taken from it here.
        _Messenger = dialogService.GetMessenger()
    End Sub

    Private Sub SetCulture(Optional culture As CultureInfo = Nothing)
        ' A Nothing culture falls back to the current culture for the XAML language and the
        ' resource strings.
        Dim currentCulture As CultureInfo = If(culture, CultureInfo.CurrentCulture)

        ILocalisationService.SetThreadCulture(culture)
        ' FrameworkElement.Language is the culture WPF bindings use for value conversion and
        ' formatting inside this control.
        Me.Language = XmlLanguage.GetLanguage(currentCulture.Name)
        SiMon_Languages.Resources.Culture = currentCulture
    End Sub

#End Region

#Region "Events"

    Public Event WantsToQuit As EventHandler

    Public Event SetWindowTitle(requestedTitle As String)

    Public Event BusyNotification(busyValue As Boolean, busyMessage As String)

    Public Event SiMonAlert(message As String)

#End Region

#Region "properties"

    Public Property IsLoadingRoutingDone As Boolean   '' after full start of Viewer this value will be set to True.

    Public Property StartUpParamTargetIP As String
        Get
            Return _Cache.AutoConnect
        End Get
        Set(value As String)
            _Cache.AutoConnect = value
            Trace.WriteLine(String.Format(SiMon_Languages.Resources.is_now, NameOf(clsCache.AutoConnect), value))
        End Set
    End Property

    Public Property StartUpParamMainSchema As String
        Get
            Return _Cache.StartUpSchema
        End Get
        Set(value As String)
            _Cache.StartUpSchema = value
            Trace.WriteLine(String.Format(SiMon_Languages.Resources.is_now, NameOf(clsCache.StartUpSchema), value))
        End Set
    End Property

    Public Property StartUpParamDebug As Boolean
        Get
            ' _DebuggerVersion is read through the type and not through an instance, so setting it
            ' here affects every viewer. It is read at init by the websocket handler and the
            ' XamlDisplay.
            Return AppSettings._DebuggerVersion
        End Get
        Set(value As Boolean)
            AppSettings._DebuggerVersion = value
            Trace.WriteLine(String.Format(SiMon_Languages.Resources.is_now, NameOf(AppSettings._DebuggerVersion), AppSettings._DebuggerVersion))
        End Set
    End Property

    Public Property StartUpHostLogLimit As Integer
        ' records to read at startup (as given by cache)
        Get
            Return _Cache.HostLogLimit
        End Get
        Set(value As Integer)
            _Cache.HostLogLimit = value
            Trace.WriteLine(String.Format(SiMon_Languages.Resources.is_now, NameOf(clsCache.HostLogLimit), value))
        End Set
    End Property

    Public Property ParsedXamlContent As XamlDisplay
        ' main content as parsed by xamldisplay

        Get
            Return _ParsedXamlContent
        End Get
        Set(value As XamlDisplay)
            _ParsedXamlContent = value

            ' to binded variables inform
            RaisePropertyChanged()
        End Set
    End Property
    Private _ParsedXamlContent As XamlDisplay

    Public Property ParsedXamlPreview As XamlDisplay
        ' main content as parsed by xamldisplay

        Get
            Return _ParsedXamlPreview
        End Get
        Set(value As XamlDisplay)
            _ParsedXamlPreview = value

            ' to binded variables inform
            RaisePropertyChanged()
        End Set
    End Property
    Private _ParsedXamlPreview As XamlDisplay

    Public Property WebsocketStatusControl As WebsocketStatusView
        Get
            Return _WebsocketStatusControl
        End Get
        Set(value As WebsocketStatusView)
            _WebsocketStatusControl = value

            ' to binded variables inform
            RaisePropertyChanged()
        End Set
    End Property
    Private _WebsocketStatusControl As WebsocketStatusView

    Public Property CultureControl As CurrentCultureView
        Get
            Return _CultureControl
        End Get
        Set(value As CurrentCultureView)
            _CultureControl = value

            ' to binded variables inform
            RaisePropertyChanged()
        End Set
    End Property
    Private _CultureControl As CurrentCultureView

    Public Property ParsedXamlPreviewBrush As VisualBrush
        ' main content as parsed by xamldisplay

        Get
            Return _ParsedXamlPreviewBrush
        End Get
        Set(value As VisualBrush)
            _ParsedXamlPreviewBrush = value

            ' to binded variables inform
            RaisePropertyChanged()
        End Set
    End Property
    Private _ParsedXamlPreviewBrush As VisualBrush

    Public Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
        Set(value As Boolean)
            _IsBusy = value

            RaisePropertyChanged()
        End Set
    End Property
    Private _IsBusy As Boolean

    Public Property BusyMessage As String
        Get
            Return _BusyMessage
        End Get
        Set(value As String)
            _BusyMessage = value

            RaisePropertyChanged()
        End Set
    End Property
    Private _BusyMessage As String

    Public Property AllowBusyCancel As Boolean
        Get
            Return _AllowBusyCancel
        End Get
        Set(value As Boolean)
            _AllowBusyCancel = value

            RaisePropertyChanged()
        End Set
    End Property
    Private _AllowBusyCancel As Boolean

    Public Property IsConnected As Boolean
        Get
            Return _IsConnected
        End Get
        Set(value As Boolean)
            _IsConnected = value

            RaisePropertyChanged()
        End Set
    End Property
    Private _IsConnected As Boolean

    Public Property ReadableConnectionStatus As String
        Get
            Return _ReadableConnectionStatus
        End Get
        Set(value As String)
            _ReadableConnectionStatus = value

            RaisePropertyChanged()
        End Set
    End Property
    Private _ReadableConnectionStatus As String = ""

    Public Property ShowHostLogControl As Boolean
        Get
            Return _ShowHostLogControl
        End Get
        Set(value As Boolean)
            _ShowHostLogControl = value

            RaisePropertyChanged()
        End Set
    End Property
    Private _ShowHostLogControl As Boolean

    Public Property HostLogControl As HostLogControl
        Get
            Return _HostLogControl
        End Get
        Set(value As HostLogControl)
            _HostLogControl = value

            RaisePropertyChanged()
        End Set
    End Property
    Private _HostLogControl As HostLogControl

    Public Property ConnectionToolTipText As String
        Get
            Return _ConnectionToolTipText
        End Get
        Set(value As String)
            _ConnectionToolTipText = value

            RaisePropertyChanged()
        End Set
    End Property
    Private _ConnectionToolTipText As String

    Public Property IsConnectionToolTipVisible As Boolean
        Get
            Return _IsConnectionToolTipVisible
        End Get
        Set(value As Boolean)
            _IsConnectionToolTipVisible = value

            RaisePropertyChanged()
        End Set
    End Property
    Private _IsConnectionToolTipVisible As Boolean

#End Region

#Region "contextmenu"

    Public Sub ShowDebug(ownerWindow As Window)
        ' The null-conditional makes this, and the Show* members below, a no-op before any schema
        ' content is loaded.
        ParsedXamlContent?.ShowDebug(ownerWindow)
    End Sub

    Public Sub ToggleHostLogControl()
        ShowHostLogControl = Not ShowHostLogControl
    End Sub

    ''' <summary>
    ''' _WebsocketSender exists only after Init, so this is valid only after startup. The empty
    ''' schema and grid let the host choose what to return.
    ''' </summary>
    Public Sub RefreshDKValues()
        ' complete refresh with empty values and thus HOST can decide, what has to be returned
        _WebsocketSender.SendWebsocketRequest(clsCacheBase.WebsocketMessageType.viewerrequestdkscomp, "", "", "value", Nothing)
    End Sub

    ''' <summary>
    ''' Ask host for XAML schema string
    ''' </summary>
    ''' <remarks>will have an answer as "handleschema"</remarks>
    Friend Sub RefreshXAMLfromHost()
        'Continue only if the loading processing is done.
        Try
            If Not IsLoadingRoutingDone Then Return

            _WebsocketSender.RequestXamls()

            ' Setting LastValue shows a toast through xNetDKPush_PropertyChangedHandler. The
            ' schemas themselves arrive later as a separate answer.
            _Cache.xNetDKPush.LastValue = SiMon_Languages.Resources.xaml_files_requested

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub BusyControl_Cancelled(sender As Object, e As EventArgs)
        ' This is Nothing until the first reload. Cancelling a source that is already cancelled
        ' has no further effect.
        _BusyCancellationTokenSource?.Cancel()
    End Sub

#End Region

#Region "public methods"

    ''' <summary>
    '''     Get current UserProfile, incl. Roughts as parsed in SiMon
    ''' </summary>
    ''' <returns></returns>
    Public Function GetCurrentUserProfile() As clsUserProfile
        Return _Cache.LoggedInProfile
    End Function

    Public Function GetSocket() As IWebsocket
        Return _Websocket
    End Function

    Public Function GetUserXAMLTag() As String
        Return _Cache.UserXAMLTag
    End Function

    Friend Sub ShowXamlCode(ownerWindow As Window)
        Try
            ParsedXamlContent?.ShowLatestXamlCode(ownerWindow)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Friend Sub ShowDKs(ownerWindow As Window)
        Try
            ParsedXamlContent?.ShowDKsInViewer(ownerWindow)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Friend Sub ShowCachedSchemas(ownerWindow As Window)
        Try
            ParsedXamlContent?.ShowCachedSchemaInfo(ownerWindow)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Friend Sub ClearCachedSchemas()
        Try
            ParsedXamlContent?.ClearCachedSchemas()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Friend Sub ToggleXamlIssueBar()
        Try
            Dim xamlControl = ParsedXamlContent
            If xamlControl Is Nothing Then Return
            xamlControl.ShowExceptionNotification = Not xamlControl.ShowExceptionNotification
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handlers are detached before each child's CleanUp, so no event reaches this control while it
    ''' tears down. The websocket is closed last, after the data config and messenger handlers are
    ''' removed.
    ''' </summary>
    Public Sub CleanUp()
        '''' Will cleanup xamlDisplay things
        '''' But also all used placeholders as external processes must be killed etc!!!
        If Not WebsocketStatusControl Is Nothing Then
            ' RemoveHandler with AddressOf matches the delegate by target and method, so it
            ' removes the handler added in InitWebsocketStatusControl.
            RemoveHandler WebsocketStatusControl.ShowMoreInformation, AddressOf WebsocketStatusView_ShowMoreInformation
            WebsocketStatusControl.CleanUp()
        End If

        If Not CultureControl Is Nothing Then
            CultureControl.CleanUp()
        End If

        If Not ParsedXamlContent Is Nothing Then
            RemoveHandler ParsedXamlContent.NavigationToSchema, AddressOf NavigationEventHandler
            RemoveHandler ParsedXamlContent.WantsToClose, AddressOf XamlControlWantsToCloseHandler
            ParsedXamlContent.CleanUp()
            ' Setting Nothing raises PropertyChanged, which empties the bound ContentControl.
            ParsedXamlContent = Nothing
        End If

        UnsubscribeFromSystemDKs()

        RemoveMessageHandler()

        If Not _Websocket Is Nothing Then
            ' This detaches the handler added in InitWebsocketStatusControl before the socket is
            ' closed, so the final state change does not update the tooltip.
            RemoveHandler _Websocket.ConnectionInformationAsEnumChanged, AddressOf Websocket_ConnectionInformationAsEnumChanged
            _Websocket.ManuallyClose()
        End If

    End Sub

#End Region

#Region "private methods"

#Region "init"

    Private Sub BaseStartupRoutine(cache As clsCache)
        ' calls all necessary routines to load UI

        Try
            ' cache only could e filled in case the viewer runs INSIDE VS. Otherwise we have a another instance of cache running inside the HOST part
            If cache IsNot Nothing Then
                ' in case we start the viewer from inside SS, a common ciphersalt will be used. After "login", the original ciphersalt will be  loaded from the host, and thus replated in cache update

                '' cryptwithsalt is used to be able to read it after restart
                cache.xNetAES = New CryptWithSalt(clsCacheBase.AES_Pass, clsCacheBase.AES_Salt)

                ' now we can read Hostname / usernames which are encrypted. Only possible as the  "commonciphersalt" is known here and host has an own cipher string
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after WebsocketInitRoutine. The outer Finally always hides the busy overlay and raises
    ''' BusyNotification(False), even when a step below throws and is only logged.
    ''' </summary>
    Private Sub AllgIniProcess(cache As clsCache, messageAction As Action(Of ProgressArgs))
        Try
            Try

                _WebsocketSender.RequestHostVersion()

                ' Display START
                messageAction.Invoke(ProgressArgs.InfoMessage(SiMon_Languages.Resources.loading_ui))

                ' First of all get DataKonfigs setup -> "AddHandler cache.xNetDKPush.PropertyChanged, AddressOf xNetDKPush_PropertyChanged"
                SubscribeToSystemDKs()

                ' First of command relay handlers
                AddMessageHandler()

                ' Minimum request
                cache.CheckForGlobalResources()

                cache.CheckForCorrectStartupSchema()

                ' create and display new object with the first schema found
                Dim loadedXamlContent As New XamlDisplay(cache, cache.StartUpSchema, Nothing, True, False, _DialogService, AppSettings._DebuggerVersion, False, Nothing, False, Nothing, Nothing, Nothing, Nothing, False)

                ParsedXamlContent = loadedXamlContent

                ' A VisualBrush paints the live visual, so the preview follows changes in the
                ' loaded content.
                ParsedXamlPreviewBrush = New VisualBrush(loadedXamlContent)

                ' This is set only after ParsedXamlContent exists. If the XamlDisplay constructor
                ' throws, it stays False and RefreshXAMLfromHost keeps returning early.
                IsLoadingRoutingDone = True

                ' setup event handler
                ' on schema navigation ->  events for changed schema due to close command, error...
                AddHandler loadedXamlContent.NavigationToSchema, AddressOf NavigationEventHandler

                ' setup event handler -> closed by command, error ... -> kill Viewer
                AddHandler loadedXamlContent.WantsToClose, AddressOf XamlControlWantsToCloseHandler

            Catch ex As Exception
                Logging.LogError(ex)
            End Try
        Finally
            ' display END
            SetBusy(False)
        End Try
    End Sub

    Private Sub InitialiseHostLogControl(cache As clsCache, websocketSender As IWebsocketSender, logger As ILogger)
        ' As HostLog  control now is coming from ValueViewerWpfForm, we MUST give the control a push content. THe HostLog control is holding now a datakonfig for faster display
        Dim pushContent As DataKonfigPushService
        pushContent = New DataKonfigPushService(cache, websocketSender, logger)

        ' push content for HostLog. will receive push data and display it -> UserControl of HostLog
        Dim hostLog As New HostLogControl(cache, pushContent) With {.Background = Brushes.White, .HasCloseButton = True}

        ' Closing the host log only hides it, so ToggleHostLogControl can show the same instance
        ' again.
        AddHandler hostLog.WantsToClose, Sub()
                                             ShowHostLogControl = False
                                         End Sub

        HostLogControl = hostLog
    End Sub

    Private Sub InitWebsocketStatusControl(socket As IWebsocket)
        Dim viewModel = New WebsocketStatusViewModel(socket)
        Dim view = New WebsocketStatusView(viewModel, _Messenger)
        AddHandler view.ShowMoreInformation, AddressOf WebsocketStatusView_ShowMoreInformation

        WebsocketStatusControl = view

        ' tool tip
        ConnectionToolTipText = socket.ConnectionInformationEnumValue.GetEnumDescription

        ' event
        AddHandler socket.ConnectionInformationAsEnumChanged, AddressOf Websocket_ConnectionInformationAsEnumChanged
    End Sub

    Private Sub InitCurrentCultureControl()
        Dim viewModel = New CurrentCultureViewModel()
        Dim view = New CurrentCultureView(viewModel)

        CultureControl = view
    End Sub

#End Region

#Region "asynchronous events"

#Region "changes to viewer"

    Private Sub NavigationEventHandler(sender As Object, e As ChangeXamlEventArgs)
        ' on schema navigation ->  events for changed schema due to close command, error in navigation...

        ' Log changes only -> no toast
        Debug.WriteLine(String.Format(SiMon_Languages.Resources.navigated_to_schema, e.TargetSchema, e.TargetGrid, e.GetReadableReplaces))
    End Sub

    Private Sub XamlControlWantsToCloseHandler(sender As Object, e As EventArgs)
        RaiseEvent WantsToQuit(Me, e)
    End Sub

#Region "datakonfigs"

    Private Sub SubscribeToSystemDKs()
        Dim pushDK = _Cache.xNetDKPush
        If pushDK IsNot Nothing Then
            AddHandler pushDK.PropertyChanged, AddressOf xNetDKPush_PropertyChangedHandler
        End If

        Dim alertDK = _Cache.xNetDKSiMonAlert
        If alertDK IsNot Nothing Then
            AddHandler alertDK.ValueChanged, AddressOf xNetDKSiMonAlert_ValueChangedHandler
        End If

    End Sub

    ''' <summary>
    ''' This must mirror SubscribeToSystemDKs, with the same null checks and the same handlers, so
    ''' CleanUp detaches exactly what was attached.
    ''' </summary>
    Private Sub UnsubscribeFromSystemDKs()
        Dim pushDK = _Cache.xNetDKPush
        If pushDK IsNot Nothing Then
            RemoveHandler pushDK.PropertyChanged, AddressOf xNetDKPush_PropertyChangedHandler
        End If

        Dim alertDK = _Cache.xNetDKSiMonAlert
        If alertDK IsNot Nothing Then
            RemoveHandler alertDK.ValueChanged, AddressOf xNetDKSiMonAlert_ValueChangedHandler
        End If
    End Sub

    Private Sub xNetDKSiMonAlert_ValueChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        ' This is an exact, case-sensitive ordinal match on the literal name. Any other property
        ' raised through ValueChanged produces no alert.
        If Not String.Equals(e.PropertyName, "lastvalueupdate") Then Return

        If sender Is Nothing OrElse TryCast(sender, clsDataKonfig) Is Nothing Then Return

        Dim xNetDK = DirectCast(sender, clsDataKonfig)

        Dim latestPush = xNetDK.LastValue
        ' A blank or whitespace value raises nothing, so clearing the alert value does not alert
        ' the host.
        If String.IsNullOrWhiteSpace(latestPush) Then Return

        ' handle push
        RaiseEvent SiMonAlert(latestPush)
    End Sub

    Private Sub xNetDKPush_PropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        ' LastValue is NotifyPropertyChanged, not ValueChanged
        If Not String.Equals(e.PropertyName, NameOf(clsDataKonfig.LastValue)) Then Return

        If sender Is Nothing OrElse TryCast(sender, clsDataKonfig) Is Nothing Then Return

        Dim xNetDK = DirectCast(sender, clsDataKonfig)

        Dim latestPush = xNetDK.LastValue
        If String.IsNullOrWhiteSpace(latestPush) Then Return

        ' handle push
        Status_ToastControl.IsToastVisible = False
        ' Hiding the toast first makes the next True a real change, even when a toast is already
        ' on screen.
        Status_ToastControl.ToastMessage = latestPush
        Status_ToastControl.IsToastVisible = True
    End Sub
#End Region

#End Region

#Region "Toasts"

    Private Sub ShowToast(message As String)
        If Not String.IsNullOrWhiteSpace(message) Then
            ' Toasts go through the push data config, so they only appear once
            ' SubscribeToSystemDKs has attached xNetDKPush_PropertyChangedHandler. Blank messages
            ' are dropped here and again in the handler.
            _Cache.xNetDKPush.LastValue = message
        End If
    End Sub

#End Region

    Private Sub SetBusy(busyValue As Boolean, Optional busyMessage As String = "", Optional allowCancel As Boolean = False, Optional showGlobalBusy As Boolean = True)
        AllowBusyCancel = allowCancel

        ' display "busy" to user. show message or hide overlay
        If busyValue = True Then
            ' assign first ->                  then active "busy" overlay
            BusyMessage = busyMessage
            IsBusy = busyValue
        Else
            ' fade out first ->               then clear message
            IsBusy = busyValue
            BusyMessage = busyMessage
        End If

        ' Communicate to outside world
        If showGlobalBusy Then
            RaiseEvent BusyNotification(busyValue, busyMessage)
        End If
    End Sub

    Private Sub WebSocketHandler_HostVersionReceived(hostVersion As String)
        If Not hostVersion = "1.0.0" Then
            MessageBox.Show(SiMon_Languages.Resources.incompatible_version & hostVersion, SiMon_Languages.Resources.version_conflict, MessageBoxButton.OK, MessageBoxImage.Warning, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
        End If
    End Sub

    Private Sub Websocket_ConnectionInformationAsEnumChanged(sender As Object, e As enumConnectionInformation)
        ConnectionToolTipText = e.GetEnumDescription
    End Sub

    Private Sub WebsocketStatusView_ShowMoreInformation(sender As Object, e As EventArgs)
        IsConnectionToolTipVisible = True
    End Sub

#End Region

#End Region

#Region "message commands from wpf"

    ''' <summary>
    ''' Add who cares for messages
    ''' </summary>
    Private Sub AddMessageHandler()
        If _Messenger Is Nothing Then Return
        ' CommunityToolkit messengers throw if this recipient is already registered for the same
        ' message type, so this may run only once per RemoveMessageHandler. Init must not be
        ' repeated on the same control without CleanUp in between.
        _Messenger.Register(Of ToastMessage)(Me, AddressOf HandleToastMessage)

        _Messenger.Register(Of BusyMessage)(Me, AddressOf HandleBusyMessage)
    End Sub

    ''' <summary>
    '''     only execute here if you want to unregister ALL handlers of given object
    ''' </summary>
    Private Sub RemoveMessageHandler()
        If _Messenger Is Nothing Then Return
        ' Unregister removes this recipient's registrations for that message type, matching the
        ' two Register calls in AddMessageHandler.
        _Messenger.Unregister(Of ToastMessage)(Me)
        _Messenger.Unregister(Of BusyMessage)(Me)
    End Sub

    Private Sub HandleToastMessage(receiver As Object, message As ToastMessage)
        ShowToast(message.Message)
    End Sub

    Private Sub HandleBusyMessage(receiver As Object, message As BusyMessage)
        SetBusy(message.IsBusy, message.Message)
    End Sub

#End Region

#Region "INotifyPropertyChanged implementation"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

    Public Sub doDebugNorsano()
    End Sub


    Public Async Function RefreshXAML() As Task
        ' Reload content -> will close current (inner) grid and open new one -> with schema
        Dim xamlControl = ParsedXamlContent
        ' This does nothing until AllgIniProcess has created the content.
        If xamlControl Is Nothing Then Return

        ' gives a step by step update
        Await xamlControl.ManuallyUpdateXamlContent()

    End Function

    Friend Async Function ReloadHost() As Task
        Const label As String = "reload_host_confirmation"

        Try
            ' LoggedInProfile is set by Init. Before that, this line throws, and the Catch below
            ' logs it, shows the failure toast and still clears the busy overlay.
            Dim targetHostId As String = _Cache.LoggedInProfile.HostIdentifier

            Dim dialogResult = Await _DialogService.SendYesNoCancelRequest("Are you sure?", $"Do you really want to reload current host {targetHostId}?", label, YesNoCancelDialogButtonFocus.Negative, False, YesNoCancelDialogResult.No, SiMon_Common.Enums.DialogIconKind.QuestionMark)

            ' apply
            If Not dialogResult.Result = YesNoCancelDialogResult.Yes Then Return

            ' cancel still running operation
            _BusyCancellationTokenSource?.Cancel()
            _BusyCancellationTokenSource = Nothing

            ' A new source is made for each reload. Any earlier one was cancelled just above, so
            ' an overlapping reload stops waiting. The busy overlay's Cancel button cancels
            ' whatever source is stored in the field at that moment.
            Dim currentCancellationToken = New CancellationTokenSource()
            _BusyCancellationTokenSource = currentCancellationToken
            Dim reloadToken = currentCancellationToken.Token

            ' showGlobalBusy is False, so a reload shows only this control's overlay and raises no
            ' BusyNotification. Cancel is allowed, unlike at startup.
            SetBusy(True, "Reloading host, please wait", True, False)

            ' The Progress instance is created on the calling thread, so its callback is posted
            ' back to that thread's synchronization context and not to the background task.
            Dim progressForwarder As IProgress(Of String) = New Progress(Of String)(Sub(message) Debug.WriteLine(message))

            Dim success As Boolean = False

            ' this will block a background thread (not the UI thread)
            Await Task.Run(Sub() success = _WebsocketSender.SendReloadHostRequestAndWaitUntilFinished(reloadToken, 30, progressForwarder))

            ' success is read only after the awaited Task.Run has completed, so the value assigned
            ' inside the lambda is visible here. If the request throws, control goes to Catch
            ' instead and success is never read.
            If success Then
                ShowToast("Reload finished")
            Else
                ShowToast("Reload failed (either time-out or cancelled)")
            End If

        Catch ex As Exception
            Logging.LogError(ex)
            ShowToast("Reload failed (either time-out or cancelled)")
        Finally
            SetBusy(False, "", False, False)
        End Try
    End Function

#Region "Startup"

    Public Async Function Init(profile As clsUserProfile, socket As IWebsocket, Optional startupSchema As String = "", Optional userXamlTag As String = "") As Task
        Try
            _Cache.UserName = profile.LoginName

            Logging.LogInfo("**********************************")
            Logging.LogInfo(SiMon_Languages.Resources.viewer_control_starts)
            Logging.LogInfo("**********************************")

            ' A blank or whitespace schema keeps whatever StartUpParamMainSchema already holds.
            If Not String.IsNullOrWhiteSpace(startupSchema) Then
                StartUpParamMainSchema = startupSchema
            End If

            _Websocket = socket
            _Cache.LoggedInProfile = profile
            _Cache.UserXAMLTag = userXamlTag
            _Cache.UserName = profile.LoginName

            ' --- init routine----

            ' forward it
            Dim c = Me._Cache

            ' Startup cannot be cancelled, and this same token is passed to the init request and
            ' to the image sync.
            Dim startupToken = CancellationToken.None

            ' Every startup step shows the overlay and raises BusyNotification with that step's
            ' message. Cancel is off because the startup token is CancellationToken.None.
            Dim progressAction As Action(Of ProgressArgs) = Sub(args)
                                                                ' show status
                                                                SetBusy(True, args.Message, False, True)
                                                            End Sub

            ' show large letters
            BaseStartupRoutine(c)

            ' ---------- start communication routine with websocket. if  user(credentials) is known, socket gets the CORRECT ciphersalt in background and then enero = true for rest of process
            ' until here we have basic access WITHOUT xnet connection options as ciphersalt is not yet read ", expect some read onyl things
            ' we can now read upcoming requests. only one central thread will start here then

            Await WebsocketInitRoutine(c, socket, progressAction, startupToken)

            ' full init.
            AllgIniProcess(c, progressAction)

            ' Title flag
            RaiseEvent SetWindowTitle(profile.DisplayName)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Function


    Private Async Function WebsocketInitRoutine(cache As clsCache, socket As IWebsocket, messageAction As Action(Of ProgressArgs), token As CancellationToken) As Task
        ' creates handler, starts it if necessary, sends INIT request and waits for Aktualdata to be cached

        Dim importantInfoLogger As ILogger = Logging.GetGlobalViewerLogger()

        ' Handler and sender are stored both on the control and in the cache. RefreshDKValues,
        ' RefreshXAMLfromHost and ReloadHost use the control's copy, so none of them can be used
        ' before this runs.
        Dim websocketHandler = New clsWebsocketHandler(cache, socket, _Messenger, importantInfoLogger, AppSettings._DebuggerVersion, True, False)
        Dim websocketSender = CType(websocketHandler.Sender, clsWebsocketSender)

        ' save as variable in control cache
        _WebsocketHandler = websocketHandler
        _WebsocketSender = websocketSender

        ' part of cache
        cache.WebsocketHandler = websocketHandler
        cache.WebsocketSender = websocketSender

        '' cache is based in nature on websoocket connection (reloads whole cache if lost)
        InitWebsocketStatusControl(socket)
        InitCurrentCultureControl()

        ' ----- this thread holds until INIT is sucessfully  -------

        Dim p = New Progress(Of ProgressArgs)(messageAction)

        ' Display UPD8
        messageAction.Invoke(ProgressArgs.InfoMessage(SiMon_Languages.Resources.load_cache))

        ' wait for request being processed and all websocket commands having been executed -> TimeOut after 2 mins with cancel and do NOT apply result
        Dim initSuccess As Boolean = Await websocketSender.SendInitRequestAndWaitForAnswerAsync("Viewer", token, 120, p)

        ' ------------

        If Not initSuccess Then
            ' On an incomplete init this returns before the host log control, image sync and cache
            ' ordering. HostLogControl then stays Nothing.
            Logging.LogInfo(SiMon_Languages.Resources.Init_request_not_complete)

            Return
        End If

        ' The host log control is created only after a successful init, because it reads pushed
        ' data through the now-initialised sender.
        InitialiseHostLogControl(cache, websocketSender, importantInfoLogger)

        ' Display UPD8
        messageAction.Invoke(ProgressArgs.InfoMessage(SiMon_Languages.Resources.load_images))

        '---- ensure latest images -----
        Await cache.SynchronizeCachedImages(token)

        ' Display UPD8
        messageAction.Invoke(ProgressArgs.InfoMessage(SiMon_Languages.Resources.load_cache))

        ' progressively update app cache
        ' get all dks starting with global_image... and load it into GLobal Xaml Dictionary of CACHE to be used by UI
        cache.StartupFunction()

        cache.OrderCache()

    End Function

#End Region

End Class
