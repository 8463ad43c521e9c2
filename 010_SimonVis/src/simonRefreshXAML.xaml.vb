' Defines a WPF user control that carries two string dependency properties, DataKonfig and
' RealXAML. When RealXAML takes a new value, its static change callback finds the owning
' simonRefreshXAML instance and calls RaiseRefreshContent. That method wraps the string in a
' RefreshXamlChangeContentEventArgs and raises the RefreshContent event. Subscribers therefore
' receive each new RealXAML value as event data instead of reading the property themselves.
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for simonRefreshXAML.xaml
''' </summary>
Partial Public Class simonRefreshXAML
    Inherits SimonControlBase


    ' Define the DependencyProperty
    Public Shared ReadOnly DataKonfigProperty As DependencyProperty =
    DependencyProperty.Register(NameOf(DataKonfig), GetType(String),
        GetType(simonRefreshXAML), New FrameworkPropertyMetadata("",
            FrameworkPropertyMetadataOptions.AffectsRender, AddressOf DataKonfigChanged))

    Public Event DKPropChanged As DKPropChangedEventHandler
    Public Delegate Sub DKPropChangedEventHandler(ByVal sender As Object, ByVal datakonfig As Object)
    Public Shared Shadows Event UpdateMyContent As UpdateMyContentEventHandler
    Public Delegate Sub UpdateMyContentEventHandler(ByVal d As System.Windows.DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    ''' <summary>
    ''' Subscribers receive Me as the sender and the new RealXAML string inside the event args.
    ''' </summary>
    Public Event RefreshContent As EventHandler(Of RefreshXamlChangeContentEventArgs)

    Sub New()
        InitializeComponent()
    End Sub

#Region "Events"
#End Region

    ''' <summary>
    ''' Storage sits in the dependency property system, so bindings and this wrapper read and write
    ''' the same value; the registered default is an empty string.
    ''' </summary>
    Public Property DataKonfig As String
        Get
            Return DirectCast(GetValue(DataKonfigProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(DataKonfigProperty, value)
        End Set
    End Property

    ' Callback function when DataKonfigProperty changes
    Private Shared Sub DataKonfigChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub
    Private m_DataKonfig As String
    Private m_RealXAML As String
    ' Define the DependencyProperty
    Public Shared ReadOnly RealXAMLProperty As DependencyProperty =
    DependencyProperty.Register(NameOf(RealXAML), GetType(String),
        GetType(simonRefreshXAML), New FrameworkPropertyMetadata("",
            FrameworkPropertyMetadataOptions.AffectsRender, AddressOf RealXAMLChanged))

    ''' <summary>
    ''' Setting this through SetValue runs RealXAMLChanged only when the value actually differs,
    ''' because WPF skips the change callback for equal values.
    ''' </summary>
    Public Property RealXAML As String
        Get
            Return DirectCast(GetValue(RealXAMLProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(RealXAMLProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The callback is shared across all instances, so it must recover the instance from d; any
    ''' other DependencyObject type is ignored.
    ''' </summary>
    Private Shared Sub RealXAMLChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim sc As simonRefreshXAML
            If d Is Nothing Then Exit Sub
            If TypeOf d Is simonRefreshXAML Then
                sc = DirectCast(d, simonRefreshXAML)
            Else
                Exit Sub
            End If
            ' e.NewValue is typed Object and is converted to String here.
            Dim newContent As String = Nothing
            ' Setzen Sie den neuen Inhalt auf die UserControl-Eigenschaft
            newContent = e.NewValue
            ' Handlers run synchronously inside the property change, so an exception thrown by a
            ' subscriber ends up in the Catch below and is logged rather than surfacing to the
            ' caller of SetValue.
            sc.RaiseRefreshContent(newContent)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Friend lets other code in the assembly raise RefreshContent directly, without changing
    ''' RealXAML.
    ''' </summary>
    Friend Sub RaiseRefreshContent(ByVal newContent As String)
        Dim e As New RefreshXamlChangeContentEventArgs(Me, newContent)
        RaiseEvent RefreshContent(Me, e)
    End Sub

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)
        Try
        Catch ex As Exception
        End Try
    End Sub

End Class
