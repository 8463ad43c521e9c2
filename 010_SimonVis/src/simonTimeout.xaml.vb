' Hosts arbitrary inner content and raises stResetXAML, carrying a schema name and a target grid
' name, when the user has been idle for a set time and, optionally, at a fixed period.
' Control_Loaded reads the dependency properties, builds an idle timer, a periodic timer and a
' one-second dispatcher timer, then wires their handlers. Input and scroll handlers restart the
' idle timer and compute a new deadline in _DateTimeForIdleElapse. The dispatcher timer then turns
' that deadline into an mm:ss countdown in RemainingTimeUntilIdleReset. Both System.Timers.Timer
' handlers fire off the UI thread, so every dependency-property access is marshalled through a
' Dispatcher, and Control_Unloaded tears all three timers down.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports SiMon_Classes

Imports Colors = System.Windows.Media.Colors
Imports System.Timers
Imports System.Windows

<ContentProperty("InnerContent")>
Partial Public Class simonTimeout : Inherits SimonControlBase
''' <summary>
''' The shared change callbacks registered here and below only wrap an empty body in a Try, so
''' changing a property never reconfigures running timers. New values take effect only where the
''' code reads them again.
''' </summary>
Public Shared ReadOnly InnerContentProperty As DependencyProperty = DependencyProperty.Register("InnerContent", GetType(Object), GetType(simonTimeout), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf InnerContentChanged)))
''' <summary>
''' String values that the property code itself never parses. They are only stored and exposed for
''' binding.
''' </summary>
Public Shared ReadOnly RemainingTimeVisibilityProperty As DependencyProperty = DependencyProperty.Register("RemainingTimeVisibility", GetType(String), GetType(simonTimeout), New FrameworkPropertyMetadata("Visible", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf RemainingTimeVisibilityChanged)))
Public Shared ReadOnly RemainingTimeHorizontalAlignmentProperty As DependencyProperty = DependencyProperty.Register("RemainingTimeHorizontalAlignment", GetType(String), GetType(simonTimeout), New FrameworkPropertyMetadata("Left", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf RemainingTimeHorizontalAlignmentChanged)))
Public Shared ReadOnly RemainingTimeVerticalAlignmentProperty As DependencyProperty = DependencyProperty.Register("RemainingTimeVerticalAlignment", GetType(String), GetType(simonTimeout), New FrameworkPropertyMetadata("Bottom", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf RemainingTimeVerticalAlignmentChanged)))

''' <summary>
''' Display text for the countdown, always written in mm:ss form. The code writes it at load, on
''' every one-second tick before the deadline, when the idle timer fires, and at unload.
''' </summary>
Public Shared ReadOnly RemainingTimeUntilIdleResetProperty As DependencyProperty = DependencyProperty.Register("RemainingTimeUntilIdleReset", GetType(String), GetType(simonTimeout), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf RemainingTimeUntilIdleResetChanged)))
''' <summary>
''' Default message text shown alongside the countdown. Nothing in the code reads it.
''' </summary>
Public Shared ReadOnly RemainingTimeMessageProperty As DependencyProperty = DependencyProperty.Register("RemainingTimeMessage", GetType(String), GetType(simonTimeout), New FrameworkPropertyMetadata("Automatische Navigation zur Hauptansicht in:", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf RemainingTimeMessageChanged)))

''' <summary>
''' TargetGrid and ResetSchemaName are read as strings only when a reset fires, and are passed into
''' the SimonButtonClickData of stResetXAML.
''' </summary>
Public Shared ReadOnly TargetGridProperty As DependencyProperty = DependencyProperty.Register("TargetGrid", GetType(String), GetType(simonTimeout), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf TargetGridChanged)))
Public Shared ReadOnly ResetSchemaNameProperty As DependencyProperty = DependencyProperty.Register("ResetSchemaName", GetType(String), GetType(simonTimeout), New FrameworkPropertyMetadata("Main", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf ResetSchemaNameChanged)))
''' <summary>
''' Seconds of inactivity. The idle timer's interval is fixed from this value in Control_Loaded,
''' while ResetAndStartIdleTimer re-reads it on every restart to compute the countdown deadline. The
''' default of 300 gives a 300000 ms interval and a starting display of "05:00".
''' </summary>
Public Shared ReadOnly DurationUntilIdleResetProperty As DependencyProperty = DependencyProperty.Register("DurationUntilIdleReset", GetType(Integer), GetType(simonTimeout), New FrameworkPropertyMetadata(300, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf DurationUntilIdleChanged)))
''' <summary>
''' Integer flags. Control_Loaded starts timers only when a flag equals exactly 1, but
''' CheckIfIdleResetActive treats any nonzero DoIdleReset as enabled.
''' </summary>
Public Shared ReadOnly DoIdleResetProperty As DependencyProperty = DependencyProperty.Register("DoIdleReset", GetType(Integer), GetType(simonTimeout), New FrameworkPropertyMetadata(1, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf DoIdleResetPropertyChanged)))
Public Shared ReadOnly StartIdleResetImmediatelyProperty As DependencyProperty = DependencyProperty.Register("m_StartIdleResetImmediately", GetType(Integer), GetType(simonTimeout), New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf StartIdleResetImmediatelyChanged)))
''' <summary>
''' Minutes between periodic resets. The default of 720 becomes 720 * 60 * 1000 = 43,200,000 ms,
''' which is twelve hours.
''' </summary>
Public Shared ReadOnly DurationUntilPeriodicResetProperty As DependencyProperty = DependencyProperty.Register("DurationUntilPeriodicReset", GetType(Integer), GetType(simonTimeout), New FrameworkPropertyMetadata(720, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf DurationUntilPeriodicResetChanged)))
Public Shared ReadOnly DoPeriodicResetProperty As DependencyProperty = DependencyProperty.Register("DoPeriodicReset", GetType(Integer), GetType(simonTimeout), New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf DoPeriodicResetChanged)))

''' <summary>
''' Elapsed events of these System.Timers.Timer instances run on thread-pool threads, not the UI
''' thread.
''' </summary>
Private _IdleResetTimer As Timers.Timer
Private _PeriodicResetTimer As Timers.Timer
''' <summary>
''' Ticks on the dispatcher of the creating thread, so its handler can touch the UI directly.
''' Control_Loaded replaces this instance and Control_Unloaded sets it to Nothing.
''' </summary>
Private _DispatchTimer As New DispatcherTimer With {
    .Interval = TimeSpan.FromMilliseconds(1000.0)}
''' <summary>
''' Written by CalculateRemainingTime just before being pushed into RemainingTimeUntilIdleReset.
''' </summary>
Private _TimeRemainingString As String = ""
''' <summary>
''' Wall-clock moment at which the idle reset is due. While it stays at Date.MinValue,
''' CalculateRemainingTime never updates the display.
''' </summary>
Private _DateTimeForIdleElapse As Date = Date.MinValue
Private m_RemainingTimeUntilIdleReset As String
Private m_RemainingTimeMessage As String
Private m_TargetGrid As String
Private m_ResetSchemaName As String
Private m_DurationUntilIdleReset As Integer
Private m_DoIdleReset As Integer
Private m_StartIdleResetImmediately As Integer
Private m_DurationUntilPeriodicReset As Integer
Private m_DoPeriodicReset As Integer

Public Event stResetXAML As EventHandler(Of SimonButtonClickData)

''' <summary>
''' Timer intervals come from the property values at this moment, so later edits to the durations
''' don't change them until the control loads again.
''' </summary>
Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)
    Try

        Dim idleResetDuration As Integer = CInt(userControl.GetValue(DurationUntilIdleResetProperty))
        ' The "mm\:ss" format shows only the minutes component, so 3900 seconds (1 h 05 min)
        ' displays as "05:00".
        Dim remainingTimeStr = TimeSpan.FromSeconds(idleResetDuration).ToString("mm\:ss")

        Dim periodicResetDuration As Integer = CInt(userControl.GetValue(DurationUntilPeriodicResetProperty))

        Application.Current.Dispatcher.Invoke(Sub()
                                                  userControl.SetValue(RemainingTimeUntilIdleResetProperty, remainingTimeStr)
                                              End Sub)

        ' AutoReset False makes the idle timer fire once per start. ResetAndStartIdleTimer must
        ' restart it after each interaction.
        _IdleResetTimer = New Timers.Timer With {
            .AutoReset = False
        }
        _IdleResetTimer.Interval = idleResetDuration * 1000.0

        ' AutoReset True makes the periodic reset repeat every interval without being restarted.
        _PeriodicResetTimer = New Timers.Timer With {
            .AutoReset = True
        }
        _PeriodicResetTimer.Interval = periodicResetDuration * 60.0 * 1000.0

        _DispatchTimer = New DispatcherTimer With {
            .Interval = TimeSpan.FromMilliseconds(1000.0)}

        Try
            ' Detaching before attaching keeps each handler attached at most once per timer, so
            ' one elapse never raises the reset twice.
            RemoveHandler _IdleResetTimer.Elapsed, AddressOf ResetTimerElapsed
            RemoveHandler _PeriodicResetTimer.Elapsed, AddressOf RegularResetTimerElapsed
            RemoveHandler _DispatchTimer.Tick, AddressOf RemainingTimeTimerElapsed
        Catch ex As Exception
            Logging.LogError(ex)
        End Try


        ' The handlers take no parameters. VB's relaxed delegate conversion lets them bind to
        ' Elapsed and Tick.
        AddHandler _IdleResetTimer.Elapsed, AddressOf ResetTimerElapsed
        AddHandler _PeriodicResetTimer.Elapsed, AddressOf RegularResetTimerElapsed
        AddHandler _DispatchTimer.Tick, AddressOf RemainingTimeTimerElapsed

        Dim idleResetEnabled As Integer = CInt(userControl.GetValue(DoIdleResetProperty))
        Dim startImmediately As Integer = CInt(userControl.GetValue(StartIdleResetImmediatelyProperty))
        Dim periodicResetEnabled As Integer = CInt(userControl.GetValue(DoPeriodicResetProperty))

        ' Without StartIdleResetImmediately the idle countdown stays idle until the first input or
        ' scroll event calls ResetAndStartIdleTimer.
        If (idleResetEnabled = 1) AndAlso (startImmediately = 1) Then
            ResetAndStartIdleTimer()
        End If

        If (periodicResetEnabled = 1) Then
            ' Stop before Start restarts the count from zero if the timer was already running.
            _PeriodicResetTimer.Stop()
            _PeriodicResetTimer.Start()
        End If

    Catch ex As Exception
        Logging.LogError(ex)
    End Try
End Sub
''' <summary>
''' Detaches handlers first so no elapse can arrive while the timers are being disposed.
''' </summary>
Private Sub Control_Unloaded(sender As Object, e As RoutedEventArgs)
    Try
        RemoveHandler _IdleResetTimer.Elapsed, AddressOf ResetTimerElapsed
        RemoveHandler _PeriodicResetTimer.Elapsed, AddressOf RegularResetTimerElapsed
        RemoveHandler _DispatchTimer.Tick, AddressOf RemainingTimeTimerElapsed
    Catch ex As Exception
        Logging.LogError(ex)
    End Try

    _PeriodicResetTimer.Stop()
    _PeriodicResetTimer.Close()
    _PeriodicResetTimer.Dispose()

    _IdleResetTimer.Stop()
    _IdleResetTimer.Close()
    _IdleResetTimer.Dispose()

    _DispatchTimer.Stop()
    _DispatchTimer.IsEnabled = (False)
    ' Clearing the field makes the null check in ResetAndStartIdleTimer skip restarts that input
    ' arrives with after unload.
    _DispatchTimer = Nothing

    Dim idleResetDuration As Integer = CInt(userControl.GetValue(DurationUntilIdleResetProperty))
    Dim remainingTimeStr = TimeSpan.FromSeconds(idleResetDuration).ToString("mm\:ss")

    ' Restores the full-duration text, so a later load starts from, for example, "05:00" rather
    ' than a stale partial countdown.
    Application.Current.Dispatcher.Invoke(Sub()
                                              userControl.SetValue(RemainingTimeUntilIdleResetProperty, remainingTimeStr)
                                          End Sub)
End Sub

''' <summary>
''' Marked as the ContentProperty, so content written inside the element in XAML lands here.
''' </summary>
Public Property InnerContent() As Object
    Get
        Return Me.GetValue(InnerContentProperty)
    End Get
    Set
        Me.SetValue(InnerContentProperty, Value)
    End Set
End Property

''' <summary>
''' Empty callbacks like this one only keep the registration complete, and their Try can never catch
''' anything.
''' </summary>
Private Shared Sub InnerContentChanged(ByVal d As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
    Try

    Catch ex As Exception
        Logging.LogError(ex)
    End Try
End Sub
Public Property RemainingTimeVisibility() As String
    Get
        Return CStr(Me.GetValue(RemainingTimeVisibilityProperty))
    End Get
    Set
        Me.SetValue(RemainingTimeVisibilityProperty, Value)
    End Set
End Property

Private Shared Sub RemainingTimeVisibilityChanged(ByVal d As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
    Try

    Catch ex As Exception
        Logging.LogError(ex)
    End Try
End Sub
Public Property RemainingTimeHorizontalAlignment() As String
    Get
        Return CStr(Me.GetValue(RemainingTimeHorizontalAlignmentProperty))
    End Get
    Set
        Me.SetValue(RemainingTimeHorizontalAlignmentProperty, Value)
    End Set
End Property

Private Shared Sub RemainingTimeHorizontalAlignmentChanged(ByVal d As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
    Try

    Catch ex As Exception
        Logging.LogError(ex)
    End Try
End Sub
Public Property RemainingTimeVerticalAlignment() As String
    Get
        Return CStr(Me.GetValue(RemainingTimeVerticalAlignmentProperty))
    End Get
    Set
        Me.SetValue(RemainingTimeVerticalAlignmentProperty, Value)
    End Set
End Property

Private Shared Sub RemainingTimeVerticalAlignmentChanged(ByVal d As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
    Try

    Catch ex As Exception
        Logging.LogError(ex)
    End Try
End Sub

Public Property RemainingTimeUntilIdleReset() As String
    Get
        Return CStr(Me.GetValue(RemainingTimeUntilIdleResetProperty))
    End Get
    Set
        Me.SetValue(RemainingTimeUntilIdleResetProperty, Value)
    End Set
End Property

Private Shared Sub RemainingTimeUntilIdleResetChanged(ByVal d As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
    Try

    Catch ex As Exception
        Logging.LogError(ex)
    End Try
End Sub

Public Property RemainingTimeMessage() As String
    Get
        Return CStr(Me.GetValue(RemainingTimeMessageProperty))
    End Get
    Set
        Me.SetValue(RemainingTimeMessageProperty, Value)
    End Set
End Property

Private Shared Sub RemainingTimeMessageChanged(ByVal d As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
    Try

    Catch ex As Exception
        Logging.LogError(ex)
    End Try
End Sub

Public Property TargetGrid() As String
    Get
        Return CStr(Me.GetValue(TargetGridProperty))
    End Get
    Set
        Me.SetValue(TargetGridProperty, Value)
    End Set
End Property

Private Shared Sub TargetGridChanged(ByVal d As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
    Try

    Catch ex As Exception
        Logging.LogError(ex)
    End Try
End Sub
Public Property ResetSchemaName() As String
    Get
        Return CStr(Me.GetValue(ResetSchemaNameProperty))
    End Get
    Set
        Me.SetValue(ResetSchemaNameProperty, Value)
    End Set
End Property

Private Shared Sub ResetSchemaNameChanged(ByVal d As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
    Try

    Catch ex As Exception
        Logging.LogError(ex)
    End Try
End Sub
Public Property DurationUntilIdleReset() As Integer
    Get
        Return CInt(Me.GetValue(DurationUntilIdleResetProperty))
    End Get
    Set
        Me.SetValue(DurationUntilIdleResetProperty, Value)
    End Set
End Property

Private Shared Sub DurationUntilIdleChanged(ByVal d As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
    Try

    Catch ex As Exception
        Logging.LogError(ex)
    End Try
End Sub
Public Property DoIdleReset() As Integer
    Get
        Return CInt(Me.GetValue(DoIdleResetProperty))
    End Get
    Set
        Me.SetValue(DoIdleResetProperty, Value)
    End Set
End Property

Private Shared Sub DoIdleResetPropertyChanged(ByVal d As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
    Try

    Catch ex As Exception
        Logging.LogError(ex)
    End Try
End Sub
Public Property StartIdleResetImmediately() As Integer
    Get
        Return CInt(Me.GetValue(StartIdleResetImmediatelyProperty))
    End Get
    Set
        Me.SetValue(StartIdleResetImmediatelyProperty, Value)
    End Set
End Property

Private Shared Sub StartIdleResetImmediatelyChanged(ByVal d As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
    Try

    Catch ex As Exception
        Logging.LogError(ex)
    End Try
End Sub
Public Property DurationUntilPeriodicReset() As Integer
    Get
        Return CInt(Me.GetValue(DurationUntilPeriodicResetProperty))
    End Get
    Set
        Me.SetValue(DurationUntilPeriodicResetProperty, Value)
    End Set
End Property

Private Shared Sub DurationUntilPeriodicResetChanged(ByVal d As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
    Try

    Catch ex As Exception
        Logging.LogError(ex)
    End Try
End Sub
Public Property DoPeriodicReset() As Integer
    Get
        Return CInt(Me.GetValue(DoPeriodicResetProperty))
    End Get
    Set
        Me.SetValue(DoPeriodicResetProperty, Value)
    End Set
End Property

Private Shared Sub DoPeriodicResetChanged(ByVal d As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
    Try

    Catch ex As Exception
        Logging.LogError(ex)
    End Try
End Sub

''' <summary>
''' Runs on a thread-pool thread when the idle interval passes. It resets the display to the full
''' duration before raising the reset, because after the deadline CalculateRemainingTime no longer
''' writes the text.
''' </summary>
Public Sub ResetTimerElapsed()

    Application.Current.Dispatcher.Invoke(Sub()
                                              Dim idleResetDuration As Integer = CInt(userControl.GetValue(DurationUntilIdleResetProperty))
                                              Dim remainingTimeStr = TimeSpan.FromSeconds(idleResetDuration).ToString("mm\:ss")

                                              userControl.SetValue(RemainingTimeUntilIdleResetProperty, remainingTimeStr)
                                          End Sub)

    ResetTargetGridToResetSchema()
End Sub
''' <summary>
''' Fires on every periodic interval whether or not the user is active. It does not touch the idle
''' timer or countdown.
''' </summary>
Public Sub RegularResetTimerElapsed()
    ResetTargetGridToResetSchema()
End Sub
''' <summary>
''' Tick handler of the dispatcher timer, running on the UI thread once per second.
''' </summary>
Public Sub RemainingTimeTimerElapsed()
    CalculateRemainingTime()
End Sub
''' <summary>
''' Each input handler below restarts the idle countdown only when DoIdleReset is nonzero. Preview
''' events tunnel, so they see input aimed at the inner content before any child handles it.
''' </summary>
Private Sub Control_PreviewMouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
    If Not CheckIfIdleResetActive() Then Exit Sub
    ResetAndStartIdleTimer()
End Sub
Private Sub Control_PreviewTouchDown(sender As Object, e As Input.TouchEventArgs)
    If Not CheckIfIdleResetActive() Then Exit Sub
    ResetAndStartIdleTimer()
End Sub
Private Sub Control_PreviewStylusDown(sender As Object, e As Input.StylusDownEventArgs)
    If Not CheckIfIdleResetActive() Then Exit Sub
    ResetAndStartIdleTimer()
End Sub
Private Sub Control_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
    If Not CheckIfIdleResetActive() Then Exit Sub
    ResetAndStartIdleTimer()
End Sub
''' <summary>
''' Both null checks are needed because Control_Loaded creates the timers and Control_Unloaded
''' clears the dispatcher timer, and input can arrive outside that window.
''' </summary>
Private Sub ResetAndStartIdleTimer()
    Try

        If Not _IdleResetTimer Is Nothing Then
            If Not _DispatchTimer Is Nothing Then


                ' Stopping and starting both timers together keeps the visible countdown aligned
                ' with the moment the idle timer will fire.
                _IdleResetTimer.Stop()
                _DispatchTimer.Stop()

                ' The deadline is computed from the current property value, so a changed
                ' DurationUntilIdleReset affects the display even though the timer interval stays
                ' the one set at load.
                Application.Current.Dispatcher.Invoke(Sub()

                                                          Dim idleResetDuration As Integer = CInt(userControl.GetValue(DurationUntilIdleResetProperty))
                                                          _DateTimeForIdleElapse = Date.Now + TimeSpan.FromSeconds(idleResetDuration)

                                                      End Sub)

                _IdleResetTimer.Start()
                _DispatchTimer.Start()
                ' Updates the display right away instead of waiting up to a second for the first
                ' tick. A few milliseconds have passed by then, so 300 seconds usually shows as
                ' "04:59", because ss truncates fractions.
                CalculateRemainingTime()
            End If
        End If

    Catch ex As Exception
        Logging.LogError(ex)
    End Try
End Sub

''' <summary>
''' Invoke blocks the calling timer thread until stResetXAML handlers finish on the UI thread, so
''' subscribers run on the UI thread and can change the visual tree.
''' </summary>
Private Sub ResetTargetGridToResetSchema()
    Application.Current.Dispatcher.Invoke(Sub()
                                              Dim targetGridName As String = userControl.GetValue(TargetGridProperty).ToString
                                              Dim schemaName As String = userControl.GetValue(ResetSchemaNameProperty).ToString
                                              RaiseEvent stResetXAML(Me, New SimonButtonClickData(schemaName, targetGridName, Nothing))
                                          End Sub)

End Sub

''' <summary>
''' Invoke is synchronous, so the value read on the UI thread is already stored in the local when
''' the comparison below runs. The initial 1 only matters if that read throws.
''' </summary>
Private Function CheckIfIdleResetActive() As Boolean
    Dim isIdleResetActive As Integer = 1
    Application.Current.Dispatcher.Invoke(Sub()
                                              isIdleResetActive = CInt(userControl.GetValue(DoIdleResetProperty))
                                          End Sub)

    If isIdleResetActive = 0 Then
        Return False
    Else
        Return True
    End If
End Function

''' <summary>
''' Once the deadline has passed, ticks leave the text unchanged until ResetTimerElapsed writes the
''' full duration. For example, deadline 12:05:00 and now 12:01:30.4 give 210.4 seconds, which
''' displays as "03:30".
''' </summary>
Private Sub CalculateRemainingTime()
    If _DateTimeForIdleElapse > Date.Now Then
        Dim remaining = TimeSpan.FromSeconds((_DateTimeForIdleElapse - Date.Now).TotalSeconds)
        _TimeRemainingString = remaining.ToString("mm\:ss")

        ' Called both from the tick handler and from ResetAndStartIdleTimer. Invoke on the timer's
        ' own dispatcher runs inline when already on the UI thread.
        _DispatchTimer.Dispatcher.Invoke(Sub()
                                             userControl.SetValue(RemainingTimeUntilIdleResetProperty, _TimeRemainingString)
                                         End Sub)

    End If
End Sub

''' <summary>
''' Scrolling counts as activity, so reading long inner content without tapping still postpones the
''' idle reset.
''' </summary>
Private Sub Control_ScrollViewer_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)
    If Not CheckIfIdleResetActive() Then Exit Sub
    ResetAndStartIdleTimer()
End Sub
End Class
