' A display control for one data configuration, with dependency properties for the value text, the
' Einheit text and the Bezeichnung text, plus a visibility for each part. Every property is
' registered with AffectsRender, so any change triggers a re-render. The string properties start
' as "DEFAULTVALUE" and the visibilities start as Collapsed, so nothing shows until bindings or
' setters supply real content. A change of Value is passed on to the base class animation event
' through ValueChanged. Holding Ctrl while releasing the left mouse button opens a popup listing
' the details of the clsDataKonfig held in DataContext.
Imports System.Windows
Imports System.Windows.Controls
Imports SiMon_Classes
Imports SiMon_Common

Partial Public Class simonLabel
    Inherits SimonControlBase


    'VALUE
    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(String), GetType(simonLabel),
                                                                                new FrameworkPropertyMetadata(
                                                                                "DEFAULTVALUE",
                                                                                 FrameworkPropertyMetadataOptions.AffectsRender,
                                                                                 New PropertyChangedCallback(AddressOf ValueChanged)))

    ''' <summary>
    ''' The displayed value text. Assigning a different string calls ValueChanged; assigning the
    ''' current value again does not, because WPF only fires the callback on an actual change.
    ''' </summary>
    Public Property Value() As String
        Get
            Return DirectCast(GetValue(ValueProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Private Shared Sub ValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' assuming d is of type SimonControlBase
            Dim simonControl As SimonControlBase = CType(d, SimonControlBase)
            ' d is the simonLabel whose Value changed, and it derives from SimonControlBase, so
            ' the cast succeeds and the base class raises its animation event once for each new
            ' value.
            simonControl.RaiseAnimationEvent()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    'EINHEITVALUE
    Public Shared ReadOnly EinheitValueProperty As DependencyProperty = DependencyProperty.Register("EinheitValue", GetType(String), GetType(simonLabel),
                                                                                New FrameworkPropertyMetadata(
                                                                                "DEFAULTVALUE",
                                                                                 FrameworkPropertyMetadataOptions.AffectsRender,
                                                                                 New PropertyChangedCallback(AddressOf EinheitValueChanged)))

    ''' <summary>
    ''' The Einheit text shown next to the value; like every string property here, it reads
    ''' "DEFAULTVALUE" until it is set or bound.
    ''' </summary>
    Public Property EinheitValue() As String
        Get
            Return DirectCast(GetValue(EinheitValueProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(EinheitValueProperty, value)
        End Set
    End Property

    Private Shared Sub EinheitValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    'BEZEICHNUNGVALUE
    Public Shared ReadOnly BezeichnungValueProperty As DependencyProperty = DependencyProperty.Register("BezeichnungValue", GetType(String), GetType(simonLabel),
                                                                                New FrameworkPropertyMetadata(
                                                                                "DEFAULTVALUE",
                                                                                 FrameworkPropertyMetadataOptions.AffectsRender,
                                                                                 New PropertyChangedCallback(AddressOf BezeichnungValueChanged)))

    ''' <summary>
    ''' The Bezeichnung text of the label; it stays "DEFAULTVALUE" until it is set or bound, and it
    ''' is hidden by default through BezeichnungVis.
    ''' </summary>
    Public Property BezeichnungValue() As String
        Get
            Return DirectCast(GetValue(BezeichnungValueProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(BezeichnungValueProperty, value)
        End Set
    End Property

    Private Shared Sub BezeichnungValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    'BEZEICHNUNGVIS
    Public Shared ReadOnly BezeichnungVisProperty As DependencyProperty = DependencyProperty.Register("BezeichnungVis", GetType(Visibility), GetType(simonLabel),
                                                                                new FrameworkPropertyMetadata(
                                                                                Visibility.Collapsed,
                                                                                 FrameworkPropertyMetadataOptions.AffectsRender,
                                                                                 New PropertyChangedCallback(AddressOf BezeichnungVisChanged)))

    ''' <summary>
    ''' The visibility of the Bezeichnung part. It is Collapsed by default, so that part takes no
    ''' layout space until it is set to Visible.
    ''' </summary>
    Public Property BezeichnungVis() As Visibility
        Get
            Return DirectCast(GetValue(BezeichnungVisProperty), Visibility)
        End Get
        Set(ByVal value As Visibility)
            SetValue(BezeichnungVisProperty, value)
        End Set
    End Property

    Private Shared Sub BezeichnungVisChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    'EINHEITVIS
    Public Shared ReadOnly EinheitVisProperty As DependencyProperty = DependencyProperty.Register("EinheitVis", GetType(Visibility), GetType(simonLabel),
                                                                                New FrameworkPropertyMetadata(
                                                                                Visibility.Collapsed,
                                                                                 FrameworkPropertyMetadataOptions.AffectsRender,
                                                                                 New PropertyChangedCallback(AddressOf EinheitVisChanged)))

    ''' <summary>
    ''' The visibility of the Einheit part. It is Collapsed by default, so a label shows no Einheit
    ''' text unless this is switched on.
    ''' </summary>
    Public Property EinheitVis() As Visibility
        Get
            Return DirectCast(GetValue(EinheitVisProperty), Visibility)
        End Get
        Set(ByVal value As Visibility)
            SetValue(EinheitVisProperty, value)
        End Set
    End Property

    Private Shared Sub EinheitVisChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly ValueVisProperty As DependencyProperty = DependencyProperty.Register("ValueVis", GetType(Visibility), GetType(simonLabel),
                                                                                New FrameworkPropertyMetadata(
                                                                                Visibility.Collapsed,
                                                                                 FrameworkPropertyMetadataOptions.AffectsRender,
                                                                                 New PropertyChangedCallback(AddressOf ValueVisChanged)))

    ''' <summary>
    ''' The visibility of the value text itself. It is also Collapsed by default, so a freshly
    ''' created label shows nothing until at least one visibility is set.
    ''' </summary>
    Public Property ValueVis() As Visibility
        Get
            Return DirectCast(GetValue(ValueVisProperty), Visibility)
        End Get
        Set(ByVal value As Visibility)
            SetValue(ValueVisProperty, value)
        End Set
    End Property

    Private Shared Sub ValueVisChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    'TargetDataKonfig
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty = DependencyProperty.Register("TargetDataKonfig", GetType(String), GetType(simonLabel),
                                                                                new FrameworkPropertyMetadata(
                                                                                "",
                                                                                 FrameworkPropertyMetadataOptions.AffectsRender,
                                                                                 New PropertyChangedCallback(AddressOf TargetDataKonfigChanged)))

    ''' <summary>
    ''' The key of the data configuration this label represents; here it is read only as the heading
    ''' line of the Ctrl info popup, while the listed details come from DataContext.
    ''' </summary>
    Public Property TargetDataKonfig() As String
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
    ''' Handles left button up on the root element named userControl; without a Ctrl key held, the
    ''' handler does nothing.
    ''' </summary>
    Private Sub userControl_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles userControl.MouseLeftButtonUp
        Try

            ' Or evaluates both key checks, and either Ctrl key is enough to open the popup.
            If Input.Keyboard.IsKeyDown(Input.Key.LeftCtrl) = True Or Input.Keyboard.IsKeyDown(Input.Key.RightCtrl) = True Then

                'Info Realtime
                Dim info As String = ""

                ' DataContext must hold a clsDataKonfig. Any other type makes CType throw, and
                ' Nothing makes the first member access below throw; in both cases the exception
                ' is logged and no popup appears.
                Dim DK As clsDataKonfig = CType(Me.DataContext, clsDataKonfig)

                ' The popup text is built one field per line, joined with Environment.NewLine, and
                ' starts with the key from TargetDataKonfig.
                info = "DataKonfig: " & Me.TargetDataKonfig

                info = info & Environment.NewLine & "Bez: " & DK.bez
                ' The captions for date, value, history, value type, course, unit and time period
                ' come from SiMon_Languages.Resources, so they follow the current UI culture; Bez,
                ' Min, Max and onlyonchange are fixed text.
                info = info & Environment.NewLine & SiMon_Languages.Resources.date & ": " & DK.Datum
                info = info & Environment.NewLine & SiMon_Languages.Resources.value & ": " & DK.LastValue
                info = info & Environment.NewLine & SiMon_Languages.Resources.history & ": " & DK.history
                info = info & Environment.NewLine & SiMon_Languages.Resources.value_type & ": " & DK.valuetyp.ToString
                info = info & Environment.NewLine & SiMon_Languages.Resources.course & " " & DK.course
                info = info & Environment.NewLine & SiMon_Languages.Resources.unit & " " & DK.Einheit

                info = info & Environment.NewLine & "Min: " & DK.minValue
                info = info & Environment.NewLine & "Max: " & DK.maxValue

                ' onlyOnChange and timePeriod are converted with an explicit ToString, while the
                ' other fields rely on the & operator to turn them into text.
                info = info & Environment.NewLine & "onlyonchange: " & DK.onlyOnChange.ToString
                info = info & Environment.NewLine & SiMon_Languages.Resources.time_period & " " & DK.timePeriod.ToString

                ' The popup opens at the pointer's screen position, converted from coordinates
                ' relative to this control, the same way as in the jog button's info popup.
                Dim point As Point = PointToScreen(Input.Mouse.GetPosition(Me))
                ShowSimonInfoWithText(info, point)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


End Class
