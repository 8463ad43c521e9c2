' Provides a WPF input control that sends typed text to a data configuration entry looked up by
' key in CacheInstance.NewDKCacheDictionary and reflects that entry's value back into the input.
' The Suggestions string decides whether a plain TextBox or a ComboBox with choices is shown, and
' _HasSuggestions routes every read, write, clear and focus to the visible one. On load the
' control subscribes to ValueChanged of the input entry and of a second "active" entry that
' enables or disables all inputs, and on unload it unsubscribes. Confirming by button or Enter
' formats the text and posts it through the websocket sender.
Imports System.ComponentModel
Imports SiMon_Classes
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Public Class simonTextBox

    ''' <summary>
    ''' True while the ComboBox is the visible input; EvaluateSuggestions sets it, and ConfirmInput,
    ''' ClearTextInput, FocusTextInput and TrySetText read it to pick the control.
    ''' </summary>
    Private _HasSuggestions As Boolean = False
    ''' <summary>
    ''' Set once Loaded has subscribed to the cache entries and reset on Unloaded, so a repeated
    ''' Loaded does not attach the handlers twice and SuggestionsChanged ignores changes made before
    ''' the control is loaded.
    ''' </summary>
    Private _InitDKsDone As Boolean = False

#Region "DependencyProperties"
    ''' <summary>
    ''' Key of the cache entry that confirmed input is posted to and whose value is mirrored into
    ''' the input.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty = DependencyProperty.Register(
    "TargetDataKonfig",
    GetType(String),
    GetType(simonTextBox),
     New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf TargetDataKonfigChanged)))

    Public Property TargetDataKonfig() As String
        Get
            Return DirectCast(GetValue(TargetDataKonfigProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property

    Private Shared Sub TargetDataKonfigChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Key of the cache entry whose integer value enables the inputs and buttons when nonzero.
    ''' </summary>
    Public Shared ReadOnly TargetActiveDataKonfigProperty As DependencyProperty = DependencyProperty.Register(
    "TargetActiveDataKonfig",
    GetType(String),
    GetType(simonTextBox),
     New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf TargetActiveDataKonfigChanged)))

    Public Property TargetActiveDataKonfig() As String
        Get
            Return DirectCast(GetValue(TargetActiveDataKonfigProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(TargetActiveDataKonfigProperty, value)
        End Set
    End Property

    Private Shared Sub TargetActiveDataKonfigChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Defaults to True; when True the input is emptied after each confirm and incoming values are
    ''' never written into it by TrySetText.
    ''' </summary>
    Public Shared ReadOnly ClearAfterInputProperty As DependencyProperty = DependencyProperty.Register(
    "ClearAfterInput",
    GetType(Boolean),
    GetType(simonTextBox),
     New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf ClearAfterInputChanged)))

    Public Property ClearAfterInput() As Boolean
        Get
            Return DirectCast(GetValue(ClearAfterInputProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ClearAfterInputProperty, value)
        End Set
    End Property

    Private Shared Sub ClearAfterInputChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pipe-separated list of choices; a non-empty list switches the control to the ComboBox.
    ''' </summary>
    Public Shared ReadOnly SuggestionsProperty As DependencyProperty = DependencyProperty.Register(
    "Suggestions",
    GetType(String),
    GetType(simonTextBox),
    New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf SuggestionsChanged)))

    Public Property Suggestions() As String
        Get
            Return DirectCast(GetValue(SuggestionsProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(SuggestionsProperty, value)
        End Set
    End Property

    Private Shared Sub SuggestionsChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            Dim self As simonTextBox = DirectCast(d, simonTextBox)
            ' Before Loaded has run, the change is not applied here; UserControl_Loaded evaluates
            ' the current Suggestions value itself.
            If self Is Nothing OrElse Not self._InitDKsDone Then Exit Sub
            ' Dispatcher.Invoke runs synchronously on the control's UI thread, so the visibility
            ' and item changes happen before this callback returns.
            self.Dispatcher.Invoke(Sub() self.EvaluateSuggestions(CStr(e.NewValue)))
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly MaxCharactersProperty As DependencyProperty = DependencyProperty.Register(
    "MaxCharacters",
    GetType(Integer),
    GetType(simonTextBox),
     New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf MaxCharactersChanged)))

    Public Property MaxCharacters() As Integer
        Get
            Return DirectCast(GetValue(MaxCharactersProperty), Integer)
        End Get
        Set(ByVal value As Integer)
            SetValue(MaxCharactersProperty, value)
        End Set
    End Property

    Private Shared Sub MaxCharactersChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly BackgroundColorProperty As DependencyProperty = DependencyProperty.Register(
    "BackgroundColor",
    GetType(Brush),
    GetType(simonTextBox),
    New FrameworkPropertyMetadata(Brushes.White, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf BackgroundColorChanged)))

    Public Property BackgroundColor() As Brush
        Get
            Return DirectCast(GetValue(BackgroundColorProperty), Brush)
        End Get
        Set(ByVal value As Brush)
            SetValue(BackgroundColorProperty, value)
        End Set
    End Property

    Private Shared Sub BackgroundColorChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
#End Region

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fixed defaults set in code after InitializeComponent.
        Foreground = Brushes.Black
        BorderBrush = Brushes.Gray
    End Sub

    Private Sub ConfirmButton_Click(sender As Object, e As RoutedEventArgs)
        ConfirmInput()
    End Sub

    Private Sub Input_KeyUp(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ' Marking Enter as handled keeps it from bubbling to parent elements after the input
            ' has been sent.
            e.Handled = True
            ConfirmInput()
        End If
    End Sub

    Private Sub ConfirmInput()
        Dim targetDK As clsDataKonfig = Nothing

        ' The lookup runs synchronously on the dispatcher; if the key is missing, targetDK stays
        ' Nothing and is passed on as is.
        Dispatcher.Invoke(Sub()
                              If Not CacheInstance.NewDKCacheDictionary.TryGetValue(TargetDataKonfig, targetDK) Then
                                  'not available in DK cache
                              End If
                          End Sub)

        ' Reads from whichever input is currently visible, because the hidden one can hold stale
        ' text.
        Dim inputText As String = ""
        If _HasSuggestions Then
            inputText = InputComboBox.Text
        Else
            inputText = InputTextBox.Text
        End If

        ' The raw text is converted by the entry-aware formatter before sending, so the posted
        ' value depends on the target entry's settings.
        Dim formattedText As String = winSimonTextChange.GetInputInCorrectFormat(targetDK, inputText)

        CacheInstance.WebsocketSender.PostDKToWebsocket(targetDK, formattedText, "")

        ' After the send, the input is emptied only when ClearAfterInput is set; focus returns to
        ' the input either way for the next entry.
        If ClearAfterInput Then
            ClearTextInput()
        End If

        FocusTextInput()
    End Sub

    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs)
        ClearTextInput()
    End Sub

    Private Sub ClearTextInput()
        If _HasSuggestions Then
            InputComboBox.Text = ""
        Else
            InputTextBox.Text = ""
        End If

        FocusTextInput()
    End Sub

    Private Sub FocusTextInput()
        If _HasSuggestions Then
            InputComboBox.Focus()
        Else
            InputTextBox.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Writes an incoming value into the visible input, but leaves it alone while the user has
    ''' focus there or when ClearAfterInput is set, so typing is not overwritten and a clearing
    ''' input stays empty.
    ''' </summary>
    Private Sub TrySetText(ByVal text As String)
        Dispatcher.Invoke(
            Sub()
                If _HasSuggestions Then
                    If InputComboBox.IsFocused OrElse ClearAfterInput Then
                        Exit Sub
                    End If

                    InputComboBox.Text = text
                Else
                    If InputTextBox.IsFocused OrElse ClearAfterInput Then
                        Exit Sub
                    End If

                    InputTextBox.Text = text
                End If

            End Sub)
    End Sub

    ''' <summary>
    ''' Only a value that parses as an integer changes the state: "0" disables all inputs, "1" or
    ''' "-3" enables them, and text like "on" or an empty value leaves them as they are.
    ''' </summary>
    Private Sub TrySetIsActive(activeDK As clsDataKonfig)
        Dim currentActive As Integer = 0
        If Integer.TryParse(activeDK.LastValue, currentActive) Then
            SetActiveOnAllControls(currentActive <> 0)
        End If
    End Sub

    ''' <summary>
    ''' Both the TextBox and the ComboBox are switched, so the state stays right after a later
    ''' switch between them.
    ''' </summary>
    Private Sub SetActiveOnAllControls(isEnabled As Boolean)
        Dispatcher.Invoke(Sub()
                              InputComboBox.IsEnabled = isEnabled
                              InputTextBox.IsEnabled = isEnabled
                              ConfirmButton.IsEnabled = isEnabled
                              ClearButton.IsEnabled = isEnabled
                          End Sub)
    End Sub

    ''' <summary>
    ''' Handler for the active entry's ValueChanged; it looks the entry up again by key instead of
    ''' using sender.
    ''' </summary>
    Private Sub ActiveDKValueChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim activeDK As clsDataKonfig = Nothing

        Dispatcher.Invoke(Sub()
                              If Not CacheInstance.NewDKCacheDictionary.TryGetValue(TargetActiveDataKonfig, activeDK) Then
                                  'dk not available yet
                              End If
                          End Sub)

        TrySetIsActive(activeDK)
    End Sub

    ''' <summary>
    ''' Handler for the input entry's ValueChanged; the current LastValue is fetched through the
    ''' cache and passed to TrySetText, which may still skip it.
    ''' </summary>
    Private Sub InputDKValueChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim inputDK As clsDataKonfig = Nothing

        Dispatcher.Invoke(Sub()
                              If Not CacheInstance.NewDKCacheDictionary.TryGetValue(TargetDataKonfig, inputDK) Then
                                  'dk not available yet
                              End If
                          End Sub)

        TrySetText(inputDK.LastValue)
    End Sub

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)
        Dispatcher.Invoke(
            Sub()
                ' Suggestions are evaluated on every Loaded, even when the subscriptions already
                ' exist.
                EvaluateSuggestions(Suggestions)

                If _InitDKsDone Then Exit Sub

                Dim activeDK As clsDataKonfig = Nothing

                ' Subscription happens only if the key is in the cache at load time; an entry
                ' added later is not picked up until the next Loaded after an Unloaded.
                If CacheInstance.NewDKCacheDictionary.TryGetValue(TargetActiveDataKonfig, activeDK) Then
                    AddHandler activeDK.ValueChanged, AddressOf ActiveDKValueChanged
                    TrySetIsActive(activeDK)
                End If

                Dim inputDK As clsDataKonfig = Nothing

                If CacheInstance.NewDKCacheDictionary.TryGetValue(TargetDataKonfig, inputDK) Then
                    ' The current value is applied first, then the handler is attached so later
                    ' changes follow.
                    TrySetText(inputDK.LastValue)
                    AddHandler inputDK.ValueChanged, AddressOf InputDKValueChanged
                End If

                _InitDKsDone = True
            End Sub)
    End Sub

    ''' <summary>
    ''' Example: "A||B" splits to {"A","B"}, so the ComboBox shows these two and takes over the
    ''' TextBox text; "" or "|" gives no entries, so the TextBox is shown again.
    ''' </summary>
    Private Sub EvaluateSuggestions(suggestions As String)
        Dim entries() As String = suggestions.Split("|", StringSplitOptions.RemoveEmptyEntries)
        ' Remembers the previous mode so text is copied back from the ComboBox only when it was
        ' actually the visible input before.
        Dim hadSuggestions As Boolean = _HasSuggestions

        If entries.Any(Function(x) Not x.IsNullOrEmpty()) Then
            ' When the list becomes empty, ItemsSource is not reset; the ComboBox keeps its old
            ' items but is collapsed.
            InputComboBox.ItemsSource = entries
            _HasSuggestions = True
        Else
            _HasSuggestions = False
        End If

        If _HasSuggestions Then
            InputTextBox.Visibility = Visibility.Collapsed
            InputComboBox.Visibility = Visibility.Visible

            ' The text carries over when switching modes so a partly typed value is not lost.
            InputComboBox.Text = InputTextBox.Text
        Else
            InputTextBox.Visibility = Visibility.Visible
            InputComboBox.Visibility = Visibility.Collapsed

            If hadSuggestions Then
                InputTextBox.Text = InputComboBox.Text
            End If
        End If
    End Sub

    ''' <summary>
    ''' Detaches both handlers by key and clears _InitDKsDone so the next Loaded subscribes again.
    ''' </summary>
    Private Sub UserControl_Unloaded(sender As Object, e As RoutedEventArgs)
        Dispatcher.Invoke(Sub()
                              Dim activeDK As clsDataKonfig = Nothing

                              ' If the key is no longer in the cache, no handler is removed for
                              ' this entry.
                              If Not CacheInstance.NewDKCacheDictionary.TryGetValue(TargetActiveDataKonfig, activeDK) Then
                                  'Data konfig not part of the data cache --> probably removed manually from DK
                              Else
                                  RemoveHandler activeDK.ValueChanged, AddressOf ActiveDKValueChanged
                              End If

                              Dim inputDK As clsDataKonfig = Nothing

                              If CacheInstance.NewDKCacheDictionary.TryGetValue(TargetDataKonfig, inputDK) Then
                                  RemoveHandler inputDK.ValueChanged, AddressOf InputDKValueChanged
                              End If

                              _InitDKsDone = False

                          End Sub)
    End Sub

    ''' <summary>
    ''' Copies the chosen suggestion into the ComboBox text, which ConfirmInput then reads; a
    ''' selection that only removes items leaves the text unchanged.
    ''' </summary>
    Private Sub SuggestionsComboBox_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Dispatcher.Invoke(Sub()
                              If e.AddedItems.Count > 0 Then
                                  InputComboBox.Text = CStr(e.AddedItems(0))
                              End If
                          End Sub)
    End Sub

End Class
