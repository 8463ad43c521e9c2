' Times consecutive sections of a parse run plus the whole run. BeginTracking must come first.
' Each AdvanceTracking closes a section under its key and restarts the section timer. EndTracking
' closes the last section and the total, and only after that does PrintResults write the summary.
#If DEBUG Or TRACE Then
Imports System.Diagnostics
#End If
Imports System.Text
Imports SiMon_Languages

Public Class XamlParserStopwatch

    Private ReadOnly _StopWatch As New Stopwatch
    Private ReadOnly _StopWatchTotal As New Stopwatch

    ''' <summary>
    ''' Keys must be unique per run, because Dictionary.Add throws on a repeated section key.
    ''' </summary>
    Private ReadOnly _TrackedTimes As New Dictionary(Of String, Long)

    Private _TrackingHasBegun As Boolean
    Private _TrackingHasEnded As Boolean

    Public Sub BeginTracking()

        _StopWatchTotal.Start()
        _StopWatch.Start()

        _TrackingHasBegun = True
    End Sub

    Public Sub AdvanceTracking(trackSectionKey As String)
        ' Calls before BeginTracking or after EndTracking are ignored.
        If Not _TrackingHasBegun OrElse _TrackingHasEnded Then Return

        _StopWatch.Stop()

        _TrackedTimes.Add(trackSectionKey, _StopWatch.ElapsedMilliseconds)

        Trace.TraceInformation($"Runtime info: {_StopWatch.ElapsedMilliseconds} ms ({trackSectionKey})")

        _StopWatch.Restart()
    End Sub

    Public Sub EndTracking(trackSectionKey As String)
        If Not _TrackingHasBegun OrElse _TrackingHasEnded Then Return

        _StopWatch.Stop()
        _StopWatchTotal.Stop()

        _TrackedTimes.Add(trackSectionKey, _StopWatch.ElapsedMilliseconds)

        Trace.TraceInformation($"Runtime info: {_StopWatch.ElapsedMilliseconds} ms ({trackSectionKey})")

        _TrackingHasEnded = True
    End Sub

    Public Sub PrintResults()
        If Not _TrackingHasEnded Then Return

        Dim myTotalResult = _StopWatchTotal.ElapsedMilliseconds

        Dim builder As New StringBuilder
        builder.AppendLine()
        For Each kvp In _TrackedTimes
            builder.AppendLine($"-> {kvp.Value} ms ({kvp.Key})")
        Next
        ' The resource format gets the total milliseconds and the per-section lines.
        Dim myFinaleResult = String.Format(Resources.total_detail, myTotalResult, builder.ToString)
        Debug.WriteLine(myFinaleResult)
    End Sub

End Class
