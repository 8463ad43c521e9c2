' A draggable, resizable dashboard tile that wraps arbitrary content with a header and a settings
' panel. The settings constructor binds the tile to its clsDashboardItemSetting: it positions the
' tile through a margin taken from PosX and PosY, creates the options control from the same
' settings and makes the settings object the DataContext for bindings. Mouse presses on the header
' and resizer are re-raised as the tile's own events, and close requests go out as WantsToClose.
' Display state is held in dependency properties and in plain properties that raise
' PropertyChanged.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports PelroVan.WPF.Business

''' <summary>
''' Child content written inside the tile in XAML is assigned to InnerContent.
''' </summary>
<ContentProperty("InnerContent")>
Public Class simonDashboardItem
    Inherits SimonControlBase

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(settings As clsDashboardItemSetting, content As Object)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        Me.Settings = settings
        Me.SettingsControl = New simonDashboardItemOptions(settings)

        Me.InnerContent = content

        ' Margin in der Bindung oder Konstruktor setzen
        MyBase.Margin = New System.Windows.Thickness(settings.PosX, settings.PosY, 0, 0)
        ' Verbindung zwischen Settings und Item herstellen, so dass sich die Eigenschaften im Designer aktualisieren (Z-Achse, Byndings etc.)
        MyBase.DataContext = settings
    End Sub

    Private Sub Header_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Re-raised with the tile as sender, so handlers get the tile itself instead of the inner
        ' header element.
        RaiseEvent HeaderMouseDown(Me, e)
    End Sub

    Public Event HeaderMouseDown As MouseButtonEventHandler

    Private Sub Resizer_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Same forwarding for the resize handle, again with the tile as sender.
        RaiseEvent ResizerMouseDown(Me, e)
    End Sub

    Public Event ResizerMouseDown As MouseButtonEventHandler

    Private Sub RaiseWantsToClose()
        RaiseEvent WantsToClose(Me, EventArgs.Empty)
    End Sub
    Public Event WantsToClose As EventHandler

#Region "Dependency properties"
    ''' <summary>
    ''' Defaults to an empty string; AffectsRender triggers a re-render whenever the header text
    ''' changes.
    ''' </summary>
    Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.Register("Header", GetType(String), GetType(simonDashboardItem), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf HeaderChanged))
    Public Property Header As String
        Get
            Return DirectCast(GetValue(HeaderProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(HeaderProperty, value)
        End Set
    End Property

    Private Shared Sub HeaderChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Hier kann optional Logik für Header-Änderungen stehen
    End Sub

    Public Shared ReadOnly IconProperty As DependencyProperty = DependencyProperty.Register("Icon", GetType(Control), GetType(simonDashboardItem), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf IconChanged))
    Public Property Icon As Control
        Get
            Return GetValue(IconProperty)
        End Get
        Set(ByVal value As Control)
            SetValue(IconProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Forwards a changed Icon dependency property as a PropertyChanged notification, so bindings
    ''' that listen for "Icon" are updated too.
    ''' </summary>
    Private Shared Sub IconChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d IsNot Nothing AndAlso TypeOf d Is simonDashboardItem Then
            Dim _ctrl As simonDashboardItem = CType(d, simonDashboardItem)
            _ctrl.RaisePropertyChanged("Icon")
        End If
    End Sub

    Public Shared ReadOnly InnerContentProperty As DependencyProperty = DependencyProperty.Register("InnerContent", GetType(Object), GetType(simonDashboardItem))
    Public Property InnerContent As Object
        Get
            Return (GetValue(InnerContentProperty))
        End Get
        Set(ByVal value As Object)
            SetValue(InnerContentProperty, value)
        End Set
    End Property

#End Region

#Region "RaisePropChanged"
    Public Property HeaderVisible As Boolean
        Get
            Return _HeaderVisible
        End Get
        Set(value As Boolean)
            _HeaderVisible = value
            RaisePropertyChanged("HeaderVisible")
        End Set
    End Property
    Private _HeaderVisible As Boolean

    Public Property SettingsVisible As Boolean
        Get
            Return _SettingsVisible
        End Get
        Set(value As Boolean)
            _SettingsVisible = value
            RaisePropertyChanged("SettingsVisible")
        End Set
    End Property
    Private _SettingsVisible As Boolean

    Public Property Settings As clsDashboardItemSetting
        Get
            Return _Settings
        End Get
        Set(value As clsDashboardItemSetting)
            _Settings = value
            RaisePropertyChanged("Settings")
        End Set
    End Property
    Private _Settings As clsDashboardItemSetting

    Public Property SettingsControl As UserControl
        Get
            Return _SettingsControl
        End Get
        Set(value As UserControl)
            _SettingsControl = value
            RaisePropertyChanged("SettingsControl")
        End Set
    End Property
    Private _SettingsControl As UserControl

    Public Property BackgroundColorString As String
        Get
            Return _BackgroundColorString
        End Get
        Set(value As String)
            _BackgroundColorString = value
            RaisePropertyChanged("BackgroundColorString")
        End Set
    End Property
    Private _BackgroundColorString As String

    ''' <summary>
    ''' Setting the color also updates the matching brush and hex string, so three change
    ''' notifications fire: brush, string, then color.
    ''' </summary>
    Public Property BackgroundColor As System.Windows.Media.Color
        Get
            Return _BackgroundColor
        End Get
        Set(value As System.Windows.Media.Color)
            _BackgroundColor = value
            Me.BackgroundColorBrush = PelroVan.WPF.Business.ColorParser.ColorToSolidColorBrush(value)
            Me.BackgroundColorString = PelroVan.WPF.Business.ColorParser.ParseColorToHex(value)
            RaisePropertyChanged("BackgroundColor")
        End Set
    End Property
    Private _BackgroundColor As System.Windows.Media.Color

    ''' <summary>
    ''' Background color as solid color brush
    ''' </summary>
    ''' <returns></returns>
    Public Property BackgroundColorBrush As System.Windows.Media.SolidColorBrush
        Get
            Return _BackgroundColorBrush
        End Get
        Set(value As System.Windows.Media.SolidColorBrush)
            _BackgroundColorBrush = value
            RaisePropertyChanged("BackgroundColorBrush")
        End Set
    End Property
    Private _BackgroundColorBrush As System.Windows.Media.SolidColorBrush

#End Region

End Class
