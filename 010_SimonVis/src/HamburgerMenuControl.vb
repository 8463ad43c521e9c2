' Hosts a hamburger menu whose items each name a target of type T and shows one page per target,
' with each page built on first use by a subclass. An invoked menu item passes its target to
' MenuItemSelected. That method reuses a cached page or asks InitControl for a new one, binds the
' page's developer-mode flag to this host, caches it and makes it the SelectedControl.
' SetDeveloperMode flips the host flag, which reaches every cached page through those bindings,
' and shows or hides development-only items. CleanUp unbinds and releases every cached page, so
' later selections build fresh ones.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports MahApps.Metro.Controls

Public Class HamburgerMenuControl(Of T)
    Inherits SimonControlBase
    ''' <summary>
    ''' Pages keyed by menu target; each entry is created once by MenuItemSelected and removed only
    ''' by CleanUp.
    ''' </summary>
    Protected ReadOnly _StoredControls As New Dictionary(Of T, OptionBase)
    Private _SelectedControl As UserControl
    Private _HamburgerMenuItems As New ObservableCollection(Of OptionMenuItem(Of T))
    Private _DeveloperModeActive As Boolean = False

    Public Property SelectedControl As UserControl
        Get
            Return _SelectedControl
        End Get
        Set(value As UserControl)
            _SelectedControl = value
            RaisePropertyChanged("SelectedControl")
        End Set
    End Property

    Public Property HamburgerMenuItems As ObservableCollection(Of OptionMenuItem(Of T))
        Get
            Return _HamburgerMenuItems
        End Get
        Set(value As ObservableCollection(Of OptionMenuItem(Of T)))
            _HamburgerMenuItems = value
            RaisePropertyChanged("HamburgerMenuItems")
        End Set
    End Property

    ''' <summary>
    ''' Items that are not OptionMenuItem(Of T) are ignored. Any exception, including one from
    ''' InitControl, is logged and swallowed. Because the cache Add is then not reached, the next
    ''' click on that item tries to build its page again.
    ''' </summary>
    Protected Sub HamburgerMenu_ItemInvoked(sender As Object, e As HamburgerMenuItemInvokedEventArgs)
        Try
            Dim newItem As Object = e.InvokedItem
            If newItem IsNot Nothing Then
                If TypeOf newItem Is OptionMenuItem(Of T) Then
                    Dim moduleItem As OptionMenuItem(Of T) = CType(newItem, OptionMenuItem(Of T))
                    Dim moduleType As T = moduleItem.MenuTarget
                    MenuItemSelected(moduleType)
                End If
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The ContainsKey check keeps Add from ever seeing a duplicate key. A Nothing result from
    ''' InitControl is still cached, so later selections of that target leave SelectedControl as it
    ''' was.
    ''' </summary>
    Protected Sub MenuItemSelected(target As T)
        Dim selectedControlItem As OptionBase = Nothing
        Dim myCache As clsCache = CacheInstance
        If _StoredControls.ContainsKey(target) Then
            selectedControlItem = _StoredControls(target)
        Else
            selectedControlItem = InitControl(target, myCache)
            CreateDeveloperModeBinding(selectedControlItem)
            _StoredControls.Add(target, selectedControlItem)
        End If

        ' Set as current
        If selectedControlItem IsNot Nothing Then
            SelectedControl = selectedControlItem
        End If
    End Sub

    ''' <summary>
    ''' Subclasses build the page for a target here; it runs at most once per target between CleanUp
    ''' calls.
    ''' </summary>
    Protected Overridable Function InitControl(target As T, cache As clsCache) As OptionBase
        Return Nothing
    End Function

    ''' <summary>
    ''' Target shown after developer mode is switched off; subclasses override it.
    ''' </summary>
    Protected Overridable Function GetDefaultMenuOption() As T
        Return Nothing
    End Function

    Public Sub CleanUp()
        ' The binding is cleared before the subclass hook runs, so the page no longer follows this
        ' host while it is being released. Clearing the dictionary afterwards makes the next
        ' selection call InitControl again.
        For Each item In _StoredControls
            ClearDeveloperModeBinding(item.Value)
            CleanUpControl(item.Key, item.Value)
        Next
        _StoredControls.Clear()
    End Sub

    Protected Overridable Sub CleanUpControl(itemType As T, item As OptionBase)
    End Sub

    Protected Sub CreateDeveloperModeBinding(item As OptionBase)
        If item Is Nothing Then Return
        Dim bindingDev As Binding
        ' Binds to this host's DeveloperModeActive; the binding updates because that property's
        ' setter raises PropertyChanged.
        bindingDev = New Binding() With {.Source = Me, .Path = New PropertyPath("DeveloperModeActive")}
        item.SetBinding(OptionBase.DeveloperModeActiveProperty, bindingDev)
    End Sub

    Protected Sub ClearDeveloperModeBinding(item As OptionBase)
        If item Is Nothing Then Return
        item.ClearValue(OptionBase.DeveloperModeActiveProperty)
    End Sub

    Public Property DeveloperModeActive As Boolean
        Get
            Return _DeveloperModeActive
        End Get
        Set(value As Boolean)
            _DeveloperModeActive = value
            RaisePropertyChanged("DeveloperModeActive")
        End Set
    End Property

    Public Sub SetDeveloperMode(isActive As Boolean)
        DeveloperModeActive = isActive
        ' Development-only items follow the flag: visible while active, hidden otherwise.
        For Each item In HamburgerMenuItems.Where(Function(x) x.IsDevelopmentProperty).ToList
            item.IsVisible = isActive
        Next

        ' Reset selected item
        If Not isActive Then
            ' Turning the mode off moves from the current page to the default option, since the
            ' current page's menu item may just have been hidden.
            MenuItemSelected(GetDefaultMenuOption())
        End If
    End Sub
End Class

Public Class OptionBase
    Inherits SimonControlBase

    Public Shared ReadOnly DeveloperModeActiveProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(DeveloperModeActive),
            GetType(Boolean),
            GetType(OptionBase),
            New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf DeveloperModeActiveChanged))

    Public Event Busy As EventHandler(Of BusyEventArgs)
    Public Event ToastNotification As EventHandler(Of ToastNotificationEventArgs)

    Protected Sub RaiseBusy(isBusy As Boolean, Optional message As String = "")
        RaiseEvent Busy(Me, New BusyEventArgs(isBusy, message))
    End Sub

    Protected Sub RaiseToastNotification(message As String)
        RaiseEvent ToastNotification(Me, New ToastNotificationEventArgs(message))
    End Sub

    Public Property DeveloperModeActive As Boolean
        Get
            Return DirectCast(GetValue(DeveloperModeActiveProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(DeveloperModeActiveProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Values written through the binding or SetValue bypass the CLR setter, so the change is
    ''' re-announced through RaisePropertyChanged for listeners that watch property-change
    ''' notifications.
    ''' </summary>
    Private Shared Sub DeveloperModeActiveChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Return
        If Not TypeOf d Is OptionBase Then Return
        Dim tmpControl = CType(d, OptionBase)
        tmpControl.RaisePropertyChanged("DeveloperModeActive")
    End Sub

End Class

Public Class OptionMenuItem(Of T)
    Inherits HamburgerMenuIconItem

    Public Shared ReadOnly IsDevelopmentPropertyProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(IsDevelopmentProperty),
            GetType(Boolean),
            GetType(OptionMenuItem(Of T)),
            New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf IsDevelopmentPropertyChanged))

    ''' <summary>
    ''' Holds the target that ItemInvoked hands to MenuItemSelected; it is registered without a
    ''' change callback.
    ''' </summary>
    Public Shared ReadOnly MenuTargetProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(MenuTarget), GetType(T), GetType(OptionMenuItem(Of T)))

    Public Sub New()
    End Sub

    Public Property IsDevelopmentProperty As Boolean
        Get
            Return DirectCast(GetValue(IsDevelopmentPropertyProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsDevelopmentPropertyProperty, value)
        End Set
    End Property

    Private Shared Sub IsDevelopmentPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Property MenuTarget As T
        Get
            Return DirectCast(GetValue(MenuTargetProperty), T)
        End Get
        Set(ByVal value As T)
            SetValue(MenuTargetProperty, value)
        End Set
    End Property

    Private Shared Sub MenuTargetChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

End Class
