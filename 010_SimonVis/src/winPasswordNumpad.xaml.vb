' Hosts a password numpad control in a window. The constructor hands the expected input and
' display setting to the control, the control's InputDone event closes the window, and closing
' stops the control's timer before the reference is released.
Imports System.ComponentModel
Imports MahApps.Metro
Imports MahApps.Metro.Controls
Imports PelroVan.WPF

Public Class winPasswordNumpad

    Private Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Public Sub New(input As String, displayInput As Integer)
        InitializeComponent()
        Me.ucpwnumpad.expectedInput = input
        Me.ucpwnumpad.displayInput = displayInput
        AddHandler ucpwnumpad.InputDone, AddressOf ucpwnumpad_done
    End Sub

    ''' <summary>
    ''' The success flag is not checked here, so any completion, successful or not, closes the
    ''' window.
    ''' </summary>
    Private Sub ucpwnumpad_done(wasSuccessful As Boolean)
        Try
            Me.Close()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        Try
            ucpwnumpad.StopDispatcherTimer()
            ucpwnumpad = Nothing
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
End Class
