Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Data
Imports SiMon_Classes


Public Class winDebugDKWindow
    Inherits MahApps.Metro.Controls.MetroWindow
    Implements INotifyPropertyChanged

    Private _DKCollectionList As List(Of clsDataKonfig)
    Private _DKCollectionView As ICollectionView
    Private _DataKonfigDetail As ucDebugDKDetail
    ''' <summary>
    ''' Starts True, so the detail column is visible, though empty, until the first double-click.
    ''' </summary>
    Private _ShowDetails As Boolean = True
    Private _SelectedDK As clsDataKonfig

    ''' <summary>
    ''' Constructor for the winDebugDKWindow class.
    ''' </summary>
    ''' <param name="DKCollection">The collection of clsDataKonfig objects.</param>
    ''' <exception cref="ArgumentNullException">Thrown if the DKCollection parameter is null.</exception>
    Public Sub New(ByVal DKCollection As clsObservableConcurrentDictionary(Of String, clsDataKonfig))
        InitializeComponent()
        If DKCollection Is Nothing Then
            Throw New ArgumentNullException(NameOf(DKCollection))

        End If

        ' ToList takes a snapshot of the dictionary's values: entries added to or removed from the
        ' dictionary later do not appear in this window.
        Me.DKCollectionList = DKCollection.Values.ToList()
        Me.DKCollectionView = CollectionViewSource.GetDefaultView(Me.DKCollectionList)
        ' "sName" must match the clsDataKonfig property name exactly, because the view looks it up
        ' by string.
        Me.DKCollectionView.SortDescriptions.Add(New SortDescription("sName", ListSortDirection.Ascending))

        ' The filter runs only when the view is refreshed, which happens on each key release in
        ' textBox1.
        Me.DKCollectionView.Filter = AddressOf Filter
    End Sub


    ''' <summary>
    ''' Reads textBox1 live on every call. A row stays if its name, description or last value
    ''' contains the text, ignoring case. For example, "temp" keeps a row whose description is "Room
    ''' Temperature". Objects that are not clsDataKonfig are dropped.
    ''' </summary>
    Private Function Filter(ByVal o As Object) As Boolean

        Dim filterText As String = Me.textBox1.Text

        If String.IsNullOrWhiteSpace(filterText) Then Return True ' Return true if the filter text is null or whitespace. This is to ensure that the default filter does not filter out any items when the application is first loaded or when the filter text is cleared.

        If o Is Nothing Then Return False

        If Not TypeOf (o) Is clsDataKonfig Then Return False

        Dim dk As clsDataKonfig = CType(o, clsDataKonfig)

        Dim hasmatchingTopic As Boolean = dk.sName.Contains(filterText, StringComparison.OrdinalIgnoreCase)
        Dim hasMatchingDescription As Boolean = dk.bez.Contains(filterText, StringComparison.OrdinalIgnoreCase)
        Dim hasMatchingValue As Boolean = dk.LastValue.Contains(filterText, StringComparison.OrdinalIgnoreCase)

        Dim ret As Boolean = hasmatchingTopic OrElse hasMatchingValue OrElse hasMatchingDescription

        Return ret


    End Function

    ''' <summary>
    ''' List of dk 
    ''' </summary>
    ''' <returns></returns>
    Public Property DKCollectionList As List(Of clsDataKonfig)
        Get
            Return _DKCollectionList
        End Get
        Set(value As List(Of clsDataKonfig))
            _DKCollectionList = value
            RaisePropertyChanged
        End Set
    End Property

    ''' <summary>
    ''' CollectionView for the DKCollectionList so we can sort and filter the list without modifying the underlying collection. Empty for now, to be populated in the constructor
    ''' </summary>
    ''' <returns></returns>
    Public Property DKCollectionView As ICollectionView
        Get
            Return _DKCollectionView
        End Get
        Set(value As ICollectionView)
            _DKCollectionView = value
            RaisePropertyChanged
        End Set
    End Property

    ''' <summary>
    ''' User Control for displaying the selected DK's details. Nothing for now, to be populated when a DK is selected
    ''' </summary>
    ''' <returns></returns>
    Public Property DataKonfigDetail As ucDebugDKDetail
        Get
            Return _DataKonfigDetail
        End Get
        Set(value As ucDebugDKDetail)
            ' Detaches the previous control's handler before replacing it, so only the current
            ' detail control can hide the panel.
            If _DataKonfigDetail IsNot Nothing Then
                RemoveHandler _DataKonfigDetail.WantsToClose, AddressOf ucDebugDKDetail_WantsToClose
            End If

            _DataKonfigDetail = value
            RaisePropertyChanged
            If _DataKonfigDetail IsNot Nothing Then
                AddHandler _DataKonfigDetail.WantsToClose, AddressOf ucDebugDKDetail_WantsToClose
            End If

        End Set
    End Property

    ''' <summary>
    ''' Prop to control which grid the window displays
    ''' </summary>
    ''' <returns></returns>
    Public Property ShowDetails As Boolean
        Get
            Return _ShowDetails
        End Get
        Set(value As Boolean)
            _ShowDetails = value
            RaisePropertyChanged
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the currently selected DK.
    ''' </summary>
    ''' <returns>The currently selected DK.</returns>
    Public Property SelectedDK As clsDataKonfig
        Get
            Return _SelectedDK
        End Get
        Set(value As clsDataKonfig)
            _SelectedDK = value
            RaisePropertyChanged
        End Set
    End Property

    ''' <summary>
    ''' Event handler for the MouseDoubleClick event of the item ListView.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The event data.</param>
    Private Sub Item_ListView_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        ' SelectedDK is kept up to date by the two-way SelectedItem binding; a double-click with
        ' no row selected does nothing.
        Dim tmpDK As clsDataKonfig = SelectedDK
        If tmpDK Is Nothing Then Return

        ' A new detail control is built on each double-click and replaces the previous one through
        ' the DataKonfigDetail setter.
        Dim detailControl As New ucDebugDKDetail(tmpDK)
        Me.DataKonfigDetail = detailControl

        Me.ShowDetails = True

    End Sub

    ''' <summary>
    ''' Event handler for the KeyUp event of the textBox1 TextBox. It refreshes the DKCollectionView to apply the filter based on the current text in textBox1.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The event data.</param>
    Private Sub textBox1_KeyUp(sender As Object, e As Input.KeyEventArgs)
        ' Every key release, including arrow and modifier keys, re-runs the filter over the whole
        ' list.
        Me.DKCollectionView.Refresh()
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

    ''' <summary>
    ''' Used to close the detail flyout
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ucDebugDKDetail_WantsToClose(sender As Object, e As WantsToCloseEventArgs)
        ' Only hides the panel; the detail control stays assigned until the next double-click
        ' replaces it.
        Me.ShowDetails = False
    End Sub
End Class
