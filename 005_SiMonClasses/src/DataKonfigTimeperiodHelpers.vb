''' <summary>
''' Maps a time period value to calendar arithmetic. CutDate truncates a date in place down to the
''' start of its period bucket. GetTimespanDiff gives the length of one period, taken first from the
''' caller's override table when one is passed. Month and year lengths are measured from the current
''' clock, so they change with the date the call runs on.
''' </summary>
Public Class DataKonfigTimeperiodHelpers

  ''' <summary>
  ''' Each branch rebuilds the date from its parts, so milliseconds are dropped and the result has
  ''' Unspecified kind; e.g. 10:37:52 with Minutes15 becomes 10:30:00.
  ''' </summary>
  Public Shared Sub CutDate(timePeriod As DataKonfigTimeperiod, ByRef _Datum As Date)
    Select Case timePeriod
      Case DataKonfigTimeperiod.Minutes15
        Select Case _Datum.Minute
          Case 0 To 14
            _Datum = New DateTime(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, 0, 0)
          Case 15 To 29
            _Datum = New DateTime(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, 15, 0)
          Case 30 To 44
            _Datum = New DateTime(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, 30, 0)
          Case 45 To 59
            _Datum = New DateTime(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, 45, 0)
        End Select
      Case DataKonfigTimeperiod.Hour
        _Datum = New DateTime(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, 0, 0)
      Case DataKonfigTimeperiod.Day
        _Datum = New DateTime(_Datum.Year, _Datum.Month, _Datum.Day)
      Case DataKonfigTimeperiod.Month
        _Datum = New DateTime(_Datum.Year, _Datum.Month, 1)
      Case DataKonfigTimeperiod.Year
        _Datum = New DateTime(_Datum.Year, 1, 1)
      Case DataKonfigTimeperiod.Minute
        _Datum = New DateTime(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, _Datum.Minute, 0)
      Case DataKonfigTimeperiod.Second
        ' Second keeps the whole second but still drops the sub-second part.
        _Datum = New DateTime(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, _Datum.Minute, _Datum.Second)
      Case DataKonfigTimeperiod.Minutes5
        ' Integer division floors to the five-minute mark: minute 37 gives 37 \ 5 = 7, times 5 =
        ' 35.
        Dim roundedMinute As Integer = _Datum.Minute \ 5 * 5
        _Datum = New DateTime(_Datum.Year, _Datum.Month, _Datum.Day, _Datum.Hour, roundedMinute, 0)
      Case Else
        ' Unlisted periods such as NoTimePeriod leave the date untouched.
        _Datum = _Datum
    End Select
  End Sub

  ''' <summary>
  ''' Returns a boxed TimeSpan typed as Object. An override entry wins over the built-in table, and
  ''' periods in neither throw NotImplementedException.
  ''' </summary>
  Public Shared Function GetTimespanDiff(_timeperiod As DataKonfigTimeperiod, Optional _overrides As Dictionary(Of DataKonfigTimeperiod, TimeSpan) = Nothing) As Object
    Dim result As TimeSpan = Nothing
    If _overrides IsNot Nothing Then
      If _overrides.TryGetValue(_timeperiod, result) Then Return result
    End If

    Select Case _timeperiod
      Case DataKonfigTimeperiod.Day
        result = New TimeSpan(1, 0, 0, 0)
      Case DataKonfigTimeperiod.NoTimePeriod
        ' NoTimePeriod is treated as a one-second step, the same as Second.
        result = New TimeSpan(0, 0, 1)
      Case DataKonfigTimeperiod.Minutes15
        result = New TimeSpan(0, 15, 0)
      Case DataKonfigTimeperiod.Hour
        result = New TimeSpan(1, 0, 0)
      Case DataKonfigTimeperiod.Month
        ' The length comes from the current month, not from any date the caller holds, e.g. 28 or
        ' 29 days while it is February and 31 in March.
        Dim firstDayOfMonth As Date = New DateTime(DateTime.Now.Year, DateTime.Now.Month, 1)
        Dim firstDayOfNextMonth As Date = firstDayOfMonth.AddMonths(1)
        Dim monthLength As TimeSpan = firstDayOfNextMonth - firstDayOfMonth
        result = monthLength
      Case DataKonfigTimeperiod.Year
        ' Likewise 365 or 366 days, depending on whether the current year is a leap year.
        Dim firstDayOfYear As Date = New DateTime(DateTime.Now.Year, 1, 1)
        Dim firstDayOfNextYear As Date = firstDayOfYear.AddYears(1)
        Dim yearLength As TimeSpan = firstDayOfNextYear - firstDayOfYear
        result = yearLength
      Case DataKonfigTimeperiod.Minute
        result = New TimeSpan(0, 1, 0)
      Case DataKonfigTimeperiod.Second
        result = New TimeSpan(0, 0, 1)
      Case DataKonfigTimeperiod.Minutes5
        result = New TimeSpan(0, 5, 0)
      Case Else
        Throw New NotImplementedException($"No Value of {NameOf(DataKonfigTimeperiod)} is set for {_timeperiod}")
    End Select
    Return result
  End Function

End Class
