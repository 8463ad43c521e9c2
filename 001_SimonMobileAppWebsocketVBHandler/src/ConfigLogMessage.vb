''' <summary>
''' A message structure holding a log entry to be handled by the calling application.
''' </summary>
Public Class ConfigLogMessage
    ''' <summary>
    ''' Gets the actual log entry data.
    ''' </summary>
    ''' <value>
    ''' The actual log data.
    ''' </value>
    Public ReadOnly Property LogData As String
    ''' <summary>
    ''' Creates a new instance of the <see cref="ConfigLogMessage"/> class.
    ''' </summary>
    ''' <param name="logData">The actual log data.</param>
    Public Sub New(ByVal logData As String)
        ' The value is stored as given, so a Nothing entry stays Nothing, and there is no setter
        ' to change it later.
        _LogData = logData
    End Sub

End Class
