' Shows a small text window that collapses when the mouse leaves it. setText fills the main text,
' and a click on the copy label puts that text on the clipboard, turning the label green on
' success or red on failure. Each change of visibility resets the label to black.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports PelroVan.WPF
Imports PelroVan.WPF.Extensions

Public Class winSimonInfoToolTip

    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub Window_MouseLeave(sender As Object, e As MouseEventArgs)
        Try
            Me.Visibility = System.Windows.Visibility.Collapsed
        Catch ex As Exception

        End Try
    End Sub

    Private Sub VisChange() Handles Me.IsVisibleChanged
        Try
            lbCopy.Foreground = Brushes.Black
        Catch ex As Exception

        End Try
    End Sub

    Public Sub setText(txt As String)
        Try
            lbMain.Text = txt
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Label_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Dim success As Boolean = False
        Dim txt = lbMain.Text
        ' Only Nothing stops here; an empty string is still handed to ToClipboard.
        If txt Is Nothing Then Exit Sub
        If ClipboardExtensions.ToClipboard(txt) Then
            lbCopy.Foreground = Brushes.Green
        Else
            lbCopy.Foreground = Brushes.Red
        End If
    End Sub
End Class
