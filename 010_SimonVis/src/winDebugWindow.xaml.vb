Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports PelroVan.WPF.Controls
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports MahApps.Metro.Controls

Public Class winDebugWindow
    Inherits MahApps.Metro.Controls.MetroWindow
    Implements INotifyPropertyChanged

    Private _IssueCollectionView As ICollectionView
    Private _SelectedLoggingItem As LoggingHelper

    Public Sub New(ByVal issueCollection As ObservableCollection(Of LoggingHelper))
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If issueCollection Is Nothing Then Throw New ArgumentNullException("issueCollection")
        ' The default view is shared by every binding to this same collection, so the sort added
        ' below applies there too. Because it wraps the live collection, new issues appear without
        ' reopening the window.
        Me.IssueCollectionView = CollectionViewSource.GetDefaultView(issueCollection)
        ' "Timestamp" must match the LoggingHelper property name; descending puts the newest issue
        ' first.
        Me.IssueCollectionView.SortDescriptions.Add(New SortDescription("Timestamp", ListSortDirection.Descending))

    End Sub

    ''' <summary>
    ''' CollectionView for the logging items so we can sort without modifying the underlying collection.
    ''' </summary>
    ''' <returns></returns>
    Public Property IssueCollectionView As ICollectionView
        Get
            Return _IssueCollectionView
        End Get
        Set(value As ICollectionView)
            _IssueCollectionView = value
            RaisePropertyChanged
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the currently selected LoggingItem.
    ''' </summary>
    ''' <returns>The currently selected LoggingItem.</returns>
    Public Property SelectedLoggingItem As LoggingHelper
        Get
            Return _SelectedLoggingItem
        End Get
        Set(value As LoggingHelper)
            _SelectedLoggingItem = value
            RaisePropertyChanged
        End Set
    End Property

    ''' <summary>
    ''' Event handler for the MouseDoubleClick event of the item ListView.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The event data.</param>
    Private Sub Item_ListView_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        Dim tmpLoggingItem As LoggingHelper = Me.SelectedLoggingItem
        ' Does nothing when no row is selected.
        If tmpLoggingItem Is Nothing Then Return

        Me.Detail_Editor.Text = tmpLoggingItem.FullMessage
        ' Index 1 is the Detail tab; reordering the tabs in the XAML changes which tab opens here.
        Me.Issues_TabControl.SelectedIndex = 1

    End Sub

    ''' <summary>
    ''' Raised when a property value changes.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' handles the RaisePropertyChanged event and notifies listeners when properties change.
    ''' </summary>
    ''' <param name="propertyName">The name of the property.</param>
    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub


End Class
