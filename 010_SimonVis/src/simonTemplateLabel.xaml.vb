' Implements a templated label that shows a caption, a value and a unit through three named
' TextBlock template parts, each fed by a string dependency property. A separate Visibility
' dependency property exists for each of the three parts. A change to Value calls the base class's
' RaiseAnimationEvent. Holding Ctrl while releasing the left mouse button reads the clsDataKonfig
' from DataContext, builds a multi-line description of its fields, and passes it to
' ShowSimonInfoWithText at the cursor's screen position.
Imports SiMon_Classes
Imports SiMon_Languages
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.ComponentModel.TypeConverter

''' <summary>
''' Interaction logic for simonTemplateLabel.xaml
''' how to bind the template in source, see:
''' https://www.codeproject.com/Articles/26288/Simplify-your-bindings-with-RelativeSource-findanc
''' </summary>
<TemplatePart(Name:="PART_BezeichnungTextBlock", Type:=GetType(TextBlock))>
<TemplatePart(Name:="PART_ValueTextBlock", Type:=GetType(TextBlock))>
<TemplatePart(Name:="PART_EinheitTextBlock", Type:=GetType(TextBlock))>
Public Class simonTemplateLabel
    Inherits SimonControlBase

#Region "Template"
    ''' <summary>
    ''' These three fields are filled only in OnApplyTemplate, so they stay Nothing before the
    ''' template is applied and also when the template has no element with the matching name.
    ''' </summary>
    Private _BezeichnungTextBlock As Controls.TextBlock
    Private _ValueTextBlock As Controls.TextBlock
    Private _EinheitTextBlock As Controls.TextBlock

    ''' <summary>
    ''' WPF calls this each time a template is applied, so the part references are looked up again
    ''' after a template swap; the base call runs first.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        _BezeichnungTextBlock = CType(Template.FindName("PART_BezeichnungTextBlock", Me), Controls.TextBlock)
        _ValueTextBlock = CType(Template.FindName("PART_ValueTextBlock", Me), Controls.TextBlock)
        _EinheitTextBlock = CType(Template.FindName("PART_EinheitTextBlock", Me), Controls.TextBlock)
    End Sub


#End Region ' Template
#Region "Events"

#End Region

    'Neue Dependency Properties:
    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register(NameOf(Value), GetType(String), GetType(simonTemplateLabel), New FrameworkPropertyMetadata("DEFAULTVALUE", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ValueChanged))
    ''' <summary>
    ''' The unit and the caption use the literal text DEFAULTVALUE as their default, the same as
    ''' Value, until they are set or bound.
    ''' </summary>
    Public Shared ReadOnly EinheitValueProperty As DependencyProperty = DependencyProperty.Register(NameOf(EinheitValue), GetType(String), GetType(simonTemplateLabel), New FrameworkPropertyMetadata("DEFAULTVALUE", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf EinheitValueChanged))
    Public Shared ReadOnly BezeichnungValueProperty As DependencyProperty = DependencyProperty.Register(NameOf(BezeichnungValue), GetType(String), GetType(simonTemplateLabel), New FrameworkPropertyMetadata("DEFAULTVALUE", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf BezeichnungValueChanged))
    ''' <summary>
    ''' All three visibility properties start at Collapsed rather than Visible.
    ''' </summary>
    Public Shared ReadOnly BezeichnungVisProperty As DependencyProperty = DependencyProperty.Register(NameOf(BezeichnungVis), GetType(Visibility), GetType(simonTemplateLabel), New FrameworkPropertyMetadata(Visibility.Collapsed, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf BezeichnungVisChanged))
    Public Shared ReadOnly EinheitVisProperty As DependencyProperty = DependencyProperty.Register(NameOf(EinheitVis), GetType(Visibility), GetType(simonTemplateLabel), New FrameworkPropertyMetadata(Visibility.Collapsed, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf EinheitVisChanged))
    Public Shared ReadOnly ValueVisProperty As DependencyProperty = DependencyProperty.Register(NameOf(ValueVis), GetType(Visibility), GetType(simonTemplateLabel), New FrameworkPropertyMetadata(Visibility.Collapsed, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ValueVisChanged))
    ''' <summary>
    ''' TargetDataKonfig defaults to an empty string, and in this class it is read only when
    ''' building the Ctrl-click description.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty = DependencyProperty.Register(NameOf(TargetDataKonfig), GetType(String), GetType(simonTemplateLabel), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TargetDataKonfigChanged))

    Public Property Value As String
        Get
            Return DirectCast(GetValue(ValueProperty), String)
        End Get
        Set(value As String)
            SetValue(ValueProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The cast targets SimonControlBase, not this class, so RaiseAnimationEvent comes from the
    ''' base; it runs on every real change of Value, and a failed cast is logged.
    ''' </summary>
    Private Shared Sub ValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim boxtext As SimonControlBase = CType(d, SimonControlBase)
            boxtext.RaiseAnimationEvent()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub


    Public Property EinheitValue As String
        Get
            Return DirectCast(GetValue(EinheitValueProperty), String)
        End Get
        Set(value As String)
            SetValue(EinheitValueProperty, value)
        End Set
    End Property
    Private Shared Sub EinheitValueChanged(ByVal d As System.Windows.DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    Public Property BezeichnungValue As String
        Get
            Return DirectCast(GetValue(BezeichnungValueProperty), String)
        End Get
        Set(value As String)
            SetValue(BezeichnungValueProperty, value)
        End Set
    End Property
    Private Shared Sub BezeichnungValueChanged(ByVal d As System.Windows.DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' This property is typed as Visibility, so it can be bound directly to an element's Visibility
    ''' without a converter.
    ''' </summary>
    Public Property BezeichnungVis As Visibility
        Get
            Return DirectCast(GetValue(BezeichnungVisProperty), Visibility)
        End Get
        Set(value As Visibility)
            SetValue(BezeichnungVisProperty, value)
        End Set
    End Property

    Private Shared Sub BezeichnungVisChanged(ByVal d As System.Windows.DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub
    Public Property EinheitVis As Visibility
        Get
            Return DirectCast(GetValue(EinheitVisProperty), Visibility)
        End Get
        Set(value As Visibility)
            SetValue(EinheitVisProperty, value)
        End Set
    End Property

    Private Shared Sub EinheitVisChanged(ByVal d As System.Windows.DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub
    Public Property ValueVis As Visibility
        Get
            Return DirectCast(GetValue(ValueVisProperty), Visibility)
        End Get
        Set(value As Visibility)
            SetValue(ValueVisProperty, value)
        End Set
    End Property

    Private Shared Sub ValueVisChanged(ByVal d As System.Windows.DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub
    Public Property TargetDataKonfig As String
        Get
            Return DirectCast(GetValue(TargetDataKonfigProperty), String)
        End Get
        Set(value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property

    Private Shared Sub TargetDataKonfigChanged(ByVal d As System.Windows.DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    Public Sub BindThis()
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

#Region "Events"
    ''' <summary>
    ''' The handler is attached to the control's own MouseLeftButtonUp, and it acts only when Ctrl
    ''' is held; a plain click does nothing here.
    ''' </summary>
    Private Sub UserControl_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles MyBase.MouseLeftButtonUp
        Try
            If (Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl)) Then
                Dim description As String = ""
                ' DataContext is converted implicitly to clsDataKonfig. A DataContext of another
                ' type throws InvalidCastException, and a Nothing DataContext throws
                ' NullReferenceException at the first member access below. Both are logged in the
                ' Catch and no popup appears.
                Dim oDKT As clsDataKonfig = DataContext
                ' Lines are appended in a fixed order. Most labels come from the localized
                ' resources, while DataKonfig, Bez, Min, Max and onlyonchange are literal text.
                description = "DataKonfig: " & TargetDataKonfig
                description = description & Environment.NewLine & "Bez: " & oDKT.bez
                description = description & Environment.NewLine & SiMon_Languages.Resources.date & ": " & oDKT.Datum
                description = description & Environment.NewLine & SiMon_Languages.Resources.value & ": " & oDKT.LastValue
                description = description & Environment.NewLine & SiMon_Languages.Resources.history & ": " & oDKT.history
                description = description & Environment.NewLine & SiMon_Languages.Resources.value_type & ": " & oDKT.valuetyp.ToString
                ' The course, unit and time-period lines join label and value with a space instead
                ' of ": ".
                description = description & Environment.NewLine & SiMon_Languages.Resources.course & " " & oDKT.course
                description = description & Environment.NewLine & SiMon_Languages.Resources.unit & " " & oDKT.Einheit
                description = description & Environment.NewLine & "Min: " & oDKT.minValue
                description = description & Environment.NewLine & "Max: " & oDKT.maxValue
                description = description & Environment.NewLine & "onlyonchange: " & oDKT.onlyOnChange.ToString
                description = description & Environment.NewLine & SiMon_Languages.Resources.time_period & " " & oDKT.timePeriod.ToString
                ' Mouse.GetPosition gives the point relative to this control, and PointToScreen
                ' maps it to screen coordinates. For example, a click at (10,5) in a control whose
                ' top-left is at screen (200,300) gives (210,305) at 100% scaling.
                Dim sp As Point = PointToScreen(Mouse.GetPosition(Me))
                ShowSimonInfoWithText(description, sp)
            End If
        Catch ex As Exception
            Logging.LogError(ex)

        End Try
    End Sub


#End Region
End Class
