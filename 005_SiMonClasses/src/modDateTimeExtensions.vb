Imports System.Runtime.CompilerServices


Public Module modDateTimeExtensions

  <Extension()>
  Public Function TimeIsUp(startingTime As Date, time As TimeSpan, upConditionDate As Date) As Boolean
    Dim upDate As Date = startingTime + time
    ' Strict comparison: starting 10:00 plus 5 minutes is not up at 10:05, only after it.
    Dim isUp As Boolean = upDate < upConditionDate
    Return isUp
  End Function

End Module
