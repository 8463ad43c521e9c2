' Shows or hides its content depending on a numeric value read from the cache. On Loaded it binds
' VisibilityValue to the LastValue of the entry named by VisibilityDataKonfig. Every change of
' VisibilityValue recomputes VisVal against optional lower and upper bounds held in fields.
' Changing VisibilityFrom or VisibilityTo only re-parses those fields, so the new bounds apply
' from the next value change. Inverted swaps the result, and CollapsedInsteadOfHidden chooses
' which non-visible state is used. A Ctrl+click pops up the configured keys for diagnosis.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ColorPicker.Converters
Imports SiMon_Classes

Public Class simonContainer
    Inherits SimonControlBase
    Public Sub New()
        InitializeComponent()
        AddHandler Me.Loaded, AddressOf simonContainer_Loaded
    End Sub

    ''' <summary>
    ''' UpdateVisibilityContainer writes its result here. The change callback does nothing, so any
    ''' effect comes from whatever reads VisVal.
    ''' </summary>
    Public Shared ReadOnly VisValProperty As DependencyProperty = DependencyProperty.Register("VisVal", GetType(Visibility), GetType(simonContainer), New FrameworkPropertyMetadata(Visibility.Visible, FrameworkPropertyMetadataOptions.AffectsRender, (AddressOf VisValChanged)))
    Public Property VisVal As Visibility
        Get
            Return DirectCast(GetValue(VisValProperty), Visibility)
        End Get
        Set(value As Visibility)
            SetValue(VisValProperty, value)
        End Set
    End Property
    Private Shared Sub VisValChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
    Public Shared ReadOnly VisibilityDataKonfigProperty As DependencyProperty = DependencyProperty.Register("VisibilityDataKonfig", GetType(String), GetType(simonContainer), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, (AddressOf VisibilityDataKonfigChanged)))
    Public Property VisibilityDataKonfig As String
        Get
            Return DirectCast(GetValue(VisibilityDataKonfigProperty), String)
        End Get
        Set(value As String)
            SetValue(VisibilityDataKonfigProperty, value)
        End Set
    End Property
    Private Shared Sub VisibilityDataKonfigChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' Only a trace warning; the binding in simonContainer_Loaded is still created with the
            ' empty name.
            If String.IsNullOrWhiteSpace(CStr(e.NewValue)) = True Then
                Trace.TraceWarning("Empty dk value!")
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
    Public Shared ReadOnly VisibilityValueProperty As DependencyProperty = DependencyProperty.Register("VisibilityValue", GetType(String), GetType(simonContainer), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, (AddressOf VisibilityValueChanged)))
    Public Property VisibilityValue As String
        Get
            Return DirectCast(GetValue(VisibilityValueProperty), String)
        End Get
        Set(value As String)
            SetValue(VisibilityValueProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' This is the single path that recomputes visibility, fired by the binding set up in
    ''' simonContainer_Loaded.
    ''' </summary>
    Private Shared Sub VisibilityValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

            Dim ctrl As simonContainer = DirectCast(d, simonContainer)
            ctrl.UpdateVisibilityContainer()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parsed bounds from VisibilityFrom/VisibilityTo. The IsSet flags tell an absent bound apart
    ''' from a real bound of 0, since both leave the value field at 0.
    ''' </summary>
    Private _VisibilityFromIsSet As Boolean = False
    Private _VisibilityToIsSet As Boolean = False
    Private _VisibilityFromValue As Double = 0
    Private _VisibilityToValue As Double = 0

    Public Shared ReadOnly VisibilityFromProperty As DependencyProperty = DependencyProperty.Register("VisibilityFrom", GetType(String), GetType(simonContainer), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, (AddressOf VisibilityFromChanged)))
    Public Property VisibilityFrom As String
        Get
            Return DirectCast(GetValue(VisibilityFromProperty), String)
        End Get
        Set(value As String)
            SetValue(VisibilityFromProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' A non-string or unparsable value marks the lower bound as absent. The parse uses the viewer
    ''' culture, so the decimal separator follows that culture. No recompute happens here.
    ''' </summary>
    Private Shared Sub VisibilityFromChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim ctrl As simonContainer = DirectCast(d, simonContainer)
            Dim newStr As Object = e.NewValue
            If TypeOf newStr IsNot String Then
                ctrl._VisibilityFromIsSet = False
                ctrl._VisibilityFromValue = 0
                Exit Sub
            End If
            Dim s As String = CStr(newStr)
            Dim d1 As Double = 0
            If modCultureExtensions.TryParseDoubleForViewerCulture(s, d1) = False Then
                ctrl._VisibilityFromIsSet = False
                ctrl._VisibilityFromValue = 0
                Exit Sub
            End If
            ctrl._VisibilityFromIsSet = True
            ctrl._VisibilityFromValue = d1

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly VisibilityToProperty As DependencyProperty = DependencyProperty.Register("VisibilityTo", GetType(String), GetType(simonContainer), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, (AddressOf VisibilityToChanged)))
    Public Property VisibilityTo As String
        Get
            Return DirectCast(GetValue(VisibilityToProperty), String)
        End Get
        Set(value As String)
            SetValue(VisibilityToProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Mirrors VisibilityFromChanged for the upper bound, with the same culture parse and the same
    ''' rule of no recompute.
    ''' </summary>
    Private Shared Sub VisibilityToChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

            Dim ctrl As simonContainer = DirectCast(d, simonContainer)
            Dim newStr As Object = e.NewValue
            If TypeOf newStr IsNot String Then
                ctrl._VisibilityToIsSet = False
                ctrl._VisibilityToValue = 0
                Exit Sub
            End If
            Dim s As String = CStr(newStr)
            Dim d1 As Double = 0
            If modCultureExtensions.TryParseDoubleForViewerCulture(s, d1) = False Then
                ctrl._VisibilityToIsSet = False
                ctrl._VisibilityToValue = 0
                Exit Sub
            End If
            ctrl._VisibilityToIsSet = True
            ctrl._VisibilityToValue = d1
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly CollapsedInsteadOfHiddenProperty As DependencyProperty = DependencyProperty.Register("CollapsedInsteadOfHidden", GetType(Boolean), GetType(simonContainer), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsRender, (AddressOf CollapsedInsteadOfHiddenChanged)))
    Public Property CollapsedInsteadOfHidden As Boolean
        Get
            Return DirectCast(GetValue(CollapsedInsteadOfHiddenProperty), Boolean)
        End Get
        Set(value As Boolean)
            SetValue(CollapsedInsteadOfHiddenProperty, value)
        End Set
    End Property
    Private Shared Sub CollapsedInsteadOfHiddenChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly InvertedProperty As DependencyProperty = DependencyProperty.Register("Inverted", GetType(Boolean), GetType(simonContainer), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsRender, (AddressOf InvertedChanged)))
    Public Property Inverted As Boolean
        Get
            Return DirectCast(GetValue(InvertedProperty), Boolean)
        End Get
        Set(value As Boolean)
            SetValue(InvertedProperty, value)
        End Set
    End Property
    Private Shared Sub InvertedChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only with either Ctrl key held; the popup is placed at the mouse position converted to
    ''' screen coordinates.
    ''' </summary>
    Private Sub userControl_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles userControl.MouseLeftButtonUp
        Try
            If Keyboard.IsKeyDown(Key.LeftCtrl) = True OrElse Keyboard.IsKeyDown(Key.RightCtrl) = True Then
                Dim s As String = ""
                s = "DataKonfig: " + Me.VisibilityDataKonfig
                s &= System.Environment.NewLine & "VisibilityFrom: " + Me.VisibilityFrom
                s &= System.Environment.NewLine & "VisibilityTo: " + Me.VisibilityTo
                Dim position As Point = Me.PointToScreen(Mouse.GetPosition(Me))
                ShowSimonInfoWithText(s, position)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Marking the press handled stops the routed event from bubbling to parent elements.
    ''' </summary>
    Private Sub userControl_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles userControl.MouseLeftButtonDown
        e.Handled = True
    End Sub
    ''' <summary>
    ''' A value that cannot be parsed counts as not visible before inversion. Otherwise the content
    ''' is visible when From &lt;= value &lt;= To, inclusive, and an absent bound is not checked.
    ''' For example, with From=10 and To=20, the values 10 and 20 are visible while 5 and 25 are
    ''' not. With Inverted set, 5 becomes Visible.
    ''' </summary>
    Friend Sub UpdateVisibilityContainer()
        Dim doubleValue As Double = 0
        If modCultureExtensions.TryParseDoubleForViewerCulture(Me.VisibilityValue, doubleValue) = False Then
            VisVal = ApplyInversionIfParameterIsSet(GetCollapsedOrHidden())
            Exit Sub
        End If

        If _VisibilityFromIsSet = False AndAlso _VisibilityToIsSet = False Then
            ' If no VisibleFrom or VisibleTo values are set, the visibility determines whether to show the source value.
            Me.VisVal = ApplyInversionIfParameterIsSet(Visibility.Visible)
        ElseIf _VisibilityFromIsSet = True AndAlso _VisibilityFromValue > doubleValue Then
            ' If a VisibleFrom value is set, and the source value is less, then return the value of Collapsed.
            Me.VisVal = ApplyInversionIfParameterIsSet(GetCollapsedOrHidden())
        ElseIf _VisibilityToIsSet = True AndAlso doubleValue > _VisibilityToValue Then
            ' An upper bound is set and the value exceeds it, so the content is not visible before
            ' inversion.
            Me.VisVal = ApplyInversionIfParameterIsSet(GetCollapsedOrHidden())
        Else
            Me.VisVal = ApplyInversionIfParameterIsSet(Visibility.Visible)
        End If

    End Sub


    ''' <summary>
    ''' In WPF, Collapsed frees the element's layout space, while Hidden keeps the space reserved.
    ''' </summary>
    Private Function GetCollapsedOrHidden()
        Return If(CollapsedInsteadOfHidden = True, Visibility.Collapsed, Visibility.Hidden)
    End Function

    ''' <summary>
    ''' With Inverted set, Visible turns into Collapsed or Hidden according to
    ''' CollapsedInsteadOfHidden, and either non-visible state turns into Visible.
    ''' </summary>
    Private Function ApplyInversionIfParameterIsSet(visibility As Visibility)
        If Me.Inverted = False Then
            Return visibility
        End If

        Return If(visibility = Visibility.Visible, GetCollapsedOrHidden(), Visibility.Visible)
    End Function

    ''' <summary>
    ''' The binding path indexes the inherited DataContext by name; for example,
    ''' VisibilityDataKonfig "Pump1" gives "[Pump1].LastValue". The binding is built only on Loaded,
    ''' so a later change of VisibilityDataKonfig does not rebind until the next Loaded.
    ''' </summary>
    Private Sub simonContainer_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            Dim tDataKonfig As String = Me.VisibilityDataKonfig
            Dim b As String = $"[{tDataKonfig}].LastValue"
            If String.IsNullOrWhiteSpace(tDataKonfig) = True Then
                Trace.TraceWarning($"[SimonContainer] Trying to bind to empty dk: {tDataKonfig}")
            End If
            Me.SetBinding(VisibilityValueProperty, b)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
End Class
