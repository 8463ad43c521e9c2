' A press-and-hold button that writes one string to a set of data configurations when pressed and
' another when released. A mouse or touch press calls DoAction with isMouseUp False and sends
' MouseDownValue. The matching left button up, or the pointer leaving while still pressed, calls
' DoAction with True and sends MouseUpValue. The handlers share two flags: _JogPressed pairs each
' sent press with a single release, and _DownEventIsHandled keeps a touch from being handled
' twice. Target keys come from TargetDataKonfigs, split on "|", and each key found in the cache's
' NewDKCacheDictionary is posted through the cache's websocket sender.
Imports System.Windows
Imports System.Windows.Input
Imports System.ComponentModel
Imports SiMon_Classes
Imports SiMon_Common


Public Class simonJogButton
    Inherits SimonControlBase


    'MOUSEUPVALUE
    Public Shared ReadOnly MouseUpValueProperty As DependencyProperty = DependencyProperty.Register("MouseUpValue", GetType(String), GetType(simonJogButton),
                                                                                New FrameworkPropertyMetadata(
                                                                                "", FrameworkPropertyMetadataOptions.AffectsRender,
                                                                                 New PropertyChangedCallback(AddressOf MouseUpValueChanged)))

    ''' <summary>
    ''' The string posted to every configured key on release, or when the pointer leaves while the
    ''' button is held; it defaults to an empty string, which is posted as it is.
    ''' </summary>
    Public Property MouseUpValue() As String
        Get
            Return DirectCast(GetValue(MouseUpValueProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(MouseUpValueProperty, value)
        End Set
    End Property

    Private Shared Sub MouseUpValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    'MOUSEDOWNVALUE
    Public Shared ReadOnly MouseDownValueProperty As DependencyProperty = DependencyProperty.Register("MouseDownValue", GetType(String), GetType(simonJogButton),
                                                                                New FrameworkPropertyMetadata(
                                                                                "",
                                                                                 FrameworkPropertyMetadataOptions.AffectsRender,
                                                                                 New PropertyChangedCallback(AddressOf MouseDownValueChanged)))

    ''' <summary>
    ''' The string posted to every configured key when the button is pressed by mouse or touch; it
    ''' defaults to an empty string.
    ''' </summary>
    Public Property MouseDownValue() As String
        Get
            Return DirectCast(GetValue(MouseDownValueProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(MouseDownValueProperty, value)
        End Set
    End Property

    Private Shared Sub MouseDownValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    'DOACTIVITYLOG
    Public Shared ReadOnly DoActivityLogProperty As DependencyProperty = DependencyProperty.Register("DoActivityLog", GetType(Integer), GetType(simonJogButton),
                                                                                New FrameworkPropertyMetadata(
                                                                                 0,
                                                                                 FrameworkPropertyMetadataOptions.AffectsRender,
                                                                                 New PropertyChangedCallback(AddressOf DoActivityLogChanged)))

    ''' <summary>
    ''' Only the value 1 makes DoAction write an activity log entry before each post; the default 0
    ''' and any other number skip logging.
    ''' </summary>
    Public Property DoActivityLog() As Integer
        Get
            Return DirectCast(GetValue(DoActivityLogProperty), Integer)
        End Get
        Set(ByVal value As Integer)
            SetValue(DoActivityLogProperty, value)
        End Set
    End Property

    Private Shared Sub DoActivityLogChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    'TargetDataKonfigs
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty = DependencyProperty.Register("TargetDataKonfigs", GetType(String), GetType(simonJogButton),
                                                                                New FrameworkPropertyMetadata(
                                                                                "",
                                                                                 FrameworkPropertyMetadataOptions.AffectsRender,
                                                                                 New PropertyChangedCallback(AddressOf TargetDataKonfigChanged)))


    Public Sub New()


        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.


    End Sub

    ''' <summary>
    ''' A pipe-separated list of data configuration keys, such as "A|B". DoAction reads it into
    ''' DKsAsList on first use, and the Ctrl info popup reads the raw text.
    ''' </summary>
    Public Property TargetDataKonfigs() As String
        Get
            Return DirectCast(GetValue(TargetDataKonfigProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property

    Private Shared Sub TargetDataKonfigChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Set once a press has gone through DoAction, so only the first of mouse up or mouse leave
    ''' sends the release value; that handler then clears it.
    ''' </summary>
    Private _JogPressed As Boolean = False
    ''' <summary>
    ''' Set by a touch press so that the mouse-down WPF promotes from the same touch does not send
    ''' the press value a second time; cleared on every left button up.
    ''' </summary>
    Private _DownEventIsHandled As Boolean = False
    ''' <summary>
    ''' Filled from TargetDataKonfigs only while it is empty, then reused on later actions.
    ''' </summary>
    Public DKsAsList As New List(Of String)

    'Das Anklicken des JogButtons (LeftMouseUp)
    Private Sub DoAction(isMouseUp As Boolean)

        Console.WriteLine("JogDoAction: isMUp: " & isMouseUp.ToString)
        Dim c As clsCache = CacheInstance
        Dim websocketSender As IViewerWebsocketSender = c.WebsocketSender

        Try

            ' Parsed lazily with RemoveEmptyEntries, so "A||B|" gives ["A", "B"]; an empty
            ' property leaves the list empty, and parsing is tried again on the next action.
            If DKsAsList.Count = 0 Then 'Konvertierung beim ersten Mal
                DKsAsList =
                TargetDataKonfigs.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries).ToList
            End If

            ' With Ctrl held, a press shows the target keys in a popup at the pointer instead of
            ' posting anything; releases never take this branch.
            If Not isMouseUp AndAlso (Input.Keyboard.IsKeyDown(Key.LeftCtrl) OrElse
               Input.Keyboard.IsKeyDown(Key.RightCtrl)) Then

                'Info Realtime
                Dim infoDK As String() = userControl.GetValue(TargetDataKonfigProperty).ToString.Split("|")

                ' Built from the property with a plain Split, so empty segments are kept and show
                ' up as blank "DataKonfig: " lines.
                Dim sb As New Text.StringBuilder
                For Each info As String In infoDK
                    sb.Append("DataKonfig: ").AppendLine(info)
                Next

                Dim info2 As String = sb.ToString

                ' Converts the pointer position from control coordinates to screen coordinates so
                ' the popup opens where the user clicked.
                Dim point As Point = PointToScreen(Input.Mouse.GetPosition(Me))
                ShowSimonInfoWithText(info2, point)
                Exit Sub
            End If


            Dim value As String = ""

            ' A release sends MouseUpValue and a press sends MouseDownValue; the same string goes
            ' to every key in the list.
            If isMouseUp Then
                value = MouseUpValue
            Else
                value = MouseDownValue
            End If

            'Loop through all DK's
            For Each DK As String In DKsAsList

                Dim DKObj As clsDataKonfig = Nothing


                ' Keys with no entry in NewDKCacheDictionary are skipped without a message, and
                ' nothing is posted for them.
                If CacheInstance.NewDKCacheDictionary.TryGetValue(DK, DKObj) Then

                    If Me.DoActivityLog = 1 Then
                        ' Logged before the post, with the configuration's current LastValue as
                        ' the old value and the string about to be sent as the new one.
                        CacheInstance.DoActivityLogDKChange(DKObj.sName, DKObj.LastValue, value, "")
                    End If

                    'SEND VALUE TO WEBSOCKET
                    websocketSender.PostDKToWebsocket(DKObj, value.ToString, "")


                End If

            Next
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    Private Sub UserControl_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Try
            ' A release is only sent after a press went through DoAction, so a button up with no
            ' press before it sends nothing.
            If _JogPressed = True Then
                DoAction(True)
                _JogPressed = False
            End If
            ' Cleared on every left button up so that the next mouse press is handled normally
            ' after a touch.
            _DownEventIsHandled = False
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub userControl_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Try
            ' Skips the mouse-down that WPF raises from a touch already handled in
            ' userControl_TouchDown.
            If _DownEventIsHandled = True Then
                Exit Sub
            End If
            DoAction(False)
            _JogPressed = True
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dragging off the button while holding it counts as a release: MouseUpValue is sent once and
    ''' _JogPressed is cleared, so the later button up sends nothing.
    ''' </summary>
    Private Sub userControl_MouseLeave(sender As Object, e As MouseEventArgs)
        Try
            If _JogPressed = True Then
                DoAction(True)
                _JogPressed = False
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Has no Try of its own; exceptions inside DoAction are caught and logged there.
    ''' </summary>
    Private Sub userControl_TouchDown(sender As Object, e As TouchEventArgs)
        DoAction(False)
        _JogPressed = True
        _DownEventIsHandled = True
    End Sub

End Class
