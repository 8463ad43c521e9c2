' Provides a password-change form. When Username is set before loading, the username field is
' hidden and filled from it; otherwise the user types the name. Save requires both new-password
' entries to match and be non-empty. It then checks the old credentials through the cached
' websocket sender on a background task, and sends the new password only on a result of 1. Cancel
' clears the password boxes, and clears the typed username only when no Username is set.
Imports System.Windows
Imports System.Windows.Media
Imports SiMon_Classes
Imports System.Windows.Controls.Primitives

Public Class simonPasswordChange
    Inherits SimonControlBase

    Private m_Username As String

    Public Property Username() As String
        Get
            Return CType(GetValue(UsernameProperty), String)
        End Get
        Set
            SetValue(UsernameProperty, Value)
        End Set
    End Property
    ''' <summary>
    ''' The default is an empty string. The change callback does no work, so only UserControl_Loaded
    ''' reads Username into the fields.
    ''' </summary>
    Public Shared ReadOnly UsernameProperty As DependencyProperty = DependencyProperty.Register("Username", GetType(String), GetType(simonPasswordChange), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf UsernameChanged)))

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Shared Sub UsernameChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub btCancel_Click(sender As Object, e As RoutedEventArgs) Handles btCancel.Click
        Try
            ' Keeps the name copied from Username while the field is hidden.
            If String.IsNullOrEmpty(Username) Then tbUsername.Text = ""
            tbOldPw.Password = ""
            tbNewPw.Password = ""
            tbNewPwRepeat.Password = ""
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            If Not String.IsNullOrEmpty(Username) Then
                tbUsername.Visibility = Visibility.Collapsed
                lbUsername.Visibility = Visibility.Collapsed
                ' Save reads tbUsername.Text, so the preset name must be copied here even though
                ' the field stays hidden.
                tbUsername.Text = Username
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Async Sub btSave_Click(sender As Object, e As RoutedEventArgs) Handles btSave.Click
        Try
            Dim pWebsocketSender As IViewerWebsocketSender = CacheInstance.WebsocketSender
            Dim statusMsg As String = ""

            ' Two empty new passwords are equal, but an empty new password does not pass this check.
            If tbNewPw.Password = tbNewPwRepeat.Password AndAlso Not String.IsNullOrEmpty(tbNewPw.Password) Then
                ' Blocks repeat clicks while the request is awaited; the Finally block re-enables
                ' the control on every path, including exceptions.
                Me.IsEnabled = False

                ' The values are read into locals on the UI thread because WPF controls cannot be
                ' accessed from inside Task.Run.
                Dim enteredUsername As String = tbUsername.Text
                Dim oldPW As String = tbOldPw.Password
                Dim result = Await Task.Run(Function() pWebsocketSender.RequestPWChangeLoginAndWaitForAnswer(enteredUsername, oldPW, Nothing, 60))

                ' Any result other than 1 is reported as wrong user data.
                If result = 1 Then
                    Dim newPW As String = tbNewPw.Password
                    pWebsocketSender.SendPasswordChange(enteredUsername, newPW)
                    statusMsg = SiMon_Languages.Resources.password_successfully_changed
                    lbStatusMsg.Foreground = Brushes.DarkGreen
                Else
                    statusMsg = SiMon_Languages.Resources.wrong_user_data
                    lbStatusMsg.Foreground = Brushes.DarkRed
                End If
            Else
                ' Reached for mismatched entries and for an empty new password alike.
                statusMsg = SiMon_Languages.Resources.new_password_doesn_t_match
                lbStatusMsg.Foreground = Brushes.DarkRed
            End If

            lbStatusMsg.Text = statusMsg
        Catch ex As Exception
            Logging.LogError(ex)
        Finally
            Me.IsEnabled = True
        End Try
    End Sub
End Class
