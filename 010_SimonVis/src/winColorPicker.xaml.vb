' Holds a nullable Color as a WPF dependency property and raises PropertyChanged whenever it
' changes, so both dependency-property bindings and INotifyPropertyChanged listeners see the new
' value.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Media

Public Class winColorPicker
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' The default is Colors.Transparent, AffectsRender makes a change re-render the window, and
    ''' ColorChanged turns each change into a PropertyChanged event.
    ''' </summary>
    Public Shared ReadOnly ColorProperty As DependencyProperty =
        DependencyProperty.Register("Color", GetType(Color?), GetType(winColorPicker), New FrameworkPropertyMetadata(Colors.Transparent, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf ColorChanged)))

    Public Property Color() As Color?
        Get
            Return GetValue(ColorProperty)
        End Get
        Set(ByVal value As Color?)
            SetValue(ColorProperty, value)
        End Set
    End Property

    Private Shared Sub ColorChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If d IsNot Nothing AndAlso TypeOf d Is winColorPicker Then
            Dim colorPicker As winColorPicker = d
            ' The name is passed explicitly because CallerMemberName would otherwise supply
            ' "ColorChanged".
            colorPicker.RaisePropertyChanged("Color")
        End If
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        ' The handler is read into a local first so the null check and the call use the same
        ' delegate.
        Dim handler As PropertyChangedEventHandler = PropertyChangedEvent
        If handler IsNot Nothing Then
            handler(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub


End Class
