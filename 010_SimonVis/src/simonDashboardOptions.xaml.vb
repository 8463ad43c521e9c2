' A hamburger options menu for a dashboard with a content page and a developer page. InitControl
' builds the page for a menu target and subscribes to that page's AddXAMLSchema event.
' CleanUpControl removes the same subscription. Both pages' requests are re-raised as this
' control's own AddXAMLSchema event, so an owner subscribes in one place only. Content is the
' default target.
Imports CommunityToolkit.Mvvm.ComponentModel
Imports MahApps.Metro
Imports MahApps.Metro.Controls
Imports MahApps.Metro.IconPacks
Imports SiMon_Classes
Imports SiMon_Common

Public Class simonDashboardOptions
    Inherits HamburgerMenuControl(Of DashboardMenuTarget)

    Private ReadOnly _Dashboard As simonDashboard
    Public Sub New(dashboard As simonDashboard)
        Me.InitializeComponent()
        Me.DataContext = dashboard
        _Dashboard = dashboard
        Me.HamburgerMenuItems.Add(New OptionMenuItem(Of DashboardMenuTarget)() With {.Icon = New PackIconForkAwesome() With {.Kind = CType(178, PackIconForkAwesomeKind)}, .Label = SiMon_Languages.Resources.content, .MenuTarget = DashboardMenuTarget.Content})
        ' The developer entry is added with IsVisible off and is flagged as a development
        ' property.
        Me.HamburgerMenuItems.Add(New OptionMenuItem(Of DashboardMenuTarget)() With {.Icon = New PackIconForkAwesome() With {.Kind = CType(215, PackIconForkAwesomeKind)}, .Label = SiMon_Languages.Resources.develop, .IsVisible = False, .IsDevelopmentProperty = True, .MenuTarget = DashboardMenuTarget.DeveloperMenu})
    End Sub

    ''' <summary>
    ''' Any target other than Content or DeveloperMenu returns Nothing, and no handler is attached.
    ''' Only the developer page receives the cache, which fills its schema list.
    ''' </summary>
    Protected Overrides Function InitControl(target As DashboardMenuTarget, cache As clsCache) As OptionBase
        Dim result As OptionBase = Nothing
        Select Case target
            Case DashboardMenuTarget.Content
                result = New simonDashboardContentOptions(_Dashboard)
                AddHandler CType(result, simonDashboardContentOptions).AddXAMLSchema, AddressOf AddXAMLSchemaHandler
            Case DashboardMenuTarget.DeveloperMenu
                result = New simonDashboardDev(_Dashboard, cache)
                AddHandler CType(result, simonDashboardDev).AddXAMLSchema, AddressOf AddXAMLSchemaHandler

        End Select
        Return result

    End Function

    Protected Overrides Sub CleanUpControl(itemType As DashboardMenuTarget, itemControl As OptionBase)
        Select Case itemType
            Case DashboardMenuTarget.Content
                ' The type check guards the cast. Unsubscribing mirrors InitControl, so a
                ' discarded page no longer forwards schema requests through this control.
                If itemControl Is Nothing OrElse TypeOf itemControl IsNot simonDashboardContentOptions Then Return
                Dim contentOption As simonDashboardContentOptions = CType(itemControl, simonDashboardContentOptions)
                RemoveHandler contentOption.AddXAMLSchema, AddressOf AddXAMLSchemaHandler
            Case DashboardMenuTarget.DeveloperMenu
                ' This is the same guard for the developer page, and it must match the handler
                ' added in InitControl.
                If itemControl Is Nothing OrElse TypeOf itemControl IsNot simonDashboardDev Then Return
                Dim contentOption As simonDashboardDev = CType(itemControl, simonDashboardDev)
                RemoveHandler contentOption.AddXAMLSchema, AddressOf AddXAMLSchemaHandler


        End Select

    End Sub

    Protected Overrides Function GetDefaultMenuOption() As DashboardMenuTarget
        Return DashboardMenuTarget.Content
    End Function

    ''' <summary>
    ''' Re-raises the request with this control as the sender, so listeners see
    ''' simonDashboardOptions and not the originating page. The item is passed on unchanged.
    ''' </summary>
    Private Sub AddXAMLSchemaHandler(sender As Object, schema As XAMLSchemaItem)
        RaiseAddXAMLSchema(schema)
    End Sub

#Region "Public Events"

    Public Event AddXAMLSchema As EventHandler(Of XAMLSchemaItem)

    Private Sub RaiseAddXAMLSchema(schema As XAMLSchemaItem)
        RaiseEvent AddXAMLSchema(Me, schema)
    End Sub

#End Region

End Class
