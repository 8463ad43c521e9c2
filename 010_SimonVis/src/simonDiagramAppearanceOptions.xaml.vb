Public Class simonDiagramAppearanceOptions

    ''' <summary>
    ''' Bindings in the panel resolve against the passed settings.
    ''' </summary>
    Public Sub New(settings As clsDiagramSettings)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.DataContext = settings

    End Sub

End Class
