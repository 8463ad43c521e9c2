' Turns two delimited strings into the drop-down's items, preselects the item matching a cached
' data configuration's last value, and sends the user's picks over the websocket sender. On
' Loaded, the order matters: DataContext is set to the cache dictionary, then items are built,
' then the item whose Value equals the cached LastValue is selected. A change to ValueList
' rebuilds the items. A change to DisplayValueList does not rebuild them. A selection is posted
' only when it differs from the cached LastValue, so the preselection made on load does not send
' anything back.
Imports System.Collections.Concurrent
Imports System.Windows
Imports System.Windows.Controls
Imports SiMon_Classes

Public Class simonComboBox
    Inherits SimonControlBase
    Private m_DoActivityLog As Integer
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty = DependencyProperty.Register("TargetDataKonfig", GetType(String), GetType(simonComboBox), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, (AddressOf TargetDataKonfigChanged)))
    Public Property TargetDataKonfig As String
        Get
            Return DirectCast(GetValue(TargetDataKonfigProperty), String)
        End Get
        Set(value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property
    Private Shared Sub TargetDataKonfigChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly ValueListProperty As DependencyProperty = DependencyProperty.Register("ValueList", GetType(String), GetType(simonComboBox), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, (AddressOf ValueListChanged)))
    Public Property ValueList As String
        Get
            Return DirectCast(GetValue(ValueListProperty), String)
        End Get
        Set(value As String)
            SetValue(ValueListProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Each new ValueList rebuilds ItemsSource, which drops the current selection. DisplayValueList
    ''' is read only during that rebuild.
    ''' </summary>
    Private Shared Sub ValueListChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim ctrl As SimonVis.simonComboBox = DirectCast(d, SimonVis.simonComboBox)
            ctrl.LoadComboBoxValues()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly DisplayValueListProperty As DependencyProperty = DependencyProperty.Register("DisplayValueList", GetType(String), GetType(simonComboBox), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, (AddressOf DisplayValueListChanged)))
    Public Property DisplayValueList As String
        Get
            Return DirectCast(GetValue(DisplayValueListProperty), String)
        End Get
        Set(value As String)
            SetValue(DisplayValueListProperty, value)
        End Set
    End Property
    Private Shared Sub DisplayValueListChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly DoActivityLogProperty As DependencyProperty = DependencyProperty.Register("DoActivityLog", GetType(Integer), GetType(simonComboBox), New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.AffectsRender, (AddressOf DoActivityLogChanged)))
    Public Property DoActivityLog As Integer
        Get
            Return DirectCast(GetValue(DoActivityLogProperty), Integer)
        End Get
        Set(value As Integer)
            SetValue(DoActivityLogProperty, value)
        End Set
    End Property
    Private Shared Sub DoActivityLogChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
    Private Sub simonComboBox_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized

    End Sub
    ''' <summary>
    ''' LoadComboBoxValues must run before SetSelectedItemOnInitialLoad, because the latter searches
    ''' cb.ItemsSource and exits when it is Nothing or empty.
    ''' </summary>
    Private Sub simonComboBox_Loaded(sender As Object, e As EventArgs) Handles Me.Loaded
        Me.DataContext = CacheInstance.NewDKCacheDictionary
        Me.LoadComboBoxValues()
        Me.SetSelectedItemOnInitialLoad()
    End Sub

    ''' <summary>
    ''' Exits on a cleared selection or when TargetDataKonfig is not in the cache. Otherwise it
    ''' compares the chosen Value string with the cached LastValue and stops on equality, so
    ''' reselecting the current value sends nothing.
    ''' </summary>
    Private Sub cb_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cb.SelectionChanged
        Try
            If PortingFromFramework.IsNothing(cb.SelectedItem) = True Then Return
            With CacheInstance
                Dim webSocketClientListener As IViewerWebsocketSender = .WebsocketSender
                Dim dk As clsDataKonfig = Nothing
                If CacheInstance.NewDKCacheDictionary.TryGetValue(TargetDataKonfig, dk) = True Then
                    Dim SelectedValue As String = cb.SelectedValue.ToString
                    If SelectedValue = dk.LastValue Then Exit Sub
                    ' The activity log receives the old LastValue before the post, and only when
                    ' DoActivityLog is exactly 1.
                    If Me.DoActivityLog = 1 Then
                        CacheInstance.DoActivityLogDKChange(dk.sName, dk.LastValue, SelectedValue, "")
                    End If
                    ' The cached dk itself is not updated here, so dk.LastValue keeps the old
                    ' value until something outside this method changes it.
                    webSocketClientListener.PostDKToWebsocket(dk, SelectedValue, "")
                End If
            End With
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Binding shape for one entry; DisplayMemberPath and SelectedValuePath below refer to these
    ''' property names.
    ''' </summary>
    Private Class clsSimonComboBoxItemsource
        Property DisplayName As String
        Property Value As String
    End Class
    Private Sub LoadComboBoxValues()
        Dim result As List(Of clsSimonComboBoxItemsource) = New List(Of clsSimonComboBoxItemsource)

        ' Tries '|' first and falls back to '#' only when that yields at most one entry. For
        ' example, "a#b#c" gives 1 entry with '|' and then 3 with '#', while "a|b" gives 2
        ' directly. Empty segments are dropped in both cases.
        Dim Values() As String = Me.ValueList.Split("|"c, StringSplitOptions.RemoveEmptyEntries)
        If Values.Count <= 1 Then
            Values = Me.ValueList.Split("#"c, StringSplitOptions.RemoveEmptyEntries)
        End If
        Dim DisplayValues() As String = Me.DisplayValueList.Split("|", StringSplitOptions.RemoveEmptyEntries)
        If DisplayValues.Count <= 1 Then
            DisplayValues = Me.DisplayValueList.Split("#", StringSplitOptions.RemoveEmptyEntries)
        End If

        Dim c As Integer = 0
        For Each k As String In Values
            Dim disp As String = k
            ' Display texts are paired by index and fall back to the value itself. With values
            ' a,b,c and display texts X,Y, the third pass has c=2 and 2 >= 3 is false, so "c" is
            ' shown.
            If DisplayValues.Count >= c + 1 Then disp = DisplayValues(c)
            result.Add(New clsSimonComboBoxItemsource With {.Value = k, .DisplayName = disp})
            c += 1
        Next
        ' With these paths, cb.SelectedValue is the item's Value string, which cb_SelectionChanged
        ' compares with LastValue and posts.
        cb.DisplayMemberPath = "DisplayName"
        cb.SelectedValuePath = "Value"
        cb.ItemsSource = result
    End Sub

    ''' <summary>
    ''' Returns without selecting anything when TargetDataKonfig is blank, missing from the cache,
    ''' or has a blank LastValue, or when no item's Value equals that LastValue exactly. The
    ''' comparison is a case-sensitive string equality.
    ''' </summary>
    Private Sub SetSelectedItemOnInitialLoad()
        Dim v As String = Nothing
        If String.IsNullOrWhiteSpace(Me.TargetDataKonfig) Then Exit Sub
        Dim dk As New clsDataKonfig
        If CacheInstance.NewDKCacheDictionary.TryGetValue(Me.TargetDataKonfig, dk) = False Then Exit Sub
        v = dk.LastValue
        If String.IsNullOrWhiteSpace(v) = True Then Exit Sub
        Dim d As List(Of clsSimonComboBoxItemsource) = DirectCast(cb.ItemsSource, List(Of clsSimonComboBoxItemsource))
        If d Is Nothing Then Exit Sub
        If d.Count <= 0 Then Exit Sub
        Dim s As clsSimonComboBoxItemsource = d.Find(Function(x) x.Value = v)
        If s Is Nothing Then Exit Sub
        cb.SelectedItem = s
    End Sub
End Class
