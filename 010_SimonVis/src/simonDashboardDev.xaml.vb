' A developer options page that lists the cached XAML schemas and lets the user open a schema's
' code in a modal window or request that the selected schema be added to the dashboard. The list
' is copied from the cache when the page is built. The selected schema and the replace text are
' kept in properties that raise change notification. The add button turns them into a
' XAMLSchemaItem and hands it to the owner through the AddXAMLSchema event.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Forms
Imports CommunityToolkit.Mvvm.ComponentModel
Imports SiMon
Imports SiMon_Classes
Imports SiMon_Common

Public Class simonDashboardDev
    Inherits OptionBase

#Region "Private Fields"
    Private ReadOnly _Cache As clsCache
#End Region

#Region "Public Properties"
    Private _AllXAMLSchemas As ObservableCollection(Of clsSchemaXAML)

    ''' <summary>
    ''' The setter raises notification, so replacing the whole collection also refreshes anything
    ''' bound to it.
    ''' </summary>
    Public Property AllXAMLSchemas As ObservableCollection(Of clsSchemaXAML)
        Get
            Return _AllXAMLSchemas
        End Get
        Set(ByVal value As ObservableCollection(Of clsSchemaXAML))
            _AllXAMLSchemas = value
            RaisePropertyChanged("AllXAMLSchemas")
        End Set
    End Property

    Private _SelectedXAMLSchema As clsSchemaXAML
    Public Property SelectedXAMLSchema As clsSchemaXAML
        Get
            Return _SelectedXAMLSchema
        End Get
        Set(ByVal value As clsSchemaXAML)
            _SelectedXAMLSchema = value
            RaisePropertyChanged("SelectedXAMLSchema")
        End Set
    End Property

    Private _SelectedReplaces As String
    Public Property SelectedReplaces As String
        Get
            Return _SelectedReplaces
        End Get
        Set(ByVal value As String)
            _SelectedReplaces = value
            RaisePropertyChanged("SelectedReplaces")
        End Set
    End Property

#End Region

#Region "Constructor"
    Public Sub New(dashboard As simonDashboard, cache As clsCache)
        Me.InitializeComponent()
        _Cache = cache
        ' Copies the cached schemas into a new collection, so changing this list leaves
        ' cache.CachedSchemaXAML untouched.
        Me.AllXAMLSchemas = New ObservableCollection(Of clsSchemaXAML)(cache.CachedSchemaXAML)
        ' The DataContext is the dashboard rather than this page, so XAML bindings resolve against
        ' the dashboard unless they name another source.
        Me.DataContext = dashboard
    End Sub

    Private Sub OpenSchemaCode_Button_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' The clicked element's Tag carries the schema, and a sender that is not an element or
            ' has no schema tag ends the click quietly.
            If sender Is Nothing OrElse TypeOf sender IsNot FrameworkElement Then Return
            Dim ButtonObject As FrameworkElement = CType(sender, FrameworkElement)
            Dim Schema As clsSchemaXAML = ButtonObject.GetTag(Of clsSchemaXAML)()
            If Schema Is Nothing Then Return

            Dim SchemaWindow As New winSchemaXAML(Schema)
            ' ShowDialog blocks until the code window is closed.
            SchemaWindow.ShowDialog()
        Catch ex As Exception
            ' Errors are logged and not rethrown, so a failing click stops here.
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub AddSchema_Button_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim schema As clsSchemaXAML = Me.SelectedXAMLSchema
            If schema Is Nothing Then Return

            Dim newItem As New XAMLSchemaItem
            newItem.Description = schema.bez
            newItem.SchemaName = schema.sName
            ' A null replace text becomes an empty string, so ReplaceTags is never Nothing.
            newItem.ReplaceTags = If(Me.SelectedReplaces, "")
            RaiseAddXAMLSchema(newItem)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region

#Region "Public Events"

    Public Event AddXAMLSchema As EventHandler(Of XAMLSchemaItem)

    Private Sub RaiseAddXAMLSchema(schema As XAMLSchemaItem)
        RaiseEvent AddXAMLSchema(Me, schema)
    End Sub

#End Region

End Class
