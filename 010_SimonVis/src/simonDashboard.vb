' Hosts a grid of movable, resizable dashboard items and keeps their layout as a JSON list of item
' settings. On load it clears any existing items, resolves a config object from the cache by the
' SettingsDK key, and rebuilds one item per stored setting. _ItemCollection pairs each item on
' ContentGrid with its setting object. Header and resizer mouse-downs start a drag or resize,
' MouseMove writes position or size into the setting, and MouseUp ends the gesture and stores.
' StoreSettings refreshes z-indices from child order, serializes all settings and posts them. A
' lazily created options window adds XAML-schema items and is hidden rather than closed when the
' user closes it.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports Newtonsoft.Json
Imports SiMon_Classes
Imports PelroVan.WPF.Business
Imports SiMon_Languages
Imports SiMon_Logging

Public Class simonDashboard
    Inherits SimonControlBase

#Region "Presentation Properties"

#Region "Instance variables"

    ''' <summary>
    ''' Each key is also a child of ContentGrid, and the values are exactly what StoreSettings
    ''' serializes, so an item must be added to or removed from both places together.
    ''' </summary>
    Private ReadOnly _ItemCollection As New Dictionary(Of simonDashboardItem, clsDashboardItemSetting)
    ''' <summary>
    ''' Created once by OpenSettingsWindow and reused; only CloseSettingsWindow sets it back to
    ''' Nothing.
    ''' </summary>
    Private _OptionWindow As Window
    ''' <summary>
    ''' Toggled by the Ctrl+Alt+Shift+D handler of the options window and passed on to the options
    ''' content.
    ''' </summary>
    Private _DeveloperModeActive As Boolean
    ''' <summary>
    ''' Resolved once by InitSettingsDK; while it stays Nothing the layout is neither loaded nor
    ''' posted.
    ''' </summary>
    Private _SettingsDK As clsDataKonfig = Nothing

    ''' <summary>
    ''' At most one gesture is tracked through _MouseInteractionItem; MouseUp clears both flags, and
    ''' MouseMove checks dragging before resizing.
    ''' </summary>
    Private _CurrentlyDraggingItem As Boolean = False
    Private _CurrentlyResizingItem As Boolean = False
    Private _MouseInteractionItem As simonDashboardItem = Nothing
    ''' <summary>
    ''' Latest pointer position in ContentGrid coordinates during a gesture.
    ''' </summary>
    Private _CurrentMouseMovementPoint As Point
    ''' <summary>
    ''' Offset inside the item where the header was grabbed, so the item keeps the same spot under
    ''' the pointer while dragging.
    ''' </summary>
    Private _DragItemAnchorPoint As Point
    ''' <summary>
    ''' ContentGrid position where a resize began; size changes are measured from here.
    ''' </summary>
    Private _DragControlAnchorPoint As Point
    ''' <summary>
    ''' Item size at the start of a resize; NaN until the first resize begins.
    ''' </summary>
    Private _ResizeStartingWidth As Double = Double.NaN
    Private _ResizeStartingHeight As Double = Double.NaN

#End Region 'Instance variables

#Region "Properties 1-9"
    Private _ShowMiniMenu As Boolean = True
    Public Property ShowMiniMenu() As Boolean
        Get
            Return _ShowMiniMenu
        End Get
        Set(ByVal value As Boolean)
            _ShowMiniMenu = value
            RaisePropertyChanged("ShowMiniMenu")
        End Set
    End Property
    Private _IsMiniMenuOpen As Boolean
    Public Property IsMiniMenuOpen() As Boolean
        Get
            Return _IsMiniMenuOpen
        End Get
        Set(ByVal value As Boolean)
            _IsMiniMenuOpen = value
            RaisePropertyChanged("IsMiniMenuOpen")
        End Set
    End Property

    Private _XAMLCollection As ObservableCollection(Of String)
    Public Property XAMLCollection() As ObservableCollection(Of String)
        Get
            Return _XAMLCollection
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            _XAMLCollection = value
            RaisePropertyChanged("XAMLCollection")
        End Set
    End Property

    Private _SelectedXAML As String
    Public Property SelectedXAML() As String
        Get
            Return _SelectedXAML
        End Get
        Set(ByVal value As String)
            _SelectedXAML = value
            RaisePropertyChanged("SelectedXAML")
        End Set
    End Property

    Private _AvailableSchemas As New ObservableCollection(Of XAMLSchemaItem)
    Public Property AvailableSchemas() As ObservableCollection(Of XAMLSchemaItem)
        Get
            Return _AvailableSchemas
        End Get
        Set(ByVal value As ObservableCollection(Of XAMLSchemaItem))
            _AvailableSchemas = value
            RaisePropertyChanged("AvailableSchemas")
        End Set
    End Property

    Private _SelectedAvailableSchema As XAMLSchemaItem
    Public Property SelectedAvailableSchema() As XAMLSchemaItem
        Get
            Return _SelectedAvailableSchema
        End Get
        Set(ByVal value As XAMLSchemaItem)
            _SelectedAvailableSchema = value
            RaisePropertyChanged("SelectedAvailableSchema")
        End Set
    End Property

    ''' <summary>
    ''' Every dashboard item is a child of this grid, and each item's position in Children is its
    ''' stacking order and the basis for the stored ZIndex.
    ''' </summary>
    Private _ContentGrid As Grid
    Public Property ContentGrid() As Grid
        Get
            Return _ContentGrid
        End Get
        Set(ByVal value As Grid)
            _ContentGrid = value
            RaisePropertyChanged(NameOf(ContentGrid))
        End Set
    End Property

    ''' <summary>
    ''' Shown in the mouse follower readout through a binding set up in the constructor.
    ''' </summary>
    Private _CurrentMouseX As Double
    Public Property CurrentMouseX As Double
        Get
            Return _CurrentMouseX
        End Get
        Set(ByVal value As Double)
            _CurrentMouseX = value
            RaisePropertyChanged(NameOf(CurrentMouseX))
        End Set
    End Property

    Private _CurrentMouseY As Double
    Public Property CurrentMouseY As Double
        Get
            Return _CurrentMouseY
        End Get
        Set(ByVal value As Double)
            _CurrentMouseY = value
            RaisePropertyChanged(NameOf(CurrentMouseY))
        End Set
    End Property

    ''' <summary>
    ''' Built in the constructor; SetNewMousePosition moves it by changing its Margin.
    ''' </summary>
    Private _MouseFollowerControl As Grid
    Public Property MouseFollowerControl As Grid
        Get
            Return _MouseFollowerControl
        End Get
        Set(ByVal value As Grid)
            _MouseFollowerControl = value
            RaisePropertyChanged(NameOf(MouseFollowerControl))
        End Set
    End Property

    Private _IsMouseFollowerActive As Boolean
    Public Property IsMouseFollowerActive As Boolean
        Get
            Return _IsMouseFollowerActive
        End Get
        Set(ByVal value As Boolean)
            _IsMouseFollowerActive = value
            RaisePropertyChanged(NameOf(IsMouseFollowerActive))
        End Set
    End Property

#End Region ' Properties 1-9

#End Region ' Presentation Properties

#Region "Con-/Destructors"

    ''' <summary>
    ''' Builds the item grid and a small X/Y readout grid that follows the pointer.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
        Me.ContentGrid = New Grid() With {
            .HorizontalAlignment = HorizontalAlignment.Stretch,
            .VerticalAlignment = VerticalAlignment.Stretch
        }
        Dim followerGrid As Grid
        Dim labelX, labelY, valueX, valueY As TextBlock
        Dim bindingX, bindingY As Binding
        ' Top-left alignment makes the Margin set in SetNewMousePosition act as an absolute offset
        ' from the grid's corner.
        followerGrid = New Grid() With {
            .Background = Brushes.LightBlue,
            .Width = 80,
            .Height = 32,
            .HorizontalAlignment = HorizontalAlignment.Left,
            .VerticalAlignment = VerticalAlignment.Top
        }
        ' Two rows for X and Y, an auto-sized label column and a value column.
        followerGrid.RowDefinitions.Add(New RowDefinition())
        followerGrid.RowDefinitions.Add(New RowDefinition())
        followerGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        followerGrid.ColumnDefinitions.Add(New ColumnDefinition())
        labelX = New TextBlock() With {.Text = "X: ", .HorizontalAlignment = HorizontalAlignment.Right, .VerticalAlignment = VerticalAlignment.Center}
        labelY = New TextBlock() With {.Text = "Y: ", .HorizontalAlignment = HorizontalAlignment.Right, .VerticalAlignment = VerticalAlignment.Center}
        valueX = New TextBlock() With {.HorizontalAlignment = HorizontalAlignment.Right, .VerticalAlignment = VerticalAlignment.Center}
        valueY = New TextBlock() With {.HorizontalAlignment = HorizontalAlignment.Right, .VerticalAlignment = VerticalAlignment.Center}
        ' The bindings use this control as their source, so each RaisePropertyChanged for the
        ' mouse coordinates updates the readout.
        bindingX = New Binding() With {.Source = Me, .Path = New PropertyPath("CurrentMouseX")}
        bindingY = New Binding() With {.Source = Me, .Path = New PropertyPath("CurrentMouseY")}
        valueX.SetBinding(TextBlock.TextProperty, bindingX)
        valueY.SetBinding(TextBlock.TextProperty, bindingY)
        Grid.SetColumn(valueX, 1)
        Grid.SetColumn(valueY, 1)
        Grid.SetRow(labelY, 1)
        Grid.SetRow(valueY, 1)
        followerGrid.Children.Add(labelX)
        followerGrid.Children.Add(labelY)
        followerGrid.Children.Add(valueX)
        followerGrid.Children.Add(valueY)
        Me.MouseFollowerControl = followerGrid
    End Sub

#End Region ' Con-/Destructors

#Region "Loaded/Unloaded"

    ''' <summary>
    ''' Rebuilds the dashboard from scratch on every load; handlers are detached first so discarded
    ''' items stop calling into this control.
    ''' </summary>
    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)
        If Me._ItemCollection IsNot Nothing Then
            For Each key_value_pair As KeyValuePair(Of simonDashboardItem, clsDashboardItemSetting) In Me._ItemCollection
                Dim item As simonDashboardItem = key_value_pair.Key
                RemoveItemEvents(item)
            Next
            Me._ItemCollection.Clear()
        End If
        If Me.ContentGrid IsNot Nothing Then
            Me.ContentGrid.Children.Clear()
        End If
        InitSettingsDK()
        If Me._SettingsDK IsNot Nothing Then
            ' LastValue holds the stored JSON layout text.
            Dim konfig_string As String = Me._SettingsDK.LastValue
            InitFromConfigString(konfig_string)
        End If
    End Sub

    ''' <summary>
    ''' Detaches and really closes the options window so it does not outlive the dashboard.
    ''' </summary>
    Private Sub Control_Unloaded(sender As Object, e As RoutedEventArgs)
        Try
            CloseSettingsWindow()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns early once resolved, so a SettingsDK value changed after the first successful lookup
    ''' is ignored.
    ''' </summary>
    Private Sub InitSettingsDK()
        If Me._SettingsDK IsNot Nothing Then
            Return
        End If
        Dim strDK As String = SettingsDK
        If String.IsNullOrWhiteSpace(strDK) Then
            Return
        End If
        Dim tmp As clsDataKonfig = Nothing
        If Me.CacheInstance.NewDKCacheDictionary.TryGetValue(strDK, tmp) Then
            Me._SettingsDK = tmp
        End If
    End Sub

    ''' <summary>
    ''' Invalid JSON is logged and leaves the dashboard empty, as do an empty string and an empty
    ''' list.
    ''' </summary>
    Private Sub InitFromConfigString(value As String)
        If String.IsNullOrWhiteSpace(value) Then
            Return
        End If
        Dim configs As List(Of clsDashboardItemSetting) = Nothing
        Try
            configs = JsonConvert.DeserializeObject(Of List(Of clsDashboardItemSetting))(value)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        If configs Is Nothing OrElse configs.Count = 0 Then
            Return
        End If
        ' Adding in ascending ZIndex order recreates the stacking: stored indices 2, 0, 1 are
        ' added as 0, 1, 2, so the last added item is drawn on top, matching how
        ' UpdateCurrentZIndices numbers children.
        For Each x As clsDashboardItemSetting In configs.OrderBy(Function(setting) setting.ZIndex)
            'workaround to avoid problem with color serialization
            ' we use string now that gets translated to color when (de)serialized from (to) text
            Dim parsedColor As Color? = ColorParser.ParseStringColorToColor(x.BackgroundColorString)
            ' A colour string that cannot be parsed gives a transparent background.
            x.BackgroundColor = If(parsedColor.HasValue, parsedColor.Value, Colors.Transparent)

            'We will always add unknown content types as null
            Dim itemContent As Object = CreateDashboardItemContent(x)

            ' Items are still created for unknown content types, with Nothing as content.
            Dim dashboardItem As New simonDashboardItem(x, itemContent)
            AddItemEvents(dashboardItem)

            Me._ItemCollection.Add(dashboardItem, x)
            Me.ContentGrid.Children.Add(dashboardItem)
        Next
    End Sub

#End Region 'Loaded/Unloaded

#Region "Add/Handle Dashboard Items"

    ''' <summary>
    ''' New items start at 120 by 100 in the top-left corner, go on top of the stack and are stored
    ''' at once.
    ''' </summary>
    Private Sub AddDashboardItemFromXAMLSchema(xamlSchema As XAMLSchemaItem)
        Try
            If xamlSchema Is Nothing Then
                Return
            End If
            Dim settings As New clsDashboardItemSetting() With {
                .ContentType = DashboardItemContentType.SimonXAML,
                .XAMLName = xamlSchema.SchemaName,
                .XAMLReplaces = xamlSchema.ReplaceTags,
                .ItemHeader = xamlSchema.Description,
                .Width = 120,
                .Height = 100,
                .PosX = 0,
                .PosY = 0
            }
            Dim itemContent As Object = CreateDashboardItemContent(settings)
            Dim dashboardItem As New simonDashboardItem(settings, itemContent)
            AddItemEvents(dashboardItem)
            Me._ItemCollection.Add(dashboardItem, settings)
            Me.ContentGrid.Children.Add(dashboardItem)
            StoreSettings()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only SimonXAML settings get content; every other type, and a Nothing setting, yields
    ''' Nothing.
    ''' </summary>
    Private Function CreateDashboardItemContent(settings As clsDashboardItemSetting) As Object
        If settings Is Nothing Then
            Return Nothing
        End If
        Dim contentType As DashboardItemContentType = settings.ContentType
        Select Case contentType
            Case DashboardItemContentType.SimonXAML
                Dim xamlName As String = settings.XAMLName
                Dim replaces() As String = Nothing
                If Not String.IsNullOrWhiteSpace(settings.XAMLReplaces) Then
                    ' Replacement tags are pipe-separated and trimmed, so "a | b" gives "a" and
                    ' "b"; empty pieces are kept, and a blank string leaves replaces as Nothing.
                    replaces = settings.XAMLReplaces.Split("|"c).Select(Function(s) s.Trim()).ToArray()
                End If
                Dim result As Object = New XamlDisplay(Me.CacheInstance, xamlName, replaces, True, False, Nothing, False, False, Nothing, False, Nothing, Nothing, Nothing, Nothing, False)
                Return result
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Items without a settings object get no handlers; every call must be matched by
    ''' RemoveItemEvents before the item is dropped.
    ''' </summary>
    Private Sub AddItemEvents(item As simonDashboardItem)
        If item Is Nothing Then
            Return
        End If
        If item.Settings Is Nothing Then
            Return
        End If
        AddHandler item.HeaderMouseDown, AddressOf DashBoardItemHeader_MouseDown
        AddHandler item.ResizerMouseDown, AddressOf DashBoardItemResizer_MouseDown
        AddHandler item.WantsToClose, AddressOf DashBoardItem_WantsToClose
        AddHandler item.Settings.PropertyChanged, AddressOf DashboardItemSettings_PropertyChanged
    End Sub

    Private Sub RemoveItemEvents(item As simonDashboardItem)
        If item Is Nothing Then
            Return
        End If
        If item.Settings Is Nothing Then
            Return
        End If
        RemoveHandler item.HeaderMouseDown, AddressOf DashBoardItemHeader_MouseDown
        RemoveHandler item.ResizerMouseDown, AddressOf DashBoardItemResizer_MouseDown
        RemoveHandler item.WantsToClose, AddressOf DashBoardItem_WantsToClose
        RemoveHandler item.Settings.PropertyChanged, AddressOf DashboardItemSettings_PropertyChanged
    End Sub

    ''' <summary>
    ''' Geometry and ZIndex changes are skipped because drag and resize change them on every mouse
    ''' move and MouseUp stores them once; this also stops the ZIndex writes made inside
    ''' StoreSettings from calling StoreSettings again, while other setting changes are stored
    ''' immediately.
    ''' </summary>
    Private Sub DashboardItemSettings_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case NameOf(clsDashboardItemSetting.Width), NameOf(clsDashboardItemSetting.Height), NameOf(clsDashboardItemSetting.PosX), NameOf(clsDashboardItemSetting.PosY), NameOf(clsDashboardItemSetting.ZIndex)
                Return
        End Select
        StoreSettings()
    End Sub

    Private Sub StoreSettings()
        ' UpdateCurrentZIndices runs before serialization, so the ZIndex values in the JSON follow
        ' the current child order.
        Dim settings As List(Of clsDashboardItemSetting) = (From x In Me._ItemCollection Select x.Value).ToList()
        UpdateCurrentZIndices()
        Dim newDKValue As String = JsonConvert.SerializeObject(settings)

        If Me._SettingsDK IsNot Nothing Then
            ' Posted only when a config object was resolved.
            Me.CacheInstance.WebsocketSender.PostDKToWebsocket(Me._SettingsDK, newDKValue, "")
        End If
        ' The serialized layout is also written to the console on every store.
        Console.WriteLine(newDKValue)
    End Sub

#End Region 'Add/Handle Dashboard Items

#Region "Open/Close Settings Window"

    Private Sub OpenSettings_Button_Click(sender As Object, e As RoutedEventArgs)
        OpenSettingsWindow()
    End Sub

    ''' <summary>
    ''' The window is built once with its options content and handlers; later calls only show and
    ''' raise the same window.
    ''' </summary>
    Private Sub OpenSettingsWindow()
        Try
            If Me._OptionWindow Is Nothing Then
                Dim options As New simonDashboardOptions(Me) With {
                    .CacheInstance = Me.CacheInstance
                }
                Me._OptionWindow = New Window() With {
                    .Content = options,
                    .Title = SiMon_Languages.Resources.dashboard_settings,
                    .Height = 500,
                    .Width = 750
                }
                AddHandler options.AddXAMLSchema, AddressOf AddXAMLSchemaHandler
                AddHandler Me._OptionWindow.KeyDown, AddressOf OptionWindowKeyDownHandler
                AddHandler Me._OptionWindow.Closing, AddressOf OptionWindowClosingHandler

            End If
            Me._OptionWindow.Show()
            Me._OptionWindow.Activate()
            Me._OptionWindow.BringIntoView()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handlers are removed before Close so OptionWindowClosingHandler does not cancel this close
    ''' and merely hide the window.
    ''' </summary>
    Private Sub CloseSettingsWindow()
        Try
            If Me._OptionWindow Is Nothing Then
                Return
            End If
            Dim windowContent As Object = Me._OptionWindow.Content
            If windowContent Is Nothing OrElse TypeOf windowContent IsNot simonDashboardOptions Then
                Return
            End If
            Dim options As simonDashboardOptions = CType(windowContent, simonDashboardOptions)
            RemoveHandler options.AddXAMLSchema, AddressOf AddXAMLSchemaHandler
            RemoveHandler Me._OptionWindow.KeyDown, AddressOf OptionWindowKeyDownHandler
            RemoveHandler Me._OptionWindow.Closing, AddressOf OptionWindowClosingHandler
            options.CleanUp()
            Me._OptionWindow.Close()
            ' Cleared so the next OpenSettingsWindow builds a new window.
            Me._OptionWindow = Nothing
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called by the options content when a schema is picked, and turns it into a new dashboard
    ''' item.
    ''' </summary>
    Private Sub AddXAMLSchemaHandler(sender As Object, schema As XAMLSchemaItem)
        Try
            If schema Is Nothing Then
                Return
            End If
            AddDashboardItemFromXAMLSchema(schema)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cancelling and hiding keeps the window and its state for the next OpenSettingsWindow.
    ''' </summary>
    Private Sub OptionWindowClosingHandler(sender As Object, e As CancelEventArgs)
        Try
            If sender Is Nothing OrElse Not TypeOf sender Is Window Then
                Return
            End If
            Dim senderWindow As Window = CType(sender, Window)
            senderWindow.Hide()
            e.Cancel = True
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region 'Open/Close Settings Window

#Region "Dashboard Item Events"

    ''' <summary>
    ''' Undoes everything InitFromConfigString or AddDashboardItemFromXAMLSchema set up, then stores
    ''' the shortened layout.
    ''' </summary>
    Private Sub DashBoardItem_WantsToClose(sender As Object, e As EventArgs)
        If sender Is Nothing OrElse Not TypeOf sender Is simonDashboardItem Then
            Return
        End If
        Dim item As simonDashboardItem = CType(sender, simonDashboardItem)
        RemoveItemEvents(item)
        item.InnerContent = Nothing
        Me._ItemCollection.Remove(item)
        Me.ContentGrid.Children.Remove(item)
        StoreSettings()
    End Sub

    ''' <summary>
    ''' The item is raised first, then captures the mouse so move and up events keep arriving even
    ''' when the pointer leaves it; if capture fails no drag starts.
    ''' </summary>
    Private Sub DashBoardItemHeader_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If sender Is Nothing OrElse Not TypeOf sender Is simonDashboardItem Then
            Return
        End If
        Dim item As simonDashboardItem = CType(sender, simonDashboardItem)
        PushItemToTop(item)
        If item.CaptureMouse() Then
            Me._CurrentlyDraggingItem = True
            Me._MouseInteractionItem = item
            'we need to know where on the item we clicked. This is to "calculate" the new positions
            'of the item as mouse move occurs
            Me._DragItemAnchorPoint = e.GetPosition(item)
            'Relative Pos of the Mouse relative to the content grid
            Me._CurrentMouseMovementPoint = e.GetPosition(Me.ContentGrid)
        End If
    End Sub

    ''' <summary>
    ''' Records the pointer position and the item's rendered size, which MouseMove uses as the base
    ''' for the new size.
    ''' </summary>
    Private Sub DashBoardItemResizer_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If sender Is Nothing OrElse Not TypeOf sender Is simonDashboardItem Then
            Return
        End If
        Dim item As simonDashboardItem = CType(sender, simonDashboardItem)
        PushItemToTop(item)
        If item.CaptureMouse() Then
            Me._CurrentlyResizingItem = True
            Me._MouseInteractionItem = item
            Me._DragControlAnchorPoint = e.GetPosition(Me.ContentGrid)
            Me._CurrentMouseMovementPoint = e.GetPosition(Me.ContentGrid)
            Me._ResizeStartingHeight = Me._MouseInteractionItem.ActualHeight
            Me._ResizeStartingWidth = Me._MouseInteractionItem.ActualWidth
            Dim starting_point As String = String.Format(SiMon_Languages.Resources.resize_starting_point, Me._DragControlAnchorPoint.X, Me._DragControlAnchorPoint.Y)
            Dim starting_dimensions As String = String.Format(SiMon_Languages.Resources.resize_starting_dimensions, Me._ResizeStartingHeight, Me._ResizeStartingWidth)
            Console.WriteLine(starting_point)
            Console.WriteLine(starting_dimensions)
        End If
    End Sub

    ''' <summary>
    ''' Removing and re-adding moves the item to the end of Children, which draws it above its
    ''' siblings; the callers shown leave storing to MouseUp.
    ''' </summary>
    Private Sub PushItemToTop(item As simonDashboardItem, Optional storeDataAfterwards As Boolean = False)
        If item Is Nothing Then
            Return
        End If
        Me.ContentGrid.Children.Remove(item)
        Me.ContentGrid.Children.Add(item)
        If storeDataAfterwards Then
            StoreSettings()
        End If
    End Sub

#End Region 'Dashboard Item Events

#Region "Handle Dashboard Events"

    'mouse stuff
    Private Sub Dashboard_MouseMove(sender As Object, e As MouseEventArgs)
        ' The follower readout is updated on every move, with or without a gesture in progress.
        Dim mousePos As Point = e.GetPosition(Me.ContentGrid)
        SetNewMousePosition(mousePos)
        Dim item As simonDashboardItem = Me._MouseInteractionItem
        Dim settings As clsDashboardItemSetting = Nothing
        ' Nothing more happens unless a gesture is active and its item is still in
        ' _ItemCollection.
        If item Is Nothing OrElse Not Me._ItemCollection.TryGetValue(Me._MouseInteractionItem, settings) Then
            Return
        End If
        'set the new mouse pos of the item
        Me._CurrentMouseMovementPoint = mousePos
        If Me._CurrentlyDraggingItem Then
            ' New top-left is the pointer minus the grab offset: pointer at (200, 150) grabbed at
            ' (30, 10) puts the item at (170, 140).
            Dim newXPos As Double = Me._CurrentMouseMovementPoint.X - Me._DragItemAnchorPoint.X
            Dim newYPos As Double = Me._CurrentMouseMovementPoint.Y - Me._DragItemAnchorPoint.Y
            If newXPos < 0 Then
                newXPos = 0
            End If
            If newYPos < 0 Then
                newYPos = 0
            End If
            ' Keeps the item inside the grid: with a grid 800 wide and an item 120 wide, x is
            ' capped at 680, so a pointer at 750 with a grab offset of 30 gives 680, not 720.
            Dim maxXPos As Double = Me.ContentGrid.ActualWidth - item.ActualWidth
            Dim maxYPos As Double = Me.ContentGrid.ActualHeight - item.ActualHeight
            If newXPos > maxXPos Then
                newXPos = maxXPos
            End If
            If newYPos > maxYPos Then
                newYPos = maxYPos
            End If
            item.Margin = New Thickness(newXPos, newYPos, 0, 0)
            ' Written to the setting here but stored only on MouseUp.
            settings.PosX = newXPos
            settings.PosY = newYPos
            e.Handled = True
        ElseIf Me._CurrentlyResizingItem Then
            ' New size is the starting size plus the pointer's travel: starting at 120 by 100 and
            ' moving (+50, -30) gives 170 by 70, and the height is then raised to the 100 minimum.
            Dim changeX As Double = Me._CurrentMouseMovementPoint.X - Me._DragControlAnchorPoint.X
            Dim changeY As Double = Me._CurrentMouseMovementPoint.Y - Me._DragControlAnchorPoint.Y
            Dim newWidth As Double = changeX + Me._ResizeStartingWidth
            Dim newHeight As Double = changeY + Me._ResizeStartingHeight
            If newWidth < 100 Then
                newWidth = 100
            End If
            If newHeight < 100 Then
                newHeight = 100
            End If
            ' Only the setting is changed here; the item's own Width and Height are not set in
            ' this method.
            settings.Width = newWidth
            settings.Height = newHeight
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Clicks without an active gesture do nothing and trigger no store.
    ''' </summary>
    Private Sub DashBoard_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If Me._MouseInteractionItem Is Nothing Then
            Return
        End If
        Me._MouseInteractionItem.ReleaseMouseCapture()
        Me._CurrentlyDraggingItem = False
        Me._CurrentlyResizingItem = False
        Me._MouseInteractionItem = Nothing
        ' Resets to the default point (0, 0).
        Me._DragItemAnchorPoint = Nothing
        StoreSettings()
    End Sub

    Private Sub SetNewMousePosition(position As Point)
        Me.CurrentMouseX = position.X
        Me.CurrentMouseY = position.Y
        ' Places the readout 20 units right of and below the pointer.
        Me.MouseFollowerControl.Margin = New Thickness(position.X + 20, position.Y + 20, 0, 0)
    End Sub

    ''' <summary>
    ''' Numbers dashboard items by their place among ContentGrid children: children A, B, C get 0,
    ''' 1, 2, and after PushItemToTop(A) they become B 0, C 1, A 2; items in the dictionary but not
    ''' on the grid keep their old value.
    ''' </summary>
    Private Sub UpdateCurrentZIndices()
        Dim itemList As List(Of simonDashboardItem) = Me.ContentGrid.Children.OfType(Of simonDashboardItem)().ToList()
        Dim currentZIndexCollection As Dictionary(Of simonDashboardItem, Integer) = Enumerable.Range(0, itemList.Count).ToDictionary(Function(i) itemList(i), Function(x) x)
        If Me._ItemCollection IsNot Nothing Then
            For Each pair As KeyValuePair(Of simonDashboardItem, clsDashboardItemSetting) In Me._ItemCollection
                Dim item As simonDashboardItem = pair.Key
                Dim setting As clsDashboardItemSetting = pair.Value
                If Not currentZIndexCollection.ContainsKey(item) Then
                    Continue For
                End If
                Dim currentZIndex As Integer = currentZIndexCollection(item)
                setting.ZIndex = currentZIndex
            Next
        End If
    End Sub

#End Region 'Handle Dashboard Events

#Region "Tester-Code"

    ''' <summary>
    ''' With no alpha the brush is fully opaque (255).
    ''' </summary>
    Private Function GetRandomBrush(Optional alpha As Byte? = Nothing) As SolidColorBrush
        Dim r As Byte = GetRandomRGBValue()
        Dim g As Byte = GetRandomRGBValue()
        Dim b As Byte = GetRandomRGBValue()
        Dim a As Byte = If(alpha, CByte(255))
        Dim brushColor As Color = Color.FromArgb(a, r, g, b)
        Return New SolidColorBrush(brushColor)
    End Function

    ''' <summary>
    ''' One shared generator for all instances, so instances created close together do not repeat
    ''' the same sequence.
    ''' </summary>
    Private Shared ReadOnly _Random As New Random()

    Private Function GetRandomRGBValue() As Byte
        ' The upper bound is exclusive, so values are 0 to 255 and always fit a Byte.
        Return CByte(_Random.Next(0, 256))
    End Function

    ''' <summary>
    ''' Returns 1 or -1 with equal odds.
    ''' </summary>
    Private Function GetRandomSign() As Integer
        Return If(_Random.Next(0, 2) = 1, 1, -1)
    End Function

#End Region

End Class
