Imports System.Windows

''' <summary>
''' Confirms with the user that the diagram should go back to its defaults; it does no resetting
''' itself and only raises RequestReset.
''' </summary>
Public Class simonDiagramReset
    Inherits OptionBase

    Private Sub RequestReset_Button_Click(sender As Object, e As RoutedEventArgs)

        ' The first resource string is the message body and the second is the dialog caption.
        Dim answer = MessageBox.Show(SiMon_Languages.Resources.sure_to_continue__reset_diagram_to_default,
                                     SiMon_Languages.Resources.sure_to_continue_,
                                     MessageBoxButton.YesNoCancel)

        ' Only Yes raises the request; No and Cancel both leave the diagram unchanged.
        If answer = MessageBoxResult.Yes Then RaiseRequestReset()

    End Sub

#Region "Requests"
    ''' <summary>
    ''' Subscribers do the actual reset; each receives this control as sender and empty event args.
    ''' </summary>
    Public Event RequestReset As EventHandler
    Private Sub RaiseRequestReset()
        RaiseEvent RequestReset(Me, EventArgs.Empty)
    End Sub

#End Region

End Class
