' Dialog whose OK button and Enter key both go through CheckPasswords, and whose Cancel button
' ends the same way: DialogResult is set to False and the window closes. The cache passed in is
' kept for the window's lifetime.
Imports System.Windows
Imports System.Windows.Input

Public Class winEnterPasswordDialog
    Private ReadOnly _Cache As clsCache

    Public Sub New(ByVal cache As clsCache)
        InitializeComponent()
        _Cache = cache
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As RoutedEventArgs)
        CheckPasswords()

    End Sub

    Private Sub CheckPasswords()
        Me.DialogResult = False
        Me.Close()

    End Sub

    ''' <summary>
    ''' Closes without saving anything
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Cancel_Button_Clicked(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()

    End Sub

    Private Sub Window_KeyDown(sender As Object, e As KeyEventArgs)
        ' Any exception raised while handling the key is logged rather than escaping the event
        ' handler.
        Try

            If e.Key = Key.Enter Then
                CheckPasswords()

            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
End Class
