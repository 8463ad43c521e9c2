' Lets a user enter a new value for one configuration entry, looked up by name in the cache's
' NewDKCacheDictionary, and send it over the websocket with an optional timestamp. The constructor
' fills the text box with the entry's last value unless a new value is requested, and it sets up
' the date picker for the current culture. OK logs the change, normalizes numeric input and posts
' it. Cancel or Escape closes the window without sending, and Enter acts as OK unless the box is
' multi-line.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Input
Imports SiMon_Classes
Imports PelroVan.WPF

Public Class winSimonTextChange
    Private ReadOnly _Cache As clsCache
    Private ReadOnly _DKSName As String = ""
    Private ReadOnly _IsMultiLine As Boolean = False

    Private ReadOnly _CurrentCulture As CultureInfo

    Sub New(cache As clsCache, sName As String, IsNewValue As Boolean, Optional multiLine As Boolean = False)
        Try
            ' Dieser Aufruf ist erforderlich.
            InitializeComponent()

            ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
            _Cache = cache
            _DKSName = sName
            _IsMultiLine = multiLine
            _CurrentCulture = CultureInfo.CurrentCulture
            ' The culture name and separator hint tell the user which decimal separator the
            ' numeric parsing will expect.
            CultureIdentifier.Content = _CurrentCulture.Name
            CultureDescription.Content = SiMon_Languages.Resources.currentculture_decimalseparator_desc
            dtpPicker.Culture = _CurrentCulture

            Dim dk As clsDataKonfig = Nothing
            ' The box is prefilled only when an existing value is wanted, a name was given and
            ' that name is in the dictionary; otherwise it starts empty.
            If Not IsNewValue AndAlso Not String.IsNullOrEmpty(sName) AndAlso cache.NewDKCacheDictionary.TryGetValue(_DKSName, dk) Then
                Me.tbMain.Text = dk.LastValue
            Else
                Me.tbMain.Text = ""
            End If

            If multiLine Then
                Me.tbMain.AcceptsReturn = True
                Me.tbMain.AcceptsTab = True
                Me.tbMain.TextWrapping = TextWrapping.Wrap
            End If

            ' The picker starts at the current time, so OK sends a timestamp unless the user
            ' clears the picker.
            dtpPicker.SelectedDateTime = Now
            Me.tbMain.Focus()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub btAbbruch_Click(sender As Object, e As RoutedEventArgs) Handles btAbbruch.Click
        Try
            Me.Close()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub btOk_Click(sender As Object, e As RoutedEventArgs) Handles btOk.Click
        Try
            With _Cache
                Dim wsSender As IViewerWebsocketSender = .WebsocketSender

                Dim dkSend As clsDataKonfig = Nothing
                Dim dt As Date
                If dtpPicker.SelectedDateTime.HasValue Then
                    dt = dtpPicker.SelectedDateTime.Value
                Else
                    dt = Nothing
                End If
                Dim s As String
                ' If the name is missing from the dictionary, nothing is logged or sent, but the
                ' window still closes.
                If .NewDKCacheDictionary.TryGetValue(_DKSName, dkSend) Then
                    s = SiMon_Languages.Resources.user_dk_changes
                    s = String.Format(s, .UserName, dkSend.sName, dkSend.LastValue, Me.tbMain.Text)
                    .TryDKLog(s)

                    Dim ValueString As String = Me.tbMain.Text.ToString
                    Dim formattedInput As String = GetInputInCorrectFormat(dkSend, ValueString)

                    Dim TimeString As String = ""
                    ' Assigning Nothing to a Date gives its default value, so this test treats a
                    ' cleared picker as no time and posts an empty time string.
                    If dt <> Nothing Then
                        TimeString = dt.ToWebsocketString
                    End If
                    wsSender.PostDKToWebsocket(dkSend, formattedInput, TimeString)
                End If
            End With

            Me.Close()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Numeric entries are parsed with the current culture and rewritten by ToWebsocketString; for
    ''' example, "3,5" under de-DE parses to 3.5. Other types, text that does not parse, or a
    ''' missing entry return the input unchanged.
    ''' </summary>
    Public Shared Function GetInputInCorrectFormat(dk As clsDataKonfig, input As String) As String
        If dk Is Nothing Then Return input
        Select Case dk.valuetyp
            Case clsDataKonfig.DataKonfigTyp._Numeric
                Dim d As Double = 0
                If Double.TryParse(input, d) = False Then
                    Return input
                End If
                Return d.ToWebsocketString
            Case Else
                Return input
        End Select
    End Function

    Private Sub Window_KeyUp(sender As Object, e As KeyEventArgs)
        Try
            Select Case e.Key
                Case Key.Enter
                    If Not _IsMultiLine Then
                        'wenn multline ist, elsewise ENTER geht, um in neue Zeile zu gelangen
                        btOk_Click(New Object, New RoutedEventArgs)
                    End If
                Case Key.Escape
                    btAbbruch_Click(New Object, New RoutedEventArgs)
            End Select
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
End Class
