' Lets the user filter the cached data configurations by plain text or by regular expression and
' tick some of them. The constructor wraps every cache entry in a DKSearchItem and attaches
' DataKonfigFilter to the collection's default view. Each search-related setter rebuilds the regex
' where needed and refreshes that view, so the filter runs again. On load the TargetDK name is
' looked up in the cache. The confirm button collects the ticked items, stores them in
' SelectedDataKonfigs, posts their names for the resolved target through the websocket sender and
' raises DataKonfigsSelected.
Imports System.Text.RegularExpressions
Imports System.Windows
Imports SiMon_Classes

''' <summary>
''' Allows the user to search all DK of the current application and returns a list of clsDataKonfig selected by the user.
''' </summary>
Partial Public Class simonDKSearcher
    Inherits SimonControlBase

    ''' <summary>
    ''' Filled from the TargetDK name when the control loads; while it is Nothing, the confirm
    ''' button skips the websocket post.
    ''' </summary>
    Private _TargetDK As clsDataKonfig = Nothing

    Private _Regex As Regex = Nothing
    ''' <summary>
    ''' True only while _Regex holds a pattern compiled from the current SearchExpression with
    ''' EnableRegex on.
    ''' </summary>
    Private _RegexHasBeenInitialised As Boolean = False

    Private _SearchExpression As String
    Property SearchExpression As String
        Get
            Return _SearchExpression
        End Get
        Set(value As String)
            _SearchExpression = value
            ' The regex is rebuilt before the refresh, so the filter already sees the new pattern.
            UpdateRegexStatus()
            UpdateFilter()
            RaisePropertyChanged("SearchExpression")
        End Set
    End Property

    Private _IncludeDKSName As Boolean = True
    Property IncludeDKSName As Boolean
        Get
            Return _IncludeDKSName
        End Get
        Set(value As Boolean)
            _IncludeDKSName = value
            UpdateFilter()
            RaisePropertyChanged("IncludeDKSName")
        End Set
    End Property

    Private _IncludeDKBez As Boolean = True
    Property IncludeDKBez As Boolean
        Get
            Return _IncludeDKBez
        End Get
        Set(value As Boolean)
            _IncludeDKBez = value
            UpdateFilter()
            RaisePropertyChanged("IncludeDKBez")
        End Set
    End Property

    Private _ShowSystemDKs As Boolean
    Property ShowSystemDKs As Boolean
        Get
            Return _ShowSystemDKs
        End Get
        Set(value As Boolean)
            _ShowSystemDKs = value
            UpdateFilter()
            RaisePropertyChanged("ShowSystemDKs")
        End Set
    End Property

    Private _EnableRegex As Boolean
    Property EnableRegex As Boolean
        Get
            Return _EnableRegex
        End Get
        Set(value As Boolean)
            _EnableRegex = value
            UpdateRegexStatus()
            UpdateFilter()
            RaisePropertyChanged("EnableRegex")
        End Set
    End Property

    ''' <summary>
    ''' Holds one wrapper per cache entry; the filter only hides items, it never removes them.
    ''' </summary>
    Private _SelectableDataKonfigs As Collections.ObjectModel.ObservableCollection(Of DKSearchItem)
    Property SelectableDataKonfigs As Collections.ObjectModel.ObservableCollection(Of DKSearchItem)
        Get
            Return _SelectableDataKonfigs
        End Get
        Set(value As Collections.ObjectModel.ObservableCollection(Of DKSearchItem))
            _SelectableDataKonfigs = value
            RaisePropertyChanged("SelectableDataKonfigs")
        End Set
    End Property

    Private _SelectableDataKonfigsView As System.ComponentModel.ICollectionView
    Property SelectableDataKonfigsView As System.ComponentModel.ICollectionView
        Get
            Return _SelectableDataKonfigsView
        End Get
        Set(value As System.ComponentModel.ICollectionView)
            _SelectableDataKonfigsView = value
            RaisePropertyChanged("SelectableDataKonfigsView")
        End Set
    End Property

    Private _SelectedDataKonfigs As Collections.Generic.List(Of clsDataKonfig)
    Property SelectedDataKonfigs As Collections.Generic.List(Of clsDataKonfig)
        Get
            Return _SelectedDataKonfigs
        End Get
        Private Set(value As Collections.Generic.List(Of clsDataKonfig))
            _SelectedDataKonfigs = value
            RaisePropertyChanged("SelectedDataKonfigs")
        End Set
    End Property

    ''' <summary>
    ''' Clears the regex when regex mode is off or the expression is blank. An invalid pattern
    ''' throws in the Regex constructor; the empty Catch then leaves both fields as they were.
    ''' </summary>
    Private Sub UpdateRegexStatus()
        Dim regExpr = SearchExpression
        If EnableRegex = False Then
            _RegexHasBeenInitialised = False
            _Regex = Nothing
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(regExpr) Then
            _RegexHasBeenInitialised = False
            _Regex = Nothing
        Else
            Try
                Dim newRegex = New Regex(regExpr)
                If newRegex IsNot Nothing Then
                    _RegexHasBeenInitialised = True
                    _Regex = newRegex
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
        ' CacheInstance.NewDKCacheDictionary is read once here, so entries added to the cache
        ' later do not appear.
        Dim list = CacheInstance.NewDKCacheDictionary.Select(Function(x) x.Value)
        SelectableDataKonfigs = New Collections.ObjectModel.ObservableCollection(Of DKSearchItem)(list.Select(Function(x) New DKSearchItem(x)))
        ' UpdateFilter calls Refresh on this view, so the view must exist before any filtering
        ' setter runs.
        SelectableDataKonfigsView = System.Windows.Data.CollectionViewSource.GetDefaultView(SelectableDataKonfigs)
        SelectableDataKonfigsView.Filter = AddressOf DataKonfigFilter
    End Sub

    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)
        Dim cache = CacheInstance()
        If cache Is Nothing Then Exit Sub

        FindAndSetTargetDK(cache)
    End Sub

    Private Sub FindAndSetTargetDK(cache As clsCache)
        Dim tdkname = TargetDK
        ' TargetDK defaults to an empty string, so no lookup is done unless the caller sets it.
        If String.IsNullOrWhiteSpace(tdkname) = True Then Exit Sub

        Dim tdk As clsDataKonfig = Nothing

        ' If the dictionary is Nothing, result is Nothing, the comparison is not True, and
        ' _TargetDK gets the still-Nothing tdk.
        Dim result = cache.NewDKCacheDictionary?.TryGetValue(tdkname, tdk)
        If result = False Then Exit Sub
        _TargetDK = tdk
    End Sub

    Private Function DataKonfigFilter(item As Object) As Boolean
        If item Is Nothing OrElse TypeOf item Is DKSearchItem = False Then Return False

        Dim tItem = DirectCast(item, DKSearchItem)
        Dim adk = tItem.DK

        ' When ShowSystemDKs is off, an entry is hidden if its name starts with "@" or "xNet", or
        ' if its ID is negative.
        If ShowSystemDKs = False AndAlso (Not (adk.sName.StartsWith("@") = False AndAlso adk.ID >= 0) OrElse adk.sName.StartsWith("xNet")) Then Return False

        ' A blank search shows every entry that passed the rule above.
        If String.IsNullOrWhiteSpace(SearchExpression) Then Return True

        Dim regOrSearch As Func(Of String, Boolean)
        ' If regex mode is on but no pattern compiled, the search falls back to plain substring
        ' matching.
        If EnableRegex AndAlso _RegexHasBeenInitialised Then
            regOrSearch = Function(input)
                              Return _Regex.IsMatch(input)
                          End Function
        Else
            regOrSearch = Function(input)
                              ' This is a case-sensitive invariant-culture substring test. For
                              ' example, "Temp" in "RoomTemp" gives index 4, so it matches, while
                              ' "temp" gives -1 and does not.
                              Return Globalization.CultureInfo.InvariantCulture.CompareInfo.IndexOf(input, SearchExpression) >= 0
                          End Function
        End If

        If regOrSearch IsNot Nothing Then
            ' The name and the description are each checked only when their include flag is set.
            ' If neither matches, the function ends without a Return and so yields False.
            If IncludeDKSName AndAlso regOrSearch(adk.sName) = True Then Return True
            If IncludeDKBez AndAlso regOrSearch(adk.bez) = True Then Return True
        Else
            Return True
        End If
    End Function

    Private Sub UpdateFilter()
        SelectableDataKonfigsView.Refresh()
    End Sub

    ''' <summary>
    ''' Reads the full collection rather than the view, so ticked items that the current filter
    ''' hides are still returned, in cache order.
    ''' </summary>
    Private Function GetSelectedDataKonfigs() As List(Of clsDataKonfig)
        Return SelectableDataKonfigs.Where(Function(x) x.IsSelected = True).Select(Function(x) x.DK).ToList
    End Function

#Region "TargetDK"

    'The name of the datakonfig to be enhanced with RegisteredVars -- mustbe set by the calling client
    Public Property TargetDK As String
        Get
            Return GetValue(TargetDKProperty)
        End Get
        Set(value As String)
            SetValue(TargetDKProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The default value is an empty string. The change callback does nothing; the name is resolved
    ''' only in Control_Loaded.
    ''' </summary>
    Public Shared ReadOnly TargetDKProperty As DependencyProperty = DependencyProperty.Register("TargetDK", GetType(String), GetType(simonDKSearcher), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TargetDKChanged))

    Private Shared Sub TargetDKChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub

#End Region
#Region "_DataKonfigs_"

    ''' <summary>
    ''' Exceptions anywhere in this sequence are logged, and the steps after the failing one are
    ''' skipped. That includes the event.
    ''' </summary>
    Private Sub SetSelectedDataKonfigs_Button_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim dks = GetSelectedDataKonfigs()
            SelectedDataKonfigs = dks

            ' Names are joined with "|". For example, selections A and B give "A|B", which is both
            ' written to the console and posted.
            Dim nameList As String = String.Join("|", dks.Select(Function(x) x.sName))
            Dim r = SiMon_Languages.Resources.result
            Dim msg As String = String.Format(r, nameList)
            Console.WriteLine(msg)

            If _TargetDK IsNot Nothing Then
                With CacheInstance()
                    ' The target configuration and the joined name list are sent together, with an
                    ' empty string as the third argument.
                    .WebsocketSender.PostDKToWebsocket(_TargetDK, nameList, "")
                End With
            End If

            RaiseDataKonfigsSelected(dks)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    'EVENT: DataKonfigsSelected
    Public Event DataKonfigsSelected As EventHandler(Of List(Of clsDataKonfig))
    Private Sub RaiseDataKonfigsSelected(dks As List(Of clsDataKonfig))
        RaiseEvent DataKonfigsSelected(Me, dks)
    End Sub

#End Region

    ''' <summary>
    ''' Wraps one clsDataKonfig with a bindable tick flag, leaving the configuration itself
    ''' unchanged.
    ''' </summary>
    Public Class DKSearchItem
        Implements ComponentModel.INotifyPropertyChanged

        Sub New(dK As clsDataKonfig)
            Me.DK = dK
        End Sub

        Private _IsSelected As Boolean
        Property IsSelected As Boolean
            Get
                Return _IsSelected
            End Get
            Set(value As Boolean)
                _IsSelected = value
                ' Raising the notification lets bound check boxes reflect changes made in code.
                RaisePropertyChanged("IsSelected")
            End Set
        End Property

        Private _DK As clsDataKonfig
        Public Property DK As clsDataKonfig
            Get
                Return _DK
            End Get
            Private Set(value As clsDataKonfig)
                _DK = value
            End Set
        End Property

        'EVENT: PropertyChanged
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Passing no name fills in the caller's member name. IsSelected passes its name
        ''' explicitly.
        ''' </summary>
        Private Sub RaisePropertyChanged(<System.Runtime.CompilerServices.CallerMemberName> Optional ByVal propertyName As String = "")
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

End Class
