' Hosts a value-viewer dashboard whose layout is stored in the cache as a compressed JSON value.
' On load, and again whenever DashboardIdentifier changes after that, it fetches the dashboard's
' configuration entry, decompresses it and parses it into diagram data. It then binds a newly
' built dashboard view model to the inner DashControl. The _InitDone flag keeps property changes
' that come before the first load from building the dashboard early.
Imports System.Collections.Concurrent
Imports System.Net.NetworkInformation
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.Windows.Interop
Imports SiMon_Classes
Imports SiMon_ValueViewer.Controls.WPF
Imports SiMon_ValueViewer.Library.Models
Imports SiMon_ValueViewer.Library
Imports CommunityToolkit.Mvvm.Messaging
Imports SiMon_ValueViewer.Library.Services
Imports SiMon_ValueViewer.Controls.WPF.Services
Imports SiMon_ValueViewer.Library.Interfaces
Imports SiMon_Common.Services.Notifications
Imports SiMon_ValueViewer.Controls.WPF.ViewModels

Public Class simonValueViewerDash
    Inherits SimonControlBase
    ''' <summary>
    ''' Set only after the first build; until then, identifier changes are left to the load handler.
    ''' </summary>
    Private _InitDone As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)
        InitializeDashboard()
        _InitDone = True
    End Sub

    Private Sub InitializeDashboard()
        Try
            ' The entry is looked up by the identifier with the "xVV_" prefix; if it is missing,
            ' dataString stays empty.
            Dim dkConfig As clsDataKonfig = DataHandler.GetDashboardConfigDKFromCache(CacheInstance, DashboardIdentifier, "xVV_")
            Dim dataString As String = ""
            If Not dkConfig Is Nothing Then dataString = modWebsocket.DecompressString(dkConfig.LastValue)
            Dim data As DiagramData = FileHandler.GetDiagramDataFromJson(dataString)
            Dim messenger As New WeakReferenceMessenger
            Dim languageProvider = New LanguageProvider()
            Dim dashboardElementFactory As DashboardElementFactory = New DashboardElementFactory()
            ' Each call builds a fresh messenger and view model, so a rebuild replaces the
            ' previous DataContext instead of updating it.
            Dim _dashControlModel = New ViewModels.DashControlViewModel(messenger, languageProvider, Nothing, CacheInstance, CacheInstance.WebsocketSender, dashboardElementFactory, True)
            ' If parsing returned Nothing, the new view model is bound without calling
            ' InitializeFromData.
            If Not data Is Nothing Then _dashControlModel.InitializeFromData(data)
            DashControl.DataContext = _dashControlModel
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#Region "Properties"
    Public Shared ReadOnly DashboardIdentifierProperty As DependencyProperty = DependencyProperty.Register("DashboardIdentifier", GetType(String), GetType(simonValueViewerDash), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf DashboardIdentifierChanged)))

    Public Property DashboardIdentifier() As String
        Get
            Return GetValue(DashboardIdentifierProperty)
        End Get
        Set(value As String)
            SetValue(DashboardIdentifierProperty, value)
        End Set
    End Property

    Private Shared Sub DashboardIdentifierChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim control As simonValueViewerDash = TryCast(d, simonValueViewerDash)
            ' Changes made before the first load are ignored here because Control_Loaded builds
            ' the dashboard with the identifier current at that time.
            If control Is Nothing OrElse control._InitDone = False Then Return
            control.InitializeDashboard()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
#End Region

End Class
