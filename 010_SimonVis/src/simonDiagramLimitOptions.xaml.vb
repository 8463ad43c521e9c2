' Binds a limit options panel to the diagram settings passed in and writes dates picked in its
' date choosers back into those settings. The constructor sets the DataContext and only then
' raises the initialised flag. The date handler relies on both, ignoring events that arrive before
' that flag is set and events where the DataContext is not a settings object. The display and
' flyout properties raise change notification for bindings.
Imports SiMon_Classes
Imports PelroVan.WPF

Public Class simonDiagramLimitOptions
    Inherits OptionBase

    ''' <summary>
    ''' Stays False during InitializeComponent, so date-change events raised while the XAML loads do
    ''' not overwrite the settings.
    ''' </summary>
    Private _Initialised As Boolean = False

    Public Sub New(settings As clsDiagramSettings)
        InitializeComponent()
        Me.DataContext = settings
        _Initialised = True
    End Sub

    Private _IsXLimitFlyoutOpen As Boolean

    Public Property IsXLimitFlyoutOpen As Boolean
        Get
            Return _IsXLimitFlyoutOpen
        End Get
        Set
            _IsXLimitFlyoutOpen = Value
            RaisePropertyChanged(NameOf(IsXLimitFlyoutOpen))
        End Set
    End Property

    Private _DisplayFromDate As String

    Public Property DisplayFromDate As String
        Get
            Return _DisplayFromDate
        End Get
        Set
            _DisplayFromDate = Value
            RaisePropertyChanged(NameOf(DisplayFromDate))
        End Set
    End Property

    Private _DisplayToDate As String

    Public Property DisplayToDate As String
        Get
            Return _DisplayToDate
        End Get
        Set
            _DisplayToDate = Value
            RaisePropertyChanged(NameOf(DisplayToDate))
        End Set
    End Property

    Private Sub simonDateChooser_DateChanged(sender As Object, e As DateChangedEventArgs)
        Try
            If Not _Initialised Then Return

            If TypeOf sender IsNot simonDateChooser Then Return
            Dim dateChooser As simonDateChooser = CType(sender, simonDateChooser)
            Dim identifier As DateIdentifier = dateChooser.DateIdentifier
            If Not TypeOf Me.DataContext Is clsDiagramSettings Then Return

            Dim settings As clsDiagramSettings = CType(Me.DataContext, clsDiagramSettings)

            ' The chooser's identifier picks which string and flag pair to update. A blank or
            ' whitespace string is still stored but clears the matching HasBeenSet flag, and any
            ' other identifier is ignored.
            Select Case identifier
                Case DateIdentifier.FromDate
                    settings.FromDateString = e.NewParameterString
                    settings.FromDateHasBeenSet = Not String.IsNullOrWhiteSpace(e.NewParameterString)
                Case DateIdentifier.ToDate
                    settings.ToDateString = e.NewParameterString
                    settings.ToDateHasBeenSet = Not String.IsNullOrWhiteSpace(e.NewParameterString)
            End Select
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
End Class
