' Turns a press on this WPF control into navigation. A mouse-up, touch-up or stylus tap all go to
' HandleButtonClick, which runs the login check in clsSiMonButtonLogin and may write an
' activity-log entry. It then raises sbWantsToQuit, or raises sbChangeXAML with the target schema,
' grid and replacement list. A one-slot semaphore and a one-second lockout stop one physical press
' from acting twice. Control_Loaded builds a context menu whose items raise
' sbOpenSchemaInNewWindow after the same login check. Holding F7 or F8 while clicking shows the
' bound settings instead of navigating.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports SiMon_Classes
Imports SiMon_Common.CommandHandlerList
Imports SiMon_Languages
Imports UserControl = System.Windows.Controls.UserControl

Public Class simonButton
    Inherits SimonControlBase

    Private m_TargetSchemaName As String
    Private m_TargetGrid As String
    Private m_DoActivityLog As Integer

    ''' <summary>
    ''' Bindable target schema, default empty string; it is read at click time and at load time for
    ''' the context menu.
    ''' </summary>
    Public Shared ReadOnly TargetSchemaNameProperty As DependencyProperty = DependencyProperty.Register("TargetSchemaName", GetType(String), GetType(simonButton), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TargetSchemaNameChanged))
    Public Property TargetSchemaName As String
        Get
            Return DirectCast(GetValue(TargetSchemaNameProperty), String)
        End Get
        Set(value As String)
            SetValue(TargetSchemaNameProperty, value)
        End Set
    End Property
    Private Shared Sub TargetSchemaNameChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly TargetGridProperty As DependencyProperty = DependencyProperty.Register("TargetGrid", GetType(String), GetType(simonButton), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TargetGridChanged))
    Public Property TargetGrid As String
        Get
            Return DirectCast(GetValue(TargetGridProperty), String)
        End Get
        Set(value As String)
            SetValue(TargetGridProperty, value)
        End Set
    End Property
    Private Shared Sub TargetGridChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pipe-separated replacement list. The default "" splits into a one-element array, which
    ''' HandleButtonClick turns into Nothing; only a value such as "a|b" reaches listeners as an
    ''' array.
    ''' </summary>
    Public Shared ReadOnly ReplaceTagProperty As DependencyProperty = DependencyProperty.Register("ReplaceTag", GetType(String), GetType(simonButton), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ReplaceTagChanged))
    Public Property ReplaceTag As String
        Get
            Return DirectCast(GetValue(ReplaceTagProperty), String)
        End Get
        Set(value As String)
            SetValue(ReplaceTagProperty, value)
        End Set
    End Property
    Private Shared Sub ReplaceTagChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handed to clsSiMonLoginData, which decides in clsSiMonButtonLogin whether a login prompt is
    ''' needed before acting.
    ''' </summary>
    Public Shared ReadOnly LoginNamesProperty As DependencyProperty = DependencyProperty.Register("LoginNames", GetType(String), GetType(simonButton), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf LoginNamesChanged))
    Public Property LoginNames As String
        Get
            Return DirectCast(GetValue(LoginNamesProperty), String)
        End Get
        Set(value As String)
            SetValue(LoginNamesProperty, value)
        End Set
    End Property
    Private Shared Sub LoginNamesChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Integer passed unchanged into clsSiMonLoginData together with LoginNames; default 0.
    ''' </summary>
    Public Shared ReadOnly DisplayInputProperty As DependencyProperty = DependencyProperty.Register("DisplayInput", GetType(Integer), GetType(simonButton), New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf DisplayInputChanged))
    Public Property DisplayInput As Integer
        Get
            Return DirectCast(GetValue(DisplayInputProperty), Integer)
        End Get
        Set(value As Integer)
            SetValue(DisplayInputProperty, value)
        End Set
    End Property
    Private Shared Sub DisplayInputChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Registered as "Quit" but exposed as QuitValue. Control_Loaded compares it exactly with
    ''' "True", while HandleButtonClick compares it with "true" ignoring case.
    ''' </summary>
    Public Shared ReadOnly QuitProperty As DependencyProperty = DependencyProperty.Register("Quit", GetType(String), GetType(simonButton), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf QuitChanged))
    Public Property QuitValue As String
        Get
            Return DirectCast(GetValue(QuitProperty), String)
        End Get
        Set(value As String)
            SetValue(QuitProperty, value)
        End Set
    End Property
    Private Shared Sub QuitChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the value 1 turns on activity logging in HandleButtonClick; 0 and every other value log
    ''' nothing.
    ''' </summary>
    Public Shared ReadOnly DoActivityLogProperty As DependencyProperty = DependencyProperty.Register("DoActivityLog", GetType(Integer), GetType(simonButton), New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf DoActivityLogChanged))
    Public Property DoActivityLog As Integer
        Get
            Return DirectCast(GetValue(DoActivityLogProperty), Integer)
        End Get
        Set(value As Integer)
            SetValue(DoActivityLogProperty, value)
        End Set
    End Property
    Private Shared Sub DoActivityLogChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one log line whose prefix depends on who is signed in: TempUserName wins over
    ''' UserName, and if both are "None" the entry is marked Autostart. For example, TempUserName
    ''' "None", UserName "op1", schema "Main" and a successful login give "U: op1 TargetSchema: Main
    ''' Log: Login attempt succeeded".
    ''' </summary>
    Public Sub DoActivityLogSiMonButton(schemaName As String, wasLoginAttempt As Boolean, loginFailed As Boolean)
        Dim strLoginResult As String = ""

        If wasLoginAttempt Then
            If loginFailed Then
                strLoginResult = " Log: Login attempt failed"
            Else
                strLoginResult = " Log: Login attempt succeeded"
            End If
        End If

        If CacheInstance.TempUserName = "None" Then
            If CacheInstance.UserName = "None" Then
                CacheInstance.DoActivityLog("U: Autostart TargetSchema: " & schemaName & strLoginResult, "")
            Else
                CacheInstance.DoActivityLog("U: " & CacheInstance.UserName & " TargetSchema: " & schemaName & strLoginResult, "")
            End If

        Else
            CacheInstance.DoActivityLog("TempU: " & CacheInstance.TempUserName & " TargetSchema: " & schemaName & strLoginResult, "")
        End If
    End Sub

    'to prevent calling the button-handler twice it uses a semaphore (needed by FromEndpointToEndpointSimon), but
    'the start of the next entry to the handler is inhibited by a timeout period 
    Friend Shared ReadOnly _TimeoutForButtonHandlerEvents As TimeSpan = New TimeSpan(0, 0, 1)
    ''' <summary>
    ''' Count 1 serializes HandleButtonClick, so a second async handler from the same press waits
    ''' here instead of running alongside the first.
    ''' </summary>
    Private ReadOnly _Semaphore As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Starts at Date.MinValue, so the very first press is never blocked by the lockout.
    ''' </summary>
    Private _NextAllowedEntryTime As Date

    ''' <summary>
    ''' Called from the Finally block, so the lockout restarts after every handler run, including
    ''' the F7/F8 path and runs already rejected by the lockout.
    ''' </summary>
    Private Sub AdvanceButtonClickHandlerEntryTime()
        _NextAllowedEntryTime = DateTime.Now.Add(_TimeoutForButtonHandlerEvents)
    End Sub

    Private Function IsATimeoutStillActive() As Boolean
        ' Inclusive comparison. If a handler finishes at 10:00:00.2, the next allowed entry is
        ' after 10:00:01.2, so a touch-up queued behind a mouse-up at 10:00:00.5 is rejected.
        If DateTime.Now <= _NextAllowedEntryTime Then
            Return True
        End If
        Return False
    End Function

    Public Sub New()
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' Runs when the control loads. The login data and replacement list are captured once here, so
    ''' later changes to LoginNames, DisplayInput or ReplaceTag do not reach the menu items.
    ''' </summary>
    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            If QuitValue = "True" Then
                'No context menu for Quit button allowed, otherwise the app is not closed
            Else
                Dim ctxt As simonButton
                ' The menu is attached to the sender, so anything other than a simonButton gets no
                ' menu.
                If TypeOf sender Is simonButton Then
                    ctxt = CType(sender, simonButton)
                Else
                    Exit Sub
                End If
                Dim contextMenu As New ContextMenu()
                Dim strSchemaName As String
                Dim loginInfo As clsSiMonLoginData

                loginInfo = New clsSiMonLoginData(LoginNames, CacheInstance, DialogService, DisplayInput, AddressOf RaiseUnsuccessfulLogin)

                strSchemaName = TargetSchemaName

                ' Both items carry the same schema and replacements; the third constructor
                ' argument (False here, True below) is the only difference between opening
                ' directly and opening for editing the replaces.
                Dim MenuItem1 = New MenuItem With {.Header = SiMon_Languages.Resources.open_element_new_window, .Tag = New OpenSchemaInNewWindowEventArgs(strSchemaName, ReplaceTag.Split("|"), False, loginInfo)}
                AddHandler MenuItem1.Click, AddressOf RaiseOpenSchemaInNewWindow
                contextMenu.Items.Add(MenuItem1)

                Dim MenuItem2 = New MenuItem With {.Header = SiMon_Languages.Resources.open_element_edit_replaces, .Tag = New OpenSchemaInNewWindowEventArgs(strSchemaName, ReplaceTag.Split("|"), True, loginInfo)}
                AddHandler MenuItem2.Click, AddressOf RaiseOpenSchemaInNewWindow
                contextMenu.Items.Add(MenuItem2)

                ctxt.ContextMenu = contextMenu
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Event sbOpenSchemaInNewWindow As EventHandler(Of OpenSchemaInNewWindowEventArgs)
    ''' <summary>
    ''' Reads the event data stored in the menu item's Tag and raises the event only when the login
    ''' check returns True; a failed or cancelled login leaves the window unopened.
    ''' </summary>
    Private Async Sub RaiseOpenSchemaInNewWindow(sender As Object, e As RoutedEventArgs)
        Dim element = TryCast(sender, FrameworkElement)
        If element IsNot Nothing Then
            Dim args = TryCast(element.Tag, OpenSchemaInNewWindowEventArgs)
            If args IsNot Nothing Then
                If Await clsSiMonButtonLogin.CheckIfLoginNecessaryAndSuccessful(args.LoginInformation) Then       'args are from the constructor of the contextMenu (see control_load())
                    RaiseEvent sbOpenSchemaInNewWindow(Me, args)
                End If
            End If
        End If
    End Sub


    Public Event sbChangeXAML As EventHandler(Of SimonButtonClickData)

    'this is the only mouse event which cannot be disabled by adding "handled" 
    Private Async Sub Control_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)        'disable mouse and touch here to prevent double call
        ' Marking the event handled keeps parent elements from reacting to this release; the click
        ' itself is still processed below.
        e.Handled = True
        Await HandleButtonClick()
    End Sub
    
    ''' <summary>
    ''' A stylus tap is a third route into the same guarded handler; other gestures are ignored.
    ''' </summary>
    Private Async Sub userControl_StylusSystemGesture(ByVal sender As Object, ByVal e As StylusSystemGestureEventArgs)
        If e.SystemGesture = SystemGesture.Tap Then
            Await HandleButtonClick()
        End If
    End Sub

    Private Async Sub userControl_TouchUp(sender As Object, e As TouchEventArgs)       'disable mouse and touch here to prevent double call
        ' Touch and promoted mouse events can both arrive for one press; the semaphore and lockout
        ' in HandleButtonClick drop the second one.
        Await HandleButtonClick()
    End Sub

    Friend Async Function HandleButtonClick() As Task
        Try
            Await _Semaphore.WaitAsync
            ' F7 or F8 turns a click into an info popup without login or navigation; the Finally
            ' block still advances the lockout.
            If Keyboard.IsKeyDown(Key.F7) OrElse Keyboard.IsKeyDown(Key.F8) Then
                ShowControlInfo()
                Exit Function
            End If

            'since handling the Shift-key is done completely by the handler the click-handler now can't stop evaluating mouse/touch combinations by the shift-key
            'Thus another way is needed to prevent the double call of the up event ...
            If IsATimeoutStillActive() Then
                System.Diagnostics.Debug.WriteLine("Prevented simonButton-Click, still in timeout")
                Exit Function
            End If

            Dim strSchemaName As String
            Dim loginInfo As clsSiMonLoginData

            loginInfo = New clsSiMonLoginData(LoginNames, CacheInstance, DialogService, DisplayInput, AddressOf RaiseUnsuccessfulLogin)


            ' A failed login raises no event; it is only recorded, as a failed attempt, when
            ' DoActivityLog is 1.
            If Not Await clsSiMonButtonLogin.CheckIfLoginNecessaryAndSuccessful(loginInfo) Then
                If DoActivityLog = 1 Then
                    strSchemaName = TargetSchemaName
                    DoActivityLogSiMonButton(strSchemaName, True, True)
                End If
            Else
                ' The quit check comes after the login check, so a quit button can be protected by
                ' LoginNames.
                If Not String.IsNullOrEmpty(QuitValue) Then
                    If String.Equals(QuitValue, "true", StringComparison.CurrentCultureIgnoreCase) Then
                        RaiseEvent sbWantsToQuit()
                        Exit Function
                    End If
                End If

                Dim strTargetGrid As String = TargetGrid
                Dim strTargetSchema As String = TargetSchemaName

                Dim strReplaces() As String = ReplaceTag.Split("|")

                If DoActivityLog = 1 Then
                    ' An empty LoginNames in the login data means no login took place, so the log
                    ' entry carries no login result.
                    If String.IsNullOrEmpty(loginInfo.LoginNames) Then
                        DoActivityLogSiMonButton(strTargetSchema, False, False)
                    Else
                        DoActivityLogSiMonButton(strTargetSchema, True, False)
                    End If
                End If

                ' Replacements are sent only when the split yields more than one element; "x"
                ' alone therefore sends Nothing.
                RaiseEvent sbChangeXAML(Me, New SimonButtonClickData(strTargetSchema, strTargetGrid, If(strReplaces.Length > 1, strReplaces, Nothing)))
            End If


        Catch ex As Exception
            LogError(ex)
        Finally
            ' The lockout is advanced before the semaphore is released, so a call already waiting
            ' on the semaphore sees the new deadline and exits.
            AdvanceButtonClickHandlerEntryTime()
            _Semaphore.Release()
        End Try
    End Function

    Public Event sbWantsToQuit As sbWantsToQuitEventHandler
    Public Delegate Sub sbWantsToQuitEventHandler()

    Public Event sbLoginUnsuccessful As sbLoginUnsuccessfulEventHandler
    Public Delegate Sub sbLoginUnsuccessfulEventHandler(userInput As String)
    ''' <summary>
    ''' Shows the three bound navigation settings in an info box at the mouse position, converted
    ''' from control coordinates to screen coordinates by PointToScreen.
    ''' </summary>
    Private Sub ShowControlInfo()
        Dim strInfo As String
        Dim pos As Point

        strInfo = ""
        strInfo = "TargetSchema: " & TargetSchemaName
        strInfo = strInfo & Environment.NewLine & "TargetGrid: " & TargetGrid
        strInfo = strInfo & Environment.NewLine & "ReplaceTag: " & ReplaceTag

        pos = PointToScreen(Mouse.GetPosition(Me))

        ShowSimonInfoWithText(strInfo, pos)

    End Sub

    ''' <summary>
    ''' Passed as a callback into clsSiMonLoginData, so the login logic can report the rejected
    ''' input through this control's sbLoginUnsuccessful event.
    ''' </summary>
    Private Sub RaiseUnsuccessfulLogin(input As String)
        RaiseEvent sbLoginUnsuccessful(input)
    End Sub

    Private Sub userControl_TouchDown(sender As Object, e As TouchEventArgs)
        'hier kann man abfangen, ob eine Aktion über touch oder mouse verhindert wurde
        'e.Handled = True bedeutet, die Aktion wurde verhindert
        'e.Handled = False bedeutet, die Aktion wird ausgeführt
    End Sub

    ''' <summary>
    ''' Consumes the left-button press so enclosing elements do not also react to it; the release is
    ''' handled separately.
    ''' </summary>
    Private Sub userControl_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        e.Handled = True
    End Sub


End Class
