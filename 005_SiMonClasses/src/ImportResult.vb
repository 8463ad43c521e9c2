''' <summary>
''' All three values are fixed at construction. Successful and ImportFileExisted are separate
''' flags, so callers can tell a missing file apart from other outcomes.
''' </summary>
Public Class ImportResult

    Public ReadOnly Property Successful As Boolean
    Public ReadOnly Property ImportFileExisted As Boolean
    Public ReadOnly Property Message As String

    ''' <summary>
    ''' Initialises a new instance.
    ''' </summary>
    ''' <param name="successful">Specifies if the import was succesful.</param>
    ''' <param name="importFileExisted">Specifies if the config file existed.</param>
    Public Sub New(successful As Boolean,
                   importFileExisted As Boolean,
                   message As String)

        Me.Successful = successful
        Me.ImportFileExisted = importFileExisted
        ' Message is stored as given; nothing checks it for Nothing.
        Me.Message = message

    End Sub

End Class
