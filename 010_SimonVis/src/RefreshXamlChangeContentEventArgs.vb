''' <summary>
''' Carries a refresh control and its XAML content as read-only event data, set once in the
''' constructor.
''' </summary>
Public Class RefreshXamlChangeContentEventArgs
    Inherits EventArgs

    Public Sub New(refreshControl As simonRefreshXAML, xamlContent As String)
        _RefreshControl = refreshControl
        _XamlContent = xamlContent
    End Sub

    Public ReadOnly Property RefreshControl As SimonVis.simonRefreshXAML
    Public ReadOnly Property XamlContent As String
End Class
