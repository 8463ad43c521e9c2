' Hosts a hamburger-menu options panel for one diagram and builds each option page on demand from
' the selected menu target. Pages report busy state and toast messages through shared handlers
' that update bindable properties on the UI dispatcher. Chart type changes, data update requests
' and reset requests from the pages are forwarded outward as this control's own events.
' InitControl subscribes a page's handlers and CleanUpControl removes the same ones, so every page
' built here should later pass through cleanup. The diagram and its settings arrive once in the
' constructor and are handed to the pages that need them.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Threading
Imports PelroVan.WPF
Imports PelroVan.WPF.Business


Public Class simonDiagramOptions
    Inherits HamburgerMenuControl(Of DiagramMenuTarget)


#Region "Properties"


    ''' <summary>
    ''' Set by BusyHandler; the setter raises change notification on every assignment, even when the
    ''' value is unchanged.
    ''' </summary>
    Public Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
        Set(value As Boolean)
            _IsBusy = value
            RaisePropertyChanged("IsBusy")
        End Set
    End Property
    Private _IsBusy As Boolean


    Public Property BusyMessage As String
        Get
            Return _BusyMessage
        End Get
        Set(value As String)
            _BusyMessage = value
            RaisePropertyChanged("BusyMessage")
        End Set
    End Property
    Private _BusyMessage As String


    ''' <summary>
    ''' Only ToastNotificationHandler sets this; nothing in this class sets it back to False.
    ''' </summary>
    Public Property IsToastVisible As Boolean
        Get
            Return _IsToastVisible
        End Get
        Set(value As Boolean)
            _IsToastVisible = value
            RaisePropertyChanged("IsToastVisible")
        End Set
    End Property
    Private _IsToastVisible As Boolean


    Public Property ToastMessage As String
        Get
            Return _ToastMessage
        End Get
        Set(value As String)
            _ToastMessage = value
            RaisePropertyChanged("ToastMessage")
        End Set
    End Property
    Private _ToastMessage As String


    ''' <summary>
    ''' Passed only to the export page; the other pages work on DiagramSettings instead.
    ''' </summary>
    Public Property Diagram As simonDiagramm2
        Get
            Return _Diagram
        End Get
        Set(ByVal Value As simonDiagramm2)
            _Diagram = Value
            RaisePropertyChanged("Diagram")
        End Set
    End Property
    Private _Diagram As simonDiagramm2


    ''' <summary>
    ''' Shared by reference with the pages built in InitControl, so their edits act directly on this
    ''' settings object.
    ''' </summary>
    Public Property DiagramSettings As clsDiagramSettings
        Get
            Return _DiagramSettings
        End Get
        Set(value As clsDiagramSettings)
            _DiagramSettings = value
            RaisePropertyChanged("DiagramSettings")
        End Set
    End Property
    Private _DiagramSettings As clsDiagramSettings


    ''' <summary>
    ''' GetDefaultView returns the same view for the same collection, so sorting, filtering and the
    ''' current item are shared with any other binding to that collection.
    ''' </summary>
    Public Property DatakonfigCollectionView As ICollectionView
        Get
            Return _DatakonfigCollectionView
        End Get
        Set(value As ICollectionView)
            _DatakonfigCollectionView = value
            RaisePropertyChanged("DatakonfigCollectionView")
        End Set
    End Property
    Private _DatakonfigCollectionView As ICollectionView


#End Region 'Properties

#Region "Constructor"


    ''' <summary>
    ''' Both arguments are used as given; settings must not be Nothing, because its
    ''' DatakonfigCollection is read before any menu item is added.
    ''' </summary>
    Public Sub New(diagram As simonDiagramm2, settings As clsDiagramSettings)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Diagram = diagram
        Me.DiagramSettings = settings

        'Collection setzen für Darstellung in der options (kein MVVM pattern in der grundstuktur von simonDiagramOptionsUControl.xaml und simonDiagramOptionsUControl.xaml.vb
        Me.DatakonfigCollectionView = CollectionViewSource.GetDefaultView(DiagramSettings.DatakonfigCollection)

        'Add Sub dir binding values
        Me.DataContext = settings

        'Add menu items
        HamburgerMenuItems.Add(New OptionMenuItem(Of DiagramMenuTarget) With
                               {.Icon = New MahApps.Metro.IconPacks.PackIconForkAwesome With
                                        {.Kind = CType(256, MahApps.Metro.IconPacks.PackIconForkAwesomeKind)},
                               .Label = SiMon_Languages.Resources.appearance,
                               .MenuTarget = DiagramMenuTarget.Appearance})
        ' Menu items are added in display order; Appearance comes first and is also what
        ' GetDefaultMenuOption returns.
        HamburgerMenuItems.Add(New OptionMenuItem(Of DiagramMenuTarget) With
                               {.Icon = New MahApps.Metro.IconPacks.PackIconForkAwesome With
                                            {.Kind = CType(430, MahApps.Metro.IconPacks.PackIconForkAwesomeKind)},
                               .Label = SiMon_Languages.Resources.chart_type,
                               .MenuTarget = DiagramMenuTarget.ChartType})
        HamburgerMenuItems.Add(New OptionMenuItem(Of DiagramMenuTarget) With
                               {.Icon = New MahApps.Metro.IconPacks.PackIconForkAwesome With
                                        {.Kind = CType(209, MahApps.Metro.IconPacks.PackIconForkAwesomeKind)},
                               .Label = SiMon_Languages.Resources.datakonfigs,
                               .MenuTarget = DiagramMenuTarget.Datakonfigs})
        HamburgerMenuItems.Add(New OptionMenuItem(Of DiagramMenuTarget) With
                               {.Icon = New MahApps.Metro.IconPacks.PackIconForkAwesome With
                                            {.Kind = CType(425, MahApps.Metro.IconPacks.PackIconForkAwesomeKind)},
                               .Label = SiMon_Languages.Resources.axis_limits,
                               .MenuTarget = DiagramMenuTarget.Limits})
        HamburgerMenuItems.Add(New OptionMenuItem(Of DiagramMenuTarget) With
                               {.Icon = New MahApps.Metro.IconPacks.PackIconForkAwesome With
                                            {.Kind = CType(247, MahApps.Metro.IconPacks.PackIconForkAwesomeKind)},
                               .Label = SiMon_Languages.Resources.export,
                               .MenuTarget = DiagramMenuTarget.Export})
        HamburgerMenuItems.Add(New OptionMenuItem(Of DiagramMenuTarget) With
                               {.Icon = New MahApps.Metro.IconPacks.PackIconForkAwesome With
                                            {.Kind = CType(564, MahApps.Metro.IconPacks.PackIconForkAwesomeKind)},
                               .Label = SiMon_Languages.Resources.reset,
                               .MenuTarget = DiagramMenuTarget.Reset})
        ' The developer entry starts hidden and is flagged as development-only; InitControl also
        ' refuses to build its page unless DeveloperModeActive is set.
        HamburgerMenuItems.Add(New OptionMenuItem(Of DiagramMenuTarget) With
                               {.Icon = New MahApps.Metro.IconPacks.PackIconForkAwesome With
                                            {.Kind = CType(215, MahApps.Metro.IconPacks.PackIconForkAwesomeKind)},
                               .Label = SiMon_Languages.Resources.develop,
                               .IsDevelopmentProperty = True, .IsVisible = False,
                               .MenuTarget = DiagramMenuTarget.DeveloperMode})

    End Sub

#End Region 'Constructor

#Region "Methods"


    ''' <summary>
    ''' Called by the base menu to create the page for a target. Pages that raise requests get their
    ''' specific handler here, and every non-Nothing page gets the busy and toast handlers.
    ''' </summary>
    Protected Overrides Function InitControl(target As DiagramMenuTarget, cache As clsCache) As OptionBase

        Dim result As OptionBase = Nothing

        ' Any exception while building a page is logged instead of thrown, and whatever result
        ' held at that point is returned, which may be Nothing.
        Try

            Select Case target
                Case DiagramMenuTarget.Appearance
                    result = New simonDiagramAppearanceOptions(DiagramSettings)
                Case DiagramMenuTarget.ChartType
                    Dim newOption = New simonDiagramChartTypeOption(DiagramSettings)
                    AddHandler newOption.ChangeDiagramType, AddressOf ChangeDiagramTypeHandler
                    result = newOption
                Case DiagramMenuTarget.Datakonfigs
                    Dim newOption = New simonDiagramDatakonfigOptions(DiagramSettings)
                    AddHandler newOption.RequestUpdate, AddressOf RequestUpdateHandler
                    result = newOption
                Case DiagramMenuTarget.Limits
                    result = New simonDiagramLimitOptions(DiagramSettings)
                Case DiagramMenuTarget.Export
                    result = New simonDiagramDataExport(Diagram, cache)
                Case DiagramMenuTarget.Reset
                    Dim newOption = New simonDiagramReset()
                    AddHandler newOption.RequestReset, AddressOf RequestResetHandler
                    result = newOption
                Case DiagramMenuTarget.DeveloperMode
                    ' Returning Nothing here skips the busy and toast subscription below, so
                    ' nothing is left for cleanup to remove.
                    If Not DeveloperModeActive Then Return Nothing
                    result = New simonDiagramDev(DiagramSettings, cache)
            End Select

            If result IsNot Nothing Then
                AddHandler result.Busy, AddressOf Me.BusyHandler
                AddHandler result.ToastNotification, AddressOf Me.ToastNotificationHandler
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Removes the subscriptions made in InitControl. RemoveHandler with the same AddressOf targets
    ''' matches the delegates added earlier, so a discarded page no longer calls back into this
    ''' control.
    ''' </summary>
    Protected Overrides Sub CleanUpControl(itemType As DiagramMenuTarget, item As OptionBase)
        Select Case itemType
            Case DiagramMenuTarget.ChartType
                ' The type checks keep an item of an unexpected type from causing an invalid cast;
                ' such an item only loses its busy and toast handlers.
                If TypeOf item Is simonDiagramChartTypeOption Then
                    Dim newOption = CType(item, simonDiagramChartTypeOption)
                    RemoveHandler newOption.ChangeDiagramType, AddressOf ChangeDiagramTypeHandler
                End If
            Case DiagramMenuTarget.Datakonfigs
                If TypeOf item Is simonDiagramDatakonfigOptions Then
                    Dim newOption = CType(item, simonDiagramDatakonfigOptions)
                    RemoveHandler newOption.RequestUpdate, AddressOf RequestUpdateHandler
                End If
            Case DiagramMenuTarget.Reset
                If TypeOf item Is simonDiagramReset Then
                    Dim newOption = CType(item, simonDiagramReset)
                    RemoveHandler newOption.RequestReset, AddressOf RequestResetHandler
                End If
        End Select
        ' A Nothing item, such as a developer page that was never built, is skipped.
        If item IsNot Nothing Then
            RemoveHandler item.Busy, AddressOf BusyHandler
            RemoveHandler item.ToastNotification, AddressOf Me.ToastNotificationHandler
        End If
    End Sub


    Protected Overrides Function GetDefaultMenuOption() As DiagramMenuTarget
        Return DiagramMenuTarget.Appearance
    End Function


    ''' <summary>
    ''' Forwards a page's type choice only when it differs from the current setting: with Line
    ''' selected, choosing Line raises nothing, while choosing any other type raises
    ''' ChangeDiagramType.
    ''' </summary>
    Private Sub ChangeDiagramTypeHandler(sender As Object, e As DiagramType)
        Try

            If Not DiagramSettings.SelectedDiagramType = e Then RaiseChangeDiagramType(e)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub RequestUpdateHandler(sender As Object, e As EventArgs)
        Try

            RaiseRequestDataUpdate()

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The reset request is raised before the window closes, so listeners run while this control is
    ''' still in its window.
    ''' </summary>
    Private Sub RequestResetHandler(sender As Object, e As EventArgs)
        Try

            RaiseRequestReset()

            ' If the control is not hosted in a window, GetWindow returns Nothing and the
            ' resulting exception is logged.
            Window.GetWindow(Me).Close()

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Reads the requested type from the sender's Tag and defaults to Line when the sender is not a
    ''' FrameworkElement.
    ''' </summary>
    Private Sub SetDiagramTypeHandler(sender As Object, e As RoutedEventArgs)
        Try

            Dim oldType As DiagramType = DiagramSettings.SelectedDiagramType
            Dim newType As DiagramType = DiagramType.Line

            If TypeOf (sender) Is FrameworkElement Then
                Dim temptype As DiagramType = CType(sender, FrameworkElement).GetTag(Of DiagramType)()
                ' Comparing an enum with Nothing compares it with the enum's zero value, so a tag
                ' holding that value keeps Line as the new type.
                If Not temptype = Nothing Then newType = temptype
            End If

            ' As in ChangeDiagramTypeHandler, the event is raised only when the type actually
            ' changes.
            If Not oldType = newType Then RaiseChangeDiagramType(newType)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Each color picker carries its data configuration in Tag; the chosen color is stored on that
    ''' configuration as a hex string.
    ''' </summary>
    Private Sub SelectedColorChangedHandler(sender As Object, e As RoutedPropertyChangedEventArgs(Of Color?))
        Try

            Dim sendingColorPicker = TryCast(sender, MahApps.Metro.Controls.ColorPicker)
            If sendingColorPicker Is Nothing Then Exit Sub
            Dim tag = sendingColorPicker.Tag
            Dim sendingDatakonfig = TryCast(tag, clsDiagramDataKonfig)
            If sendingDatakonfig Is Nothing Then Exit Sub

            ' A cleared color (no value) leaves the configuration unchanged.
            If Not e.NewValue.HasValue Then Exit Sub
            Dim sendingColor = e.NewValue.Value
            Dim newColor = ColorParser.ParseColorToHex(sendingColor)
            sendingDatakonfig.DiagramColorString = newColor

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' The work is marshalled to the UI dispatcher at Render priority because the bound properties
    ''' must change on the UI thread, even when a page reports from elsewhere.
    ''' </summary>
    Private Async Sub BusyHandler(sender As Object, e As BusyEventArgs)
        Await Dispatcher.BeginInvoke(Sub()
                                         ' When busy starts, the message is set before the flag so
                                         ' a bound indicator appears with the new text; when busy
                                         ' ends, the flag is cleared first so the indicator hides
                                         ' before its text changes.
                                         If e.IsBusy Then
                                             BusyMessage = e.BusyMessage
                                             IsBusy = e.IsBusy
                                         Else
                                             IsBusy = e.IsBusy
                                             BusyMessage = e.BusyMessage
                                         End If
                                     End Sub, DispatcherPriority.Render)
    End Sub


    ''' <summary>
    ''' Also dispatched at Render priority; the message is set before the visibility flag so the
    ''' toast shows the new text when it appears.
    ''' </summary>
    Private Async Sub ToastNotificationHandler(sender As Object, e As ToastNotificationEventArgs)
        Await Dispatcher.BeginInvoke(Sub()
                                         ToastMessage = e.ToastMessage
                                         IsToastVisible = True
                                     End Sub, DispatcherPriority.Render)
    End Sub


#Region "Class Requests"

    ''' <summary>
    ''' Requests the menu to change the diagram type
    ''' </summary>
    Public Event ChangeDiagramType As EventHandler(Of DiagramType)
    ''' <summary>
    ''' Raised both from page requests and from SetDiagramTypeHandler, always with this control as
    ''' sender.
    ''' </summary>
    Private Sub RaiseChangeDiagramType(newType As DiagramType)
        RaiseEvent ChangeDiagramType(Me, newType)
    End Sub

    ''' <summary>
    ''' Requests the menu to update the diagram data
    ''' </summary>
    Public Event RequestDataUpdate As EventHandler
    Private Sub RaiseRequestDataUpdate()
        RaiseEvent RequestDataUpdate(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Raised from RequestResetHandler just before the hosting window is closed.
    ''' </summary>
    Public Event RequestReset As EventHandler
    Private Sub RaiseRequestReset()
        RaiseEvent RequestReset(Me, EventArgs.Empty)
    End Sub

#End Region


#End Region 'Methods

End Class
