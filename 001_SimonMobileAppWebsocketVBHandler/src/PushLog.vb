Imports WebSockets.Common.Logging

''' <summary>
''' Represents a log entry received from a websocket client.
''' </summary>
Public Class PushLog
    ''' <summary>
    ''' Gets or sets the message.
    ''' </summary>
    ''' <value>
    ''' The message.
    ''' </value>
    Public Property Message As String = String.Empty
    ''' <summary>
    ''' Gets or sets the timestamp.
    ''' </summary>
    ''' <value>
    ''' The timestamp.
    ''' </value>
    Public Property Timestamp As Date
    ''' <summary>
    ''' Gets or sets the log level.
    ''' </summary>
    ''' <value>
    ''' The log level.
    ''' </value>
    Public Property Level As PushLogLevel
End Class
