Imports System.Runtime.CompilerServices


Public Module modProgressExtensions

  ''' <summary>
  ''' Report a message with a priority.
  ''' </summary>
  ''' <param name="progress">The <see cref="T:System.IProgress`1" /> to report the progress to.</param>
  ''' <param name="message">The message.</param>
  ''' <param name="priority">The priority of the message.</param>
  <Extension>
  Public Sub Report(progress As IProgress(Of clsDateString), message As String, Optional priority As MessagePriority = MessagePriority.Default,
                                                                    Optional timestamp As DateTime = Nothing)
    ' A missing progress sink makes reporting a no-op.
    If progress Is Nothing Then Return

    ' The Nothing default is DateTime.MinValue, so an explicit MinValue is also replaced by the
    ' current time.
    If timestamp = Nothing Then timestamp = DateTime.Now

    Dim timestampedMessage = New clsDateString(message, timestamp, priority)
    progress.Report(timestampedMessage)
  End Sub

End Module
