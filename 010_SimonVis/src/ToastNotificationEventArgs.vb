''' <summary>
''' Contains information for Toast notifications that are created within the Simon XAML Viewer.
''' </summary>
Public Class ToastNotificationEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Stores the message as given, and Nothing is not rejected.
    ''' </summary>
    Public Sub New(toastMessage As String)
        _ToastMessage = toastMessage
    End Sub

    Public ReadOnly Property ToastMessage As String

End Class
