' Holds one log entry (timestamp, message and optional exception), all fixed at construction, and
' builds a sectioned multi-line report from them each time FullMessage is read.
Imports System.Text

Public Class LoggingHelper
  Public ReadOnly Property Timestamp As Date
  Public ReadOnly Property Message As String
  Public ReadOnly Property Exception As Exception
  Public ReadOnly Property FullMessage As String
    Get
      Return GetCompleteMessage()
    End Get
  End Property


  Public Sub New(timestamp As Date, message As String, Optional exception As Exception = Nothing)
    Me.Timestamp = timestamp
    Me.Message = message
    Me.Exception = exception
  End Sub

  Private Function GetCompleteMessage() As String
    Dim result = New StringBuilder()
    result.AppendLine("### MESSAGE ###")
    result.AppendLine(Me.Message)

    If Me.Exception Is Nothing Then
    Else

      ' With an exception present, a blank line, the exception header and its message follow; the
      ' stack trace section is added only when the trace has visible text, which is not the case
      ' for an exception that was never thrown.
      result.AppendLine()
      result.AppendLine("### EXCEPTION ###")
      result.AppendLine(Me.Exception.Message)
      If Not String.IsNullOrWhiteSpace(Me.Exception.StackTrace) Then
        result.AppendLine()
        result.AppendLine("### Stacktrace ###")
        result.AppendLine(Me.Exception.StackTrace)
      End If


    End If
    Return result.ToString()
  End Function

End Class
