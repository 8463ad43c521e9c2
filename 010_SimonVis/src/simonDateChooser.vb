Imports SiMon_Classes

''' <summary>Arguments of simonDateChooser.DateChanged: the new from/to parameter (a date or e.g. "heute|-1").</summary>
Public Class DateChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Stores the parameter exactly as SetParameter got it: a short date string from the calendar
    ''' or the raw text of the text box.
    ''' </summary>
    Public Sub New(newParameterString As String)
        Me.NewParameterString = newParameterString
    End Sub

    Public ReadOnly Property NewParameterString As String
End Class

''' <summary>
''' Chooses the from or to limit of a diagram (DateIdentifier): a calendar for a fixed date and a
''' text box for a relative parameter as DiagramFromToParser reads it ("heute", "stunde|-2",
''' "jetzt" ...). Each change raises DateChanged with the new parameter string.
''' </summary>
Public Class simonDateChooser
    Inherits UserControl

    ''' <summary>
    ''' Read only in the Loaded handler to choose the header, so changing it later does not change
    ''' the header until the control loads again.
    ''' </summary>
    Public Shared ReadOnly DateIdentifierProperty As DependencyProperty = DependencyProperty.Register("DateIdentifier", GetType(DateIdentifier), GetType(simonDateChooser),
        New FrameworkPropertyMetadata(DateIdentifier.FromDate))
    ''' <summary>
    ''' Date.Today in shared metadata is evaluated once, when the type is first used, so the default
    ''' stays that day however long the program runs. Changing the value only moves the calendar's
    ''' shown month, never DateString.
    ''' </summary>
    Public Shared ReadOnly DisplayDateProperty As DependencyProperty = DependencyProperty.Register("DisplayDate", GetType(Date), GetType(simonDateChooser),
        New FrameworkPropertyMetadata(Date.Today, AddressOf DisplayDateChanged))
    ''' <summary>
    ''' Two-way by default, so a bound diagram setting follows the chooser; setting it from outside
    ''' only fills the text box and raises no DateChanged.
    ''' </summary>
    Public Shared ReadOnly DateStringProperty As DependencyProperty = DependencyProperty.Register("DateString", GetType(String), GetType(simonDateChooser),
        New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf DateStringChanged))

    Public Event DateChanged As EventHandler(Of DateChangedEventArgs)

    Private ReadOnly _Calendar As New Calendar
    Private ReadOnly _TextBox As New TextBox With {.Margin = New Thickness(3)}
    ''' <summary>
    ''' True while DisplayDateChanged moves the calendar, so a selection event raised meanwhile is
    ''' not taken as a user choice.
    ''' </summary>
    Private _Updating As Boolean

    Public Sub New()
        AddHandler _Calendar.SelectedDatesChanged, Sub()
                                                       If _Updating OrElse Not _Calendar.SelectedDate.HasValue Then Return
                                                       ' The date is formatted by the current culture;
                                                       ' "heute|-1"-style parameters come only through the
                                                       ' text box.
                                                       SetParameter(_Calendar.SelectedDate.Value.ToShortDateString())
                                                   End Sub
        ' Enter and the later loss of focus both call SetParameter; its equality check keeps the
        ' same text from raising DateChanged twice.
        AddHandler _TextBox.LostFocus, Sub() SetParameter(_TextBox.Text)
        AddHandler _TextBox.KeyDown, Sub(s, e)
                                         If e.Key = Key.Enter Then SetParameter(_TextBox.Text)
                                     End Sub
        Dim panel As New StackPanel With {.Margin = New Thickness(3)}
        Dim header As New TextBlock
        ' Set on Loaded, not in the constructor, because DateIdentifier from markup is only known
        ' once loading has begun.
        AddHandler Loaded, Sub() header.Text = If(DateIdentifier = DateIdentifier.ToDate, SiMon_Languages.Resources.[to], SiMon_Languages.Resources.from)
        panel.Children.Add(header)
        panel.Children.Add(_Calendar)
        panel.Children.Add(_TextBox)
        Content = panel
    End Sub

    Public Property DateIdentifier As DateIdentifier
        Get
            Return CType(GetValue(DateIdentifierProperty), DateIdentifier)
        End Get
        Set(value As DateIdentifier)
            SetValue(DateIdentifierProperty, value)
        End Set
    End Property

    Public Property DisplayDate As Date
        Get
            Return CDate(GetValue(DisplayDateProperty))
        End Get
        Set(value As Date)
            SetValue(DisplayDateProperty, value)
        End Set
    End Property

    Public Property DateString As String
        Get
            Return CStr(GetValue(DateStringProperty))
        End Get
        Set(value As String)
            SetValue(DateStringProperty, value)
        End Set
    End Property

    Private Sub SetParameter(parameter As String)
        ' Case-sensitive compare: "Heute" after "heute" counts as a change. DateString is set
        ' before the event so handlers read the new value, and setting it writes the text back
        ' into the text box.
        If String.Equals(parameter, DateString) Then Return
        DateString = parameter
        RaiseEvent DateChanged(Me, New DateChangedEventArgs(parameter))
    End Sub

    Private Shared Sub DisplayDateChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim chooser = CType(d, simonDateChooser)
        chooser._Updating = True
        chooser._Calendar.DisplayDate = CDate(e.NewValue)
        chooser._Updating = False
    End Sub

    Private Shared Sub DateStringChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Only mirrors the value into the text box; no event is raised here.
        CType(d, simonDateChooser)._TextBox.Text = CStr(e.NewValue)
    End Sub
End Class
