' A clickable WPF popout that asks its host to open a target schema in a new window. On
' left-button release, touch release or a stylus tap, it reads its dependency properties, builds a
' clsSiMonLoginData and an OpenSchemaInNewWindowEventArgs, and raises sbOpenSchemaInNewWindow with
' itself as sender. The login data is handed RaiseUnsuccessfulLogin as a delegate, so a failed
' login surfaces to the host as sbLoginUnsuccessful. RaiseOpenSchemaInNewWindow takes a different
' path: it uses args already stored in a sender's Tag, awaits a login check and raises the event
' only when that check succeeds. DoActivityLogSiMonButton writes an activity line naming whichever
' user is active.
Imports System.Windows
Imports System.Windows.Markup
Imports System.Threading
Imports System.Windows.Input

Public Class simonPopout
    Inherits SimonControlBase
    Implements IComponentConnector

    ''' <summary>
    ''' Every interaction handler raises this event, always with this control as sender and False as
    ''' the third constructor argument of the args.
    ''' </summary>
    Public Event sbOpenSchemaInNewWindow As EventHandler(Of OpenSchemaInNewWindowEventArgs)
    ''' <summary>
    ''' Raised only from RaiseUnsuccessfulLogin, which clsSiMonLoginData receives as a delegate, so
    ''' the login code decides when the event fires and what input it carries.
    ''' </summary>
    Public Event sbLoginUnsuccessful(userInput As String)

    Private m_TargetSchemaName As String
    Private m_TargetGrid As String
    Private m_DoActivityLog As Integer

    ''' <summary>
    ''' One second, shared by all instances; AdvanceButtonClickHandlerEntryTime adds it to the
    ''' current time.
    ''' </summary>
    Friend Shared ReadOnly _TimeoutForButtonHandlerEvents As TimeSpan = New TimeSpan(0, 0, 1)
    ''' <summary>
    ''' Initial and maximum count are both 1, so at most one holder can own it at a time.
    ''' </summary>
    Private ReadOnly _Semaphore As SemaphoreSlim = New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Starts at the default Date value, so IsATimeoutStillActive returns False until
    ''' AdvanceButtonClickHandlerEntryTime has run once.
    ''' </summary>
    Private _NextAllowedEntryTime As Date


    'Asks the host to open the target schema in a new window

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Control_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#Region "TargetSchemaName (DependencyProperty)"

    ''' <summary>
    ''' The interaction handlers read this value each time they fire, so a binding that changes it
    ''' affects the next tap; it defaults to "".
    ''' </summary>
    Public Property TargetSchemaName As String
        Get
            Return DirectCast(GetValue(TargetSchemaNameProperty), String)

        End Get
        Set(value As String)
            SetValue(TargetSchemaNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' AffectsRender makes each change request a re-render of the control.
    ''' </summary>
    Public Shared ReadOnly TargetSchemaNameProperty As DependencyProperty =
        DependencyProperty.Register("TargetSchemaName",
                                    GetType(String),
                                    GetType(simonPopout),
                                    New FrameworkPropertyMetadata("",
                                                                  FrameworkPropertyMetadataOptions.AffectsRender,
                                                                  New PropertyChangedCallback(AddressOf TargetSchemaNameChanged)))

    Private Shared Sub TargetSchemaNameChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region

#Region "TargetGrid (DependencyProperty)"

    ''' <summary>
    ''' TargetGrid appears only in the text that ShowControlInfo builds; it is not put into the
    ''' open-window args.
    ''' </summary>
    Public Property TargetGrid As String
        Get
            Return DirectCast(GetValue(TargetGridProperty), String)

        End Get
        Set(value As String)
            SetValue(TargetGridProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TargetGridProperty As DependencyProperty =
        DependencyProperty.Register("TargetGrid",
                                    GetType(String),
                                    GetType(simonPopout),
                                    New FrameworkPropertyMetadata("",
                                                                  FrameworkPropertyMetadataOptions.AffectsRender,
                                                                  New PropertyChangedCallback(AddressOf TargetGridChanged)))

    Private Shared Sub TargetGridChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region


#Region "ReplaceTag (DependencyProperty)"

    ''' <summary>
    ''' The handlers split this value on "|" to get the replacement values; for example, "A|B|C"
    ''' becomes three elements, and the default "" becomes one empty element.
    ''' </summary>
    Public Property ReplaceTag As String
        Get
            Return DirectCast(GetValue(ReplaceTagProperty), String)

        End Get
        Set(value As String)
            SetValue(ReplaceTagProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ReplaceTagProperty As DependencyProperty =
        DependencyProperty.Register("ReplaceTag",
                                    GetType(String),
                                    GetType(simonPopout),
                                    New FrameworkPropertyMetadata("",
                                                                  FrameworkPropertyMetadataOptions.AffectsRender,
                                                                  New PropertyChangedCallback(AddressOf ReplaceTagChanged)))

    Private Shared Sub ReplaceTagChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region


#Region "LoginName (DependencyProperty)"

    ''' <summary>
    ''' Passed unchanged to clsSiMonLoginData on every interaction; any parsing of the names happens
    ''' there.
    ''' </summary>
    Public Property LoginNames As String
        Get
            Return DirectCast(GetValue(LoginNamesProperty), String)

        End Get
        Set(value As String)
            SetValue(LoginNamesProperty, value)
        End Set
    End Property

    Public Shared ReadOnly LoginNamesProperty As DependencyProperty =
        DependencyProperty.Register("LoginNames",
                                    GetType(String),
                                    GetType(simonPopout),
                                    New FrameworkPropertyMetadata("",
                                                                  FrameworkPropertyMetadataOptions.AffectsRender,
                                                                  New PropertyChangedCallback(AddressOf LoginNamesChanged)))

    Private Shared Sub LoginNamesChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region


#Region "DisplayInput (DependencyProperty)"

    ''' <summary>
    ''' An integer with default 0, unboxed by DirectCast and handed to clsSiMonLoginData together
    ''' with the login names.
    ''' </summary>
    Public Property DisplayInput As Integer
        Get
            Return DirectCast(GetValue(DisplayInputProperty), Integer)

        End Get
        Set(value As Integer)
            SetValue(DisplayInputProperty, value)
        End Set
    End Property

    Public Shared ReadOnly DisplayInputProperty As DependencyProperty =
        DependencyProperty.Register("DisplayInput",
                                    GetType(Integer),
                                    GetType(simonPopout),
                                    New FrameworkPropertyMetadata(0,
                                                                  FrameworkPropertyMetadataOptions.AffectsRender,
                                                                  New PropertyChangedCallback(AddressOf DisplayInputChanged)))

    Private Shared Sub DisplayInputChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region


#Region "Quit (DependencyProperty)"

    ''' <summary>
    ''' The property is registered under the name "Quit", which differs from this wrapper's name, so
    ''' any lookup by registered name must use "Quit".
    ''' </summary>
    Public Property QuitValue As String
        Get
            Return DirectCast(GetValue(QuitProperty), String)

        End Get
        Set(value As String)
            SetValue(QuitProperty, value)
        End Set
    End Property

    Public Shared ReadOnly QuitProperty As DependencyProperty =
        DependencyProperty.Register("Quit",
                                    GetType(String),
                                    GetType(simonPopout),
                                    New FrameworkPropertyMetadata("",
                                                                  FrameworkPropertyMetadataOptions.AffectsRender,
                                                                  New PropertyChangedCallback(AddressOf QuitChanged)))

    Private Shared Sub QuitChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region

#Region "DoActivityLog (DependencyProperty)"

    ''' <summary>
    ''' An integer flag with default 0, held as a dependency property so that it can be bound.
    ''' </summary>
    Public Property DoActivityLog As Integer
        Get
            Return DirectCast(GetValue(DoActivityLogProperty), Integer)

        End Get
        Set(value As Integer)
            SetValue(DoActivityLogProperty, value)
        End Set
    End Property

    Public Shared ReadOnly DoActivityLogProperty As DependencyProperty =
        DependencyProperty.Register("DoActivityLog",
                                    GetType(Integer),
                                    GetType(simonPopout),
                                    New FrameworkPropertyMetadata(0,
                                                                  FrameworkPropertyMetadataOptions.AffectsRender,
                                                                  New PropertyChangedCallback(
                                                                      AddressOf DoActivityLogChanged)))

    Private Shared Sub DoActivityLogChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Builds one activity line from the active user, the schema and the login outcome, and passes
    ''' it to CacheInstance.DoActivityLog with "" as the second argument. For example, if
    ''' TempUserName is "None", UserName is "op1", the schema is "S1" and a login failed, the line
    ''' is "U: op1 TargetSchema: S1 Log: Login attempt failed".
    ''' </summary>
    Public Sub DoActivityLogSiMonButton(schemaName As String, wasLoginAttempt As Boolean, loginFailed As Boolean)

        ' Stays empty when wasLoginAttempt is False, so loginFailed has no effect in that case.
        Dim logFailedAddition As String = ""
        If wasLoginAttempt Then
            If loginFailed Then
                logFailedAddition = " Log: Login attempt failed"
            Else
                logFailedAddition = " Log: Login attempt succeeded"
            End If
        End If

        ' "None" marks an unset name. A temporary user takes precedence over the regular user, and
        ' when both are "None" the entry is logged as Autostart.
        If CacheInstance.TempUserName = "None" Then
            If CacheInstance.UserName = "None" Then
                CacheInstance.DoActivityLog("U: Autostart TargetSchema: " & schemaName & logFailedAddition, "")
            Else
                CacheInstance.DoActivityLog("U: " & CacheInstance.UserName & " TargetSchema: " & schemaName & logFailedAddition, "")
            End If
        Else
            CacheInstance.DoActivityLog("TempU: " & CacheInstance.TempUserName & " TargetSchema: " & schemaName & logFailedAddition, "")
        End If
    End Sub



#Region "User Interaction"

    ''' <summary>
    ''' Builds a fresh login object and fresh args on each release, so the current property values
    ''' are used. Setting Handled stops the bubbling release from reaching ancestor handlers.
    ''' </summary>
    Private Sub Control_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim loginInfo As New clsSiMonLoginData(LoginNames,
                                               CacheInstance,
                                               DialogService,
                                               DisplayInput,
                                               AddressOf RaiseUnsuccessfulLogin)

        ' The string overload of Split is used, so the whole "|" acts as the separator.
        Dim args As New OpenSchemaInNewWindowEventArgs(TargetSchemaName, ReplaceTag.Split("|"), False, loginInfo)
        RaiseEvent sbOpenSchemaInNewWindow(Me, args)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Only a Tap opens the schema; other system gestures are ignored. This handler does not mark
    ''' the event handled.
    ''' </summary>
    Private Sub userControl_StylusSystemGesture(sender As Object, e As StylusSystemGestureEventArgs)
        If e.SystemGesture = SystemGesture.Tap Then
            Dim loginInfo As New clsSiMonLoginData(LoginNames,
                                                   CacheInstance,
                                                   DialogService,
                                                   DisplayInput,
                                                   AddressOf RaiseUnsuccessfulLogin)

            Dim args As New OpenSchemaInNewWindowEventArgs(TargetSchemaName, ReplaceTag.Split("|"), False, loginInfo)
            RaiseEvent sbOpenSchemaInNewWindow(Me, args)
        End If
    End Sub

    ''' <summary>
    ''' A touch release raises the same event as a mouse release but leaves the event unhandled, so
    ''' it keeps bubbling.
    ''' </summary>
    Private Sub userControl_TouchUp(sender As Object, e As TouchEventArgs)
        Dim loginInfo As New clsSiMonLoginData(LoginNames,
                                               CacheInstance,
                                               DialogService,
                                               DisplayInput,
                                               AddressOf RaiseUnsuccessfulLogin)

        Dim args As New OpenSchemaInNewWindowEventArgs(TargetSchemaName, ReplaceTag.Split("|"), False, loginInfo)
        RaiseEvent sbOpenSchemaInNewWindow(Me, args)
    End Sub


    ''' <summary>
    ''' Moves the earliest allowed entry to one second from now, which opens a window that
    ''' IsATimeoutStillActive reports as active.
    ''' </summary>
    Private Sub AdvanceButtonClickHandlerEntryTime()
        _NextAllowedEntryTime = System.DateTime.Now.Add(_TimeoutForButtonHandlerEvents)
    End Sub

    ''' <summary>
    ''' The comparison is inclusive: after an advance at time T, this returns True up to and
    ''' including T plus one second.
    ''' </summary>
    Private Function IsATimeoutStillActive() As Boolean
        Dim timeoutIsActive As Boolean = System.DateTime.Now <= _NextAllowedEntryTime
        Return timeoutIsActive
    End Function

    ''' <summary>
    ''' Builds three lines, for example "TargetSchema: S1", "TargetGrid: G1" and "ReplaceTag: a|b".
    ''' It anchors the info at the mouse position converted to screen coordinates.
    ''' </summary>
    Private Sub ShowControlInfo()
        Dim messageText = ""

        ' Target Schema
        messageText = "TargetSchema: " & TargetSchemaName

        ' Target Grid
        messageText = messageText & Environment.NewLine & "TargetGrid: " & TargetGrid

        ' Data to replace tag
        messageText = messageText & Environment.NewLine & "ReplaceTag: " & ReplaceTag

        ' Create a Point for the TooltipLocation (or else really small screens cut off the bottom of the tooltip)
        Dim point As Point = Me.PointToScreen(Mouse.GetPosition(Me))

        ShowSimonInfoWithText(messageText, point)
    End Sub


    ''' <summary>
    ''' Exists so that clsSiMonLoginData can raise this control's event through a delegate, since an
    ''' event can be raised only from inside its own class.
    ''' </summary>
    Private Sub RaiseUnsuccessfulLogin(input As String)
        RaiseEvent sbLoginUnsuccessful(input)
    End Sub

#End Region

#Region "User Interaction-This Event Triggering Prevents other Anc/ SimonControls to actually Open new Windows, MyClass already does via bubbeling"

    Private Sub userControl_TouchDown(sender As Object, e As TouchEventArgs)
    End Sub
    ''' <summary>
    ''' Marking the press handled stops the bubbling press from reaching ancestor handlers that
    ''' ignore handled events, so only this control reacts to the click.
    ''' </summary>
    Private Sub userControl_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
    End Sub
#End Region

    ''' <summary>
    ''' Does nothing unless the sender is a FrameworkElement whose Tag already holds an
    ''' OpenSchemaInNewWindowEventArgs. Being Async Sub, it returns to its caller at the Await, and
    ''' the event is raised later on the captured context.
    ''' </summary>
    Private Async Sub RaiseOpenSchemaInNewWindow(sender As Object, e As RoutedEventArgs)
        If TypeOf sender Is FrameworkElement Then
            Dim element As FrameworkElement = DirectCast(sender, FrameworkElement)
            Dim tagValue As Object = element.Tag
            If TypeOf tagValue Is OpenSchemaInNewWindowEventArgs Then
                Dim args As OpenSchemaInNewWindowEventArgs = DirectCast(tagValue, OpenSchemaInNewWindowEventArgs)
                ' The open event is raised only when the login check returns True; otherwise the
                ' request is dropped without further notice here.
                Dim loginSuccessful As Boolean = Await clsSiMonButtonLogin.CheckIfLoginNecessaryAndSuccessful(args.LoginInformation)
                If loginSuccessful Then
                    RaiseEvent sbOpenSchemaInNewWindow(Me, args)
                End If
            End If
        End If
    End Sub

End Class
