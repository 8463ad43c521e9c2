Imports SiMon_Classes

Public Class winSchemaXAML

    ''' <summary>
    ''' The Name and URI text boxes bind to this schema and change it directly.
    ''' </summary>
    Public Sub New(schema As clsSchemaXAML)

        ' Dieser Aufruf ist erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.DataContext = schema

    End Sub
End Class
