''' <summary>
''' Holds one log message with its text, an optional prefix and a timestamp, all set once by the
''' constructor and read-only afterwards.
''' </summary>
Public Class clsHostLogMessage

    Public ReadOnly Property Message As String

    Public ReadOnly Property Timestamp As Date

    Public ReadOnly Property Prefix As String = ""

    Public Sub New(message As String, Optional timestamp As Date? = Nothing, Optional prefix As String = "")
        Me.Message = message
        ' A missing timestamp becomes local time at construction.
        Me.Timestamp = If(timestamp.HasValue,
                          timestamp.Value,
                          Date.Now)
        ' An omitted prefix stays the empty string, which matches the property's initializer.
        Me.Prefix = prefix
    End Sub

End Class
