Option Strict Off
Option Explicit On

Public Module PortingFromFramework

  'UPGRADE_ISSUE: Constant DateInterval was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="DC84E7DE-7E4C-470C-B052-7FEEC4E30EC4"'
  Public Enum DateInterval
    Second
    Minute
    Hour
    Day
    Month
    Year
  End Enum

  'UPGRADE_ISSUE: Function DateDiff was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
  Public Function DateDiff(Interval As DateInterval, StartDate As Date, EndDate As Date) As Long
    Dim lngDateDiffValue As Long
    Dim TS As System.TimeSpan = EndDate.Subtract(StartDate)

    ' An interval not listed below leaves the result at 0.
    Select Case Interval
      Case DateInterval.Second
        ' The Double total is truncated toward zero, so only completed units are counted. For
        ' example, 90 seconds as minutes gives 1, and 150 seconds gives 2. The
        ' result is negative when EndDate is before StartDate.
        lngDateDiffValue = Math.Truncate(TS.TotalSeconds)
      Case DateInterval.Minute
        lngDateDiffValue = Math.Truncate(TS.TotalMinutes)
      Case DateInterval.Hour
        lngDateDiffValue = Math.Truncate(TS.TotalHours)
      Case DateInterval.Day
        lngDateDiffValue = Math.Truncate(TS.TotalDays)
      Case DateInterval.Month
        ' Month and Year count calendar boundaries and are made absolute, so they are never
        ' negative. January 31 to February 1 gives 1 month.
        lngDateDiffValue = Math.Abs((EndDate.Year - StartDate.Year) * 12 +
                                    (EndDate.Month - StartDate.Month))
      Case DateInterval.Year
        lngDateDiffValue = Math.Abs(EndDate.Year - StartDate.Year)
    End Select

    DateDiff = lngDateDiffValue
  End Function

  'UPGRADE_ISSUE: Function DateAdd was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
  Public Function DateAdd(Interval As DateInterval, Count As Integer, StartDate As Date) As Date
    Select Case Interval
      Case DateInterval.Second
        Return StartDate.AddSeconds(Count)
      Case DateInterval.Minute
        Return StartDate.AddMinutes(Count)
      Case DateInterval.Hour
        Return StartDate.AddHours(Count)
      Case DateInterval.Day
        Return StartDate.AddDays(Count)
      Case DateInterval.Month
        Return StartDate.AddMonths(Count)
      Case DateInterval.Year
        Return StartDate.AddYears(Count)
      Case Else
        ' An unknown interval returns StartDate unchanged.
        Return StartDate
    End Select
  End Function

  'UPGRADE_ISSUE: Function IsNothing was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
  Public Function IsNothing(sender As Object) As Boolean
    Return (sender Is Nothing)
  End Function

  'UPGRADE_ISSUE: Function IsDBNull was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
  Public Function IsDBNull(sender As Object) As Boolean
    ' Nothing counts as not DBNull.
    Return sender IsNot Nothing AndAlso sender.Equals(DBNull.Value)
  End Function

  'UPGRADE_ISSUE: Function IsNumeric was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC7"'
  Public Function IsNumeric(value As String) As Boolean
    Dim number As Double
    ' Parses with the current culture, so whether "1,5" counts as numeric depends on the host
    ' settings. Nothing and empty strings give False.
    Return Double.TryParse(value, number)
  End Function

End Module
