' Measures consecutive sections of a run and writes their durations to the debug output.
' BeginTracking starts a total watch and a lap watch. Each AdvanceTracking or EndTracking records
' the lap time under a key and restarts the lap. PrintResults reports only once EndTracking has
' run.
Imports System.Diagnostics
Imports System.Text

Public Class XamlParserStopwatch
  Private ReadOnly _StopWatch As Stopwatch
  Private ReadOnly _StopWatchTotal As Stopwatch
  Private ReadOnly _TrackedTimes As Dictionary(Of String, Long)

  Private _TrackingHasBegun As Boolean
  Private _TrackingHasEnded As Boolean


  Public Sub New()
    Me._StopWatch = New Stopwatch()
    Me._StopWatchTotal = New Stopwatch()
    Me._TrackedTimes = New Dictionary(Of String, Long)()
  End Sub

  Public Sub BeginTracking()
    Me._StopWatchTotal.Start()
    Me._StopWatch.Start()
    Me._TrackingHasBegun = True
  End Sub

  Public Sub AdvanceTracking(trackSectionKey As String)
    ' Ignored before BeginTracking or after EndTracking. Example: begin at 0 ms, advance at 120 ms
    ' and end at 200 ms record 120 and 80, with a total of 200.
    If Not Me._TrackingHasBegun OrElse Me._TrackingHasEnded Then Return
    Me._StopWatch.Stop()
    ' Add throws if the key was already recorded, so section keys must be unique within one run.
    Me._TrackedTimes.Add(trackSectionKey, Me._StopWatch.ElapsedMilliseconds)
    Me._StopWatch.Restart()
  End Sub

  Public Sub EndTracking(trackSectionKey As String)
    If Not Me._TrackingHasBegun OrElse Me._TrackingHasEnded Then Return
    Me._StopWatch.Stop()
    Me._StopWatchTotal.Stop()
    Me._TrackedTimes.Add(trackSectionKey, Me._StopWatch.ElapsedMilliseconds)
    Me._TrackingHasEnded = True
  End Sub

  Public Sub PrintResults()
    If Not Me._TrackingHasEnded Then Return
    Dim overallTime As Long = Me._StopWatchTotal.ElapsedMilliseconds

    Dim timesDetail = New StringBuilder()
    timesDetail.AppendLine()
    For Each kvp As KeyValuePair(Of String, Long) In Me._TrackedTimes
      Dim key As String = kvp.Key
      Dim eleapsedTime As Long = kvp.Value
      timesDetail.AppendLine($"-> {eleapsedTime} ms ({key})")
    Next
    Dim msgFormat = SiMon_Languages.Resources.total_detail
    Dim msg As String = String.Format(msgFormat, overallTime, timesDetail.ToString())
    Debug.WriteLine(msg)
  End Sub
End Class
