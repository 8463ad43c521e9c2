''' <summary>
''' Small dialog to edit one line of text (e.g. the "|"-separated replaces of a schema). OK closes
''' with DialogResult True and the edited text in CurrentValue; Cancel closes with False.
''' </summary>
Public Class winStringEdit
    Inherits Window

    Private ReadOnly _TextBox As New TextBox With {.Margin = New Thickness(5), .MinWidth = 400, .AcceptsReturn = False}

    Public Sub New(text As String)
        Title = "Edit"
        SizeToContent = SizeToContent.WidthAndHeight
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        _TextBox.Text = text
        Dim okButton As New Button With {.Content = SiMon_Languages.Resources.msg_OK, .IsDefault = True, .MinWidth = 75, .Margin = New Thickness(5)}
        Dim cancelButton As New Button With {.Content = SiMon_Languages.Resources.msg_Abbruch, .IsCancel = True, .MinWidth = 75, .Margin = New Thickness(5)}
        AddHandler okButton.Click, Sub()
                                       DialogResult = True
                                   End Sub
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        buttons.Children.Add(okButton)
        buttons.Children.Add(cancelButton)
        Dim panel As New StackPanel
        panel.Children.Add(_TextBox)
        panel.Children.Add(buttons)
        Content = panel
    End Sub

    Public ReadOnly Property CurrentValue As String
        Get
            Return _TextBox.Text
        End Get
    End Property
End Class
