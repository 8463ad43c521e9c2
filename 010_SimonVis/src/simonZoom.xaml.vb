' Hosts arbitrary content inside a ZoomControl, turns touch manipulations into zoom or pan calls,
' and offers a search that zooms to elements whose name or tag matches. On load it either zooms to
' a named start element or fills the view. It does this once, unless ZoomOnEveryLoad is set. The
' search walks the logical tree under InnerContent and stores the matches in _FoundElements. It
' tracks a 1-based _CurrentIndex that SetFoundElementsText keeps in range and wraps, and the Up,
' Down and Enter handlers step through it. An optional debug window collects timestamped
' manipulation messages while it is open.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports PelroVan.WPF.Controls
Imports PelroVan.WPF.Helper
Imports System.ComponentModel

''' <summary>
''' ContentProperty lets XAML children of this control be assigned to InnerContent, which is also
''' the root that the search walks.
''' </summary>
<ContentProperty("InnerContent")>
Public Class simonZoom
    Inherits SimonControlBase
    ''' <summary>
    ''' Queried in ManipulationDelta for whether scaling or panning is currently allowed; it is
    ''' built around ZoomControl in the constructor.
    ''' </summary>
    Private _GestureDetector As GestureDetector
    ''' <summary>
    ''' Non-null only while the debug window is open; AddDebugMessage records nothing otherwise.
    ''' </summary>
    Private _DebugWindow As Window
    Private _DebugMessages As New ObjectModel.ObservableCollection(Of String)
    ''' <summary>
    ''' Set after the first Loaded zoom, so later loads keep the current view unless ZoomOnEveryLoad
    ''' is true.
    ''' </summary>
    Private _InitialLoadDone As Boolean = False

    Public Shared ReadOnly InnerContentProperty As DependencyProperty =
        DependencyProperty.Register("InnerContent",
                                    GetType(Object),
                                    GetType(simonZoom),
                                    New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf InnerContentChanged)))

    Public Shared ReadOnly InitialZoomTargetNameProperty As DependencyProperty =
            DependencyProperty.Register("InitialZoomTargetName",
                                        GetType(String),
                                        GetType(simonZoom),
                                        New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf InitialZoomTargetNameChanged)))
    ''' <summary>
    ''' Zoom factor used both for the initial load target and for every search hit.
    ''' </summary>
    Public Shared ReadOnly InitialZoomValueProperty As DependencyProperty =
            DependencyProperty.Register("InitialZoomValue",
                                        GetType(Double),
                                        GetType(simonZoom),
                                        New FrameworkPropertyMetadata(1.8, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf InitialZoomValueChanged)))
    Public Shared ReadOnly ZoomOnEveryLoadProperty As DependencyProperty =
        DependencyProperty.Register("ZoomOnEveryLoad",
                                    GetType(Boolean),
                                    GetType(simonZoom),
                                    New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf ZoomOnEveryLoadChanged)))
    Public Shared ReadOnly AllowSearchProperty As DependencyProperty =
        DependencyProperty.Register("AllowSearch",
                                    GetType(Boolean),
                                    GetType(simonZoom),
                                    New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf AllowSearchChanged)))
    ''' <summary>
    ''' When true, search and zoom match on each element's Tag; when false, on its Name.
    ''' </summary>
    Public Shared ReadOnly SearchByTagProperty As DependencyProperty =
        DependencyProperty.Register("SearchByTag",
                                    GetType(Boolean),
                                    GetType(simonZoom),
                                    New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf SearchByTagChanged)))

    Public Property InnerContent() As Object
        Get
            Return GetValue(InnerContentProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(InnerContentProperty, value)
        End Set
    End Property

    Private Shared Sub InnerContentChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property InitialZoomTargetName As String
        Get
            Return DirectCast(GetValue(InitialZoomTargetNameProperty), String)
        End Get
        Set(value As String)
            SetValue(InitialZoomTargetNameProperty, value)
        End Set
    End Property

    Private Shared Sub InitialZoomTargetNameChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property InitialZoomValue As Double
        Get
            Return DirectCast(GetValue(InitialZoomValueProperty), Double)
        End Get
        Set(value As Double)
            SetValue(InitialZoomValueProperty, value)
        End Set
    End Property

    Private Shared Sub InitialZoomValueChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property ZoomOnEveryLoad As Boolean
        Get
            Return DirectCast(GetValue(ZoomOnEveryLoadProperty), Boolean)
        End Get
        Set(value As Boolean)
            SetValue(ZoomOnEveryLoadProperty, value)
        End Set
    End Property

    Private Shared Sub ZoomOnEveryLoadChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property AllowSearch As Boolean
        Get
            Return DirectCast(GetValue(AllowSearchProperty), Boolean)
        End Get
        Set(value As Boolean)
            SetValue(AllowSearchProperty, value)
        End Set
    End Property

    Private Shared Sub AllowSearchChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property SearchByTag As Boolean
        Get
            Return DirectCast(GetValue(SearchByTagProperty), Boolean)
        End Get
        Set(value As Boolean)
            SetValue(SearchByTagProperty, value)
        End Set
    End Property

    Private Shared Sub SearchByTagChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub


    Public Sub New()
        InitializeComponent()

        ' The detector observes ZoomControl, and ZoomControl's own OpenSearchBarEvent opens the
        ' same search box as Ctrl+F.
        _GestureDetector = New GestureDetector(ZoomControl)
        AddHandler ZoomControl.OpenSearchBarEvent, AddressOf OpenSearchBox
    End Sub

    Private Sub Control_ManipulationStarting(sender As Object, e As ManipulationStartingEventArgs)
        ' Makes this control the reference frame, so manipulation origins and translations arrive
        ' in its coordinates.
        e.ManipulationContainer = Me
        e.Handled = True
        AddDebugMessage("####")
    End Sub

    Private Sub Control_ManipulationCompleted(sender As Object, e As ManipulationCompletedEventArgs)
        AddDebugMessage("#### ")
    End Sub

    Private Sub Control_ManipulationDelta(sender As Object, e As ManipulationDeltaEventArgs)
        ' Only manipulations raised by a simonZoom are handled; others are ignored.
        Dim zoomControlSender As simonZoom = TryCast(sender, simonZoom)
        If zoomControlSender Is Nothing Then
            Exit Sub
        End If
        Dim senderZoomControl As ZoomControl = zoomControlSender.ZoomControl


        If _GestureDetector.IsScalingAllowed Then
            Dim scale = e.DeltaManipulation.Scale
            Dim centerOfZoom = e.ManipulationOrigin
            ' A scale of exactly 1 on both axes means no pinch occurred in this delta.
            Dim zoomed As Boolean = scale.X <> 1 OrElse scale.Y <> 1

            If zoomed Then
                senderZoomControl.Zoom(centerOfZoom, scale)
                ' Zoom takes precedence: a delta that scales is not also panned, so any
                ' translation carried by a pinch is dropped.
                Exit Sub
            End If
        End If

        If _GestureDetector.IsPanningAllowed Then
            Dim translation = e.DeltaManipulation.Translation
            senderZoomControl.Pan(translation)
        End If
    End Sub

    Private Sub Control_ManipulationInertiaStarting(sender As Object, e As ManipulationInertiaStartingEventArgs)
    End Sub

    Private Sub AddDebugMessage(msg As String)
        If _DebugMessages Is Nothing Then
            Exit Sub
        End If
        If _DebugWindow Is Nothing Then
            Exit Sub
        End If
        Dim time = System.DateTime.Now.ToString("[mm:ss.fff] ")
        ' Dispatched to the application's UI thread because the collection feeds the debug
        ' ListView; newest messages are inserted at the top.
        Application.Current.Dispatcher.Invoke(Sub() _DebugMessages.Insert(0, time + msg))
    End Sub

    Private Sub OpenZoomControlDebugMenu(sender As Object, e As RoutedEventArgs)
        If _DebugWindow IsNot Nothing Then
            Exit Sub
        End If
        ' Only one debug window exists at a time; closing it resets the field so the menu can open
        ' a new one.
        _DebugWindow = New Window()
        _DebugWindow.Content = New ListView() With {.ItemsSource = _DebugMessages}
        AddHandler _DebugWindow.Closing, Sub(s, args) _DebugWindow = Nothing
        _DebugWindow.Show()
    End Sub

    Private Sub Control_Loaded(sender As Object, e As RoutedEventArgs)
        ' Example: with ZoomOnEveryLoad false, the first Loaded zooms and every later Loaded does
        ' nothing.
        If Not _InitialLoadDone OrElse ZoomOnEveryLoad Then
            ' A non-empty target name zooms to that element using InitialZoomValue; otherwise the
            ' whole content is fitted.
            If Me.InitialZoomTargetName <> "" Then
                ZoomControl.ZoomToElement(InitialZoomTargetName, InitialZoomValue, SearchByTag, True)
            Else
                ZoomControl.Fill(True)
            End If

            _InitialLoadDone = True
        End If
    End Sub

    Private Sub Control_KeyDown(sender As Object, e As KeyEventArgs)
        ' Ctrl+F toggles the search box, but only when AllowSearch is true; other keys pass
        ' through unhandled.
        If e.Key = Key.F AndAlso
       (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control AndAlso
       Me.AllowSearch Then
            e.Handled = True
            If SearchBorder.Visibility = Visibility.Visible Then
                CloseSearchBox()
            Else
                OpenSearchBox()
            End If
        End If
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        OpenSearchBox()
    End Sub

    Private Sub OpenSearchBox()
        SearchBorder.Visibility = Visibility.Visible
        ' Opening always starts from an empty query, so ApplySearch clears any earlier highlight
        ' and counter.
        SearchInput.Text = ""
        SearchInput.Focusable = True
        SearchInput.Focus()
        ApplySearch()
    End Sub

    ''' <summary>
    ''' Matches of the last ApplySearch; never Nothing, since a Nothing result is replaced by an
    ''' empty array.
    ''' </summary>
    Private _FoundElements() As FrameworkElement = {}
    ''' <summary>
    ''' 1-based position shown in the counter; the current element is _FoundElements(_CurrentIndex -
    ''' 1).
    ''' </summary>
    Private _CurrentIndex As Integer = 0
    ''' <summary>
    ''' True when the text was edited after the last counter update; Enter then reruns the search
    ''' instead of stepping.
    ''' </summary>
    Private _InputChanged As Boolean = True

    ''' <summary>
    ''' Reruns the search for the current text, resets the highlight and navigation buttons, then
    ''' zooms to the first match; Up and Down are enabled only for two or more matches.
    ''' </summary>
    Private Sub ApplySearch()
        Dim foundElements = SearchForElements(SearchInput.Text)
        DownButton.IsEnabled = False
        UpButton.IsEnabled = False

        ZoomControl.HideHighlightingBorder()

        ' Nothing means an empty query, so the counter is blanked rather than showing 0/0.
        If foundElements Is Nothing Then
            SetFoundElementsText(0, 0, True)
            foundElements = {}
        ElseIf foundElements.Length = 0 Then
            SetFoundElementsText(0, 0)
        ElseIf foundElements.Length = 1 Then
            SetFoundElementsText(1, 1)
            Dim element As FrameworkElement = foundElements(0)
            TryToZoomToByElement(element)
        Else
            DownButton.IsEnabled = True
            UpButton.IsEnabled = True
            ' Starts at 1 of N; for example, three matches show 1/3 and zoom to the first.
            SetFoundElementsText(1, foundElements.Length)
            Dim element As FrameworkElement = foundElements(0)
            TryToZoomToByElement(element)
        End If

        _FoundElements = foundElements
    End Sub

    Private Function SearchForElements(searchText As String) As FrameworkElement()
        ' Empty text returns Nothing so ApplySearch hides the counter; content that is not a
        ' DependencyObject yields an empty array, shown as 0/0.
        If searchText = "" Then
            Return Nothing
        End If
        Dim root = TryCast(InnerContent, DependencyObject)
        If root Is Nothing Then
            Return New FrameworkElement() {}
        End If
        Dim foundElements = FindMatchingChildren(root, searchText).ToArray
        Return foundElements
    End Function

    Private Sub CloseSearchBox()
        SearchBorder.Visibility = Visibility.Collapsed
        SearchInput.Text = ""
        ApplySearch()
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        CloseSearchBox()
    End Sub

    Private Sub DownButton_Click(sender As Object, e As RoutedEventArgs)
        JumptToNextElement()
    End Sub

    ''' <summary>
    ''' Advances the 1-based index, and SetFoundElementsText wraps past the end: with 3 matches,
    ''' index 3 becomes 4 and then 1, so the first element is shown.
    ''' </summary>
    Private Sub JumptToNextElement()
        SetFoundElementsText(_CurrentIndex + 1, _FoundElements.Length)
        Dim element As FrameworkElement = _FoundElements(_CurrentIndex - 1)
        TryToZoomToByElement(element)
    End Sub

    Private Sub UpButton_Click(sender As Object, e As RoutedEventArgs)
        JumptToPreviousElement()
    End Sub

    ''' <summary>
    ''' Steps back; from index 1 the value 0 is mapped to the count, e.g. 3 of 3 matches, so the
    ''' last element is shown.
    ''' </summary>
    Private Sub JumptToPreviousElement()
        SetFoundElementsText(_CurrentIndex - 1, _FoundElements.Length)
        Dim element As FrameworkElement = _FoundElements(_CurrentIndex - 1)
        TryToZoomToByElement(element)
    End Sub

    Private Sub TryToZoomToByElement(element As FrameworkElement)
        ' The zoom key follows the same Tag-or-Name rule as FindMatchingChildren, so ZoomControl
        ' looks the match up by the same value that matched.
        Dim targetName As String = element.Tag
        If Not Me.SearchByTag Then
            targetName = element.Name
        End If
        ' The match label is shown only for a non-empty key; SetFoundElementsText has just hidden
        ' it.
        If Not String.IsNullOrEmpty(targetName) Then
            CurrentElementMatch.Text = targetName
            CurrentElementMatch.Visibility = Visibility.Visible
        End If

        ZoomControl.ZoomToElement(targetName, Me.InitialZoomValue, Me.SearchByTag, True)
    End Sub

    Private Sub SearchInput_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ' Enter on unchanged text with several matches steps to the next one; after an edit,
            ' or with zero or one match, it searches again.
            If Not _InputChanged AndAlso Not String.IsNullOrEmpty(SearchInput.Text) AndAlso _FoundElements.Length > 1 Then
                JumptToNextElement()
            Else
                ApplySearch()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Also marks the input as consumed and hides the current-match label, which
    ''' TryToZoomToByElement shows again.
    ''' </summary>
    Private Sub SetFoundElementsText(currentIndex As Integer, count As Integer, Optional hide As Boolean = False)
        _InputChanged = False
        CurrentElementMatch.Text = ""
        CurrentElementMatch.Visibility = Visibility.Collapsed
        If hide Then
            FoundCounterText.Text = ""
        Else
            ' Wrapping rules: 0 with matches becomes the count, and anything above the count
            ' becomes 1; with count 0 the index stays 0 and shows 0/0.
            If currentIndex = 0 AndAlso count <> 0 Then
                currentIndex = count
            End If
            If currentIndex > count Then
                currentIndex = 1
            End If
            _CurrentIndex = currentIndex
            FoundCounterText.Text = $"{_CurrentIndex}/{count}"
        End If
    End Sub

    ''' <summary>
    ''' Depth-first walk of the logical tree below root that returns a parent before its
    ''' descendants; matching is a case-insensitive substring test on Tag or Name.
    ''' </summary>
    Public Function FindMatchingChildren(root As DependencyObject, search As String) As List(Of FrameworkElement)
        Dim results As List(Of FrameworkElement) = New List(Of FrameworkElement)
        Dim text = search.ToLower()
        For Each child In LogicalTreeHelper.GetChildren(root)
            ' Logical children can be plain objects such as strings, and these are skipped; any
            ' DependencyObject is descended into, even if it is not a FrameworkElement.
            If TypeOf (child) Is DependencyObject Then
                Dim depObj = CType(child, DependencyObject)
                If TypeOf (depObj) Is FrameworkElement Then
                    Dim element As FrameworkElement = depObj
                    Dim elementName As String = element.Tag
                    If Not Me.SearchByTag Then
                        elementName = element.Name
                    End If
                    If Not String.IsNullOrEmpty(elementName) AndAlso elementName.ToLower.Contains(text) Then
                        results.Add(element)
                    End If
                End If

                results.AddRange(FindMatchingChildren(depObj, search))
            End If
        Next
        Return results
    End Function


    ''' <summary>
    ''' Editing only flags the input, and the search runs on Enter, except that clearing the text
    ''' resets the results immediately.
    ''' </summary>
    Private Sub SearchInput_TextChanged(sender As Object, e As TextChangedEventArgs)
        _InputChanged = True
        If String.IsNullOrEmpty(SearchInput.Text) Then
            ApplySearch()
        End If
    End Sub
End Class
