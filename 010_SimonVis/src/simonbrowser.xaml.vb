' Hosts a WebView2 browser whose target address comes from the Url dependency property, and also
' holds the value converters used in bindings. The constructor starts WebView2 initialization
' without awaiting it. Once the core is ready, LoadLocalUrl resolves the address through
' TrySettingUrl and navigates to it. TrySettingUrl copies Url into LoadedUrl and substitutes the
' fallback address when Url is empty or whitespace. The manual refresh button reuses the same
' path. CurrentlyBusy, BusyMessage and LoadedUrl raise change notifications through the base class
' for bindings.
Imports System.Diagnostics.Tracing
Imports System.Globalization
Imports System.Text
Imports System.Windows
Imports System.Windows.Data
Imports Microsoft.Web.WebView2.Core

Public Class simonBrowser : Inherits SimonControlBase

    ''' <summary>
    ''' Defaults to an empty string, which TrySettingUrl treats as a request for the fallback
    ''' address.
    ''' </summary>
    Public Shared ReadOnly UrlProperty As DependencyProperty = DependencyProperty.Register("Url", GetType(String), GetType(simonBrowser), New PropertyMetadata(""))

    ''' <summary>
    ''' Used as the initial LoadedUrl and whenever Url is empty or whitespace.
    ''' </summary>
    Private Const _FallbackUrl As String = "https://www.bing.com"

    Public Sub New()

        Call InitializeComponent()
        Dim mWebview As Microsoft.Web.WebView2.Wpf.WebView2 = Me.WebView2Control
        ' Without the WebView2 element, the handler, the busy state and initialization are all
        ' skipped.
        If IsNothing(mWebview) Then Exit Sub
        AddHandler mWebview.NavigationStarting, AddressOf Webview_NavigationStarting

        BusyMessage = SiMon_Languages.Resources.loading_please_wait
        ' Busy is raised before initialization starts; LoadUrl clears it again once navigation has
        ' been requested.
        CurrentlyBusy = True

        ' we need to initialize & ensure completion
        Call InitializeAsync()

    End Sub

    Private Sub Webview_NavigationStarting(sender As Object, args As CoreWebView2NavigationStartingEventArgs)

    End Sub

    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)
        ' Only refreshes LoadedUrl from Url; no navigation is started here.
        Call TrySettingUrl()
    End Sub

    Private Sub ManualRefresh_Button_Click(sender As Object, e As RoutedEventArgs)
        Trace.WriteLine(SiMon_Languages.Resources.simon_browser_manually_refreshed)
        ' Re-reads Url before navigating, so a changed binding takes effect on refresh.
        Call LoadLocalUrl()
    End Sub

    Private _CurrentlyBusy As Boolean
    Public Property CurrentlyBusy As Boolean
        Get
            Return _CurrentlyBusy
        End Get
        Set
            _CurrentlyBusy = Value
            Call RaisePropertyChanged("CurrentlyBusy")
        End Set
    End Property

    Private _BusyMessage As String = ""
    Public Property BusyMessage As String
        Get
            Return _BusyMessage
        End Get
        Set
            _BusyMessage = Value
            Call RaisePropertyChanged("BusyMessage")
        End Set
    End Property

    Private _IsMiniMenuOpen As Boolean
    Public Property IsMiniMenuOpen As Boolean
        Get
            Return _IsMiniMenuOpen
        End Get
        Set(value As Boolean)
            _IsMiniMenuOpen = value
            Call RaisePropertyChanged("IsMiniMenuOpen")
        End Set
    End Property

    ''' <summary>
    ''' Starts at the fallback address so LoadedUrl has a usable value before the first
    ''' TrySettingUrl call.
    ''' </summary>
    Private _LoadedUrl As String = _FallbackUrl
    Public Property LoadedUrl As String
        Get
            Return _LoadedUrl
        End Get
        Set
            _LoadedUrl = Value
            Call RaisePropertyChanged("LoadedUrl")
        End Set
    End Property

    ''' <summary>
    ''' Runs fire-and-forget from the constructor. Navigation waits for EnsureCoreWebView2Async,
    ''' because CoreWebView2 is Nothing before that and the null-conditional call in LoadUrl would
    ''' skip Navigate. An exception from the await is not caught by this method.
    ''' </summary>
    Private Async Sub InitializeAsync()

        Trace.WriteLine(SiMon_Languages.Resources.initializing_webview)
        Await Me.WebView2Control.EnsureCoreWebView2Async(Nothing)

        ' then load url
        Call LoadLocalUrl()

    End Sub

    Public Property Url As String
        Get
            Return GetValue(UrlProperty)
        End Get
        Set(value As String)
            SetValue(UrlProperty, value)
        End Set
    End Property

    Private Sub LoadLocalUrl()
        Call TrySettingUrl()
        ' Passes the value TrySettingUrl just stored; for example, Url = "" navigates to the
        ' fallback address.
        Call LoadUrl(LoadedUrl)
    End Sub

    Private Sub TrySettingUrl()
        Dim mUrl = Url
        If String.IsNullOrWhiteSpace(mUrl) Then mUrl = _FallbackUrl
        LoadedUrl = mUrl
    End Sub

    Private Sub LoadUrl(url As String)
        Try
            Dim mMessageBase = SiMon_Languages.Resources.loading_url
            Dim mMessage = String.Format(mMessageBase, url)
            Trace.WriteLine(mMessage)
            BusyMessage = SiMon_Languages.Resources.loading_please_wait

            CurrentlyBusy = True
            ' Navigate only starts the navigation. If the element or its core is Nothing, the call
            ' does nothing.
            Me.WebView2Control?.CoreWebView2?.Navigate(url)

        Catch ex As Exception
            Call Logging.LogError(ex)
        Finally
            ' Runs on success and on exception, so CurrentlyBusy is True only while the Navigate
            ' call runs, not until the page finishes loading.
            CurrentlyBusy = False
            Trace.WriteLine(SiMon_Languages.Resources.loading_finished)
        End Try
    End Sub

End Class

Public Class MiniMenuOffsetWidthConverter
    Implements IMultiValueConverter

    ''' <summary>
    ''' Needs at least three values in the order Boolean, LegendPlacement, Double; any other shape
    ''' yields 0. Example: (True, Right, 320.0) returns 320.0, while (True, Left, 320.0) or (False,
    ''' Right, 320.0) returns 0.
    ''' </summary>
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

        If values IsNot Nothing AndAlso values.Length > 2 Then
            If TypeOf values(0) Is Boolean AndAlso
                TypeOf values(1) Is LegendPlacement AndAlso
                TypeOf values(2) Is Double Then

                Dim isLargeMenu = CBool(values(0))
                Dim mLegendPlacement = CType(CInt(values(1)), LegendPlacement)
                Dim mActualWidth = CDbl(values(2))

                If isLargeMenu AndAlso mLegendPlacement = LegendPlacement.Right Then
                    Return mActualWidth
                End If
            End If
        End If

        Return 0R
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class

Public Class PanePlacementToLegendPlacementConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        ' Input that is not a LegendPlacement, and any placement other than Left or Right, maps to
        ' Left.
        If value IsNot Nothing AndAlso TypeOf value Is LegendPlacement Then

            Select Case CInt(value)
                Case LegendPlacement.Left
                    Return MahApps.Metro.Controls.SplitViewPanePlacement.Left
                Case LegendPlacement.Right
                    Return MahApps.Metro.Controls.SplitViewPanePlacement.Right
                Case Else
                    Return MahApps.Metro.Controls.SplitViewPanePlacement.Left
            End Select

        End If

        Return MahApps.Metro.Controls.SplitViewPanePlacement.Left
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

        ' Mirrors Convert: anything but a Right pane placement yields LegendPlacement.Left.
        If value IsNot Nothing AndAlso TypeOf value Is MahApps.Metro.Controls.SplitViewPanePlacement Then

            Select Case CInt(value)
                Case MahApps.Metro.Controls.SplitViewPanePlacement.Left
                    Return LegendPlacement.Left
                Case MahApps.Metro.Controls.SplitViewPanePlacement.Right
                    Return LegendPlacement.Right
                Case Else
                    Return LegendPlacement.Left
            End Select

        End If

        Return LegendPlacement.Left
    End Function
End Class

Public Class SiMonDateStringToPreviewDateStringConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Anything that is not a String, including Nothing, converts to Nothing without calling
        ' the parser.
        If TypeOf value Is String Then
            Dim mInputString = CStr(value)
            Return SiMon_Classes.DiagramSettingsParser.ParseDateStringToPreviewDateString(mInputString)
        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class

Public Class StringToBoolConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Only a value equal to "0" gives False; any other value, such as "1" or "abc", gives
        ' True.
        If value = "0" Then Return False
        Return True
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Inverse mapping: False becomes "0" and any other value becomes "1".
        If value = False Then Return "0"
        Return "1"
    End Function

End Class
