' Numeric keypad control that collects a typed code and compares it with expectedInput. Digit
' buttons append their Tag to currentInput, and the remove button drops the last character.
' displayedInput masks or shows the entry according to displayInput. On a match, confirm raises
' InputDone with True; otherwise it turns displayColor red and starts a two-second timer that
' restores black. Cancel raises InputDone with False. wasCanceled must be set before
' RaiseInputDone, because the event argument is derived from it.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading

''' <summary>
''' Interaktionslogik für ucPasswordNumpad.xaml
''' </summary>
Partial Public Class ucPasswordNumpad
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Created lazily on the first failed confirm and reused afterwards, so the Tick handler is
    ''' attached only once.
    ''' </summary>
    Private MyDispatcherTimer As DispatcherTimer = Nothing

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal name As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

#Region "inputdone"
    Public Event InputDone(wasSuccessful As Boolean)

    Private Sub RaiseInputDone()
        RaiseEvent InputDone(Not wasCanceled)
    End Sub
#End Region

#Region "Input"
    Public ReadOnly Property displayedInput As String
        Get
            ' Empty or whitespace-only input shows as empty text. Example: "1234" with Invisible
            ' gives "****"; any other displayInput value shows the input as typed.
            If String.IsNullOrWhiteSpace(_currentInput) Then Return ""

            Select Case displayInput
                Case PwDisplay.Invisible
                    Return StrDup(currentInput.Length, "*")
                Case PwDisplay.Visible
                    Return currentInput
                Case Else
                    Return currentInput
            End Select
        End Get
    End Property

    Private _currentInput As String
    Public Property currentInput As String
        Get
            Return _currentInput
        End Get
        Set
            _currentInput = Value
            Call NotifyPropertyChanged()
            ' displayedInput is computed from this value, so its change must be announced as well.
            Call NotifyPropertyChanged("displayedInput")
        End Set
    End Property

    Private _expectedInput As String = ""
    Public Property expectedInput As String
        Get
            Return _expectedInput
        End Get
        Set
            _expectedInput = Value
            Call NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Held as an Integer and compared with PwDisplay members in displayedInput.
    ''' </summary>
    Private _displayInput As Integer
    Public Property displayInput As Integer
        Get
            Return _displayInput
        End Get
        Set
            _displayInput = Value
            Call NotifyPropertyChanged()
        End Set
    End Property

    Private _wasCanceled As Boolean
    Public Property wasCanceled As Boolean
        Get
            Return _wasCanceled
        End Get
        Set
            _wasCanceled = Value
            Call NotifyPropertyChanged()
        End Set
    End Property

    Private _displayColor As Brush = Brushes.Black
    Public Property displayColor As Brush
        Get
            Return _displayColor
        End Get
        Set
            _displayColor = Value
            Call NotifyPropertyChanged()
        End Set
    End Property
#End Region

#Region "numberpad"
    Private Sub NumberButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim mb As Button = sender
            ' A button without a Tag throws here, and the click is only logged.
            Dim mt = mb.Tag.ToString
            If String.IsNullOrWhiteSpace(mt) Then Return
            ' Appending to Nothing starts from an empty string, so the first click works before
            ' currentInput has ever been set.
            currentInput += mt
        Catch ex As Exception
            Call Logging.LogError(ex)
        End Try
    End Sub

    Private Sub btConfirm_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' VB string equality treats Nothing as empty, so an untouched pad matches an empty
            ' expectedInput. On a mismatch the entry is kept, so the user can correct it with
            ' remove.
            If currentInput = expectedInput Then
                wasCanceled = False
                Call StopDispatcherTimer()
                Call RaiseInputDone()
            Else
                displayColor = Brushes.Red
                Call StartRestartDispatcherTimer()
            End If
        Catch ex As Exception
            Call Logging.LogError(ex)
        End Try
    End Sub

    Private Sub btCancel_Click(sender As Object, e As RoutedEventArgs)
        Try
            wasCanceled = True
            Call RaiseInputDone()
        Catch ex As Exception
            Call Logging.LogError(ex)
        End Try
    End Sub

    Private Sub btRemove_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Removes exactly one character; for example, "123" becomes "12". Whitespace-only
            ' input is left as it is.
            If Not String.IsNullOrWhiteSpace(currentInput) Then currentInput = currentInput.Remove(currentInput.Count - 1)
        Catch ex As Exception
            Call Logging.LogError(ex)
        End Try
    End Sub
#End Region

#Region "Dispatcher"
    Private Sub StartRestartDispatcherTimer()
        Try
            If IsNothing(MyDispatcherTimer) Then
                MyDispatcherTimer = New DispatcherTimer With {
                    .Interval = New TimeSpan(0, 0, 2)
                }
                AddHandler MyDispatcherTimer.Tick, AddressOf MyDispatcherTimer_Tick
            Else
                ' Stopping before Start restarts the interval, so red lasts two seconds from the
                ' latest failed attempt.
                Call StopDispatcherTimer()
            End If

            MyDispatcherTimer.Start()
        Catch ex As Exception
            Call Logging.LogError(ex)
        End Try
    End Sub

    Private Sub MyDispatcherTimer_Tick(sender As Object, e As EventArgs)
        Try
            ' The timer is not stopped here, so it keeps ticking and reapplying black until
            ' StopDispatcherTimer runs.
            displayColor = Brushes.Black
        Catch ex As Exception
            Call Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when the timer was never created or is already stopped.
    ''' </summary>
    Public Sub StopDispatcherTimer()
        Try
            If Not IsNothing(MyDispatcherTimer) Then
                If MyDispatcherTimer.IsEnabled Then MyDispatcherTimer.Stop()
            End If
        Catch ex As Exception
            Call Logging.LogError(ex)
        End Try
    End Sub
#End Region

End Class
