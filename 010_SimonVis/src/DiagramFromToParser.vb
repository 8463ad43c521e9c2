' Turns a text setting for a diagram's start or end into a Date relative to a supplied current
' time. ParseFromToValue picks the start or end rule and catches and logs any failure, so callers
' always get a Date back. Both rules check the keywords heute, stunde and jetzt in that order,
' without regard to case. Each keyword's helper reads an optional integer offset after a '|'. Any
' other text goes through Date.TryParse and falls back to midnight of the current day.
Imports SiMon_Classes
Imports SiMon_Languages

Public Module DiagramFromToParser

    ''' <summary>
    ''' DiagramFromTo values other than FROM and To leave the result at midnight of now's day. So
    ''' does any exception from the rules, such as a Nothing value or a date overflow from an
    ''' offset.
    ''' </summary>
    Public Function ParseFromToValue(value As String, dateType As DiagramFromTo, now As Date) As Date
        Dim nowDate = now.Date
        Dim nowTime = nowDate.AddHours(now.Hour)
        Dim resultDate = nowDate
        Try
            Select Case dateType
                Case DiagramFromTo.FROM
                    resultDate = ParseFromValue(value, now)
                Case DiagramFromTo.[To]
                    resultDate = ParseToValue(value, now)
            End Select
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return resultDate
    End Function

    Friend Function ParseFromValue(value As String, now As Date) As Date
        Dim nowDate = now.Date
        Dim nowTime = nowDate.AddHours(now.Hour)
        Dim resultDate = nowDate
        If (value.Contains("heute", StringComparison.OrdinalIgnoreCase)) Then
            Return GetHeute(value, nowDate)
        ElseIf value.Contains("stunde", StringComparison.OrdinalIgnoreCase) Then
            Return GetStunde(value, nowTime)
        ElseIf value.Contains("jetzt", StringComparison.OrdinalIgnoreCase) Then
            Return GetJetzt(value, now)
        Else
            Dim d As Date
            If Date.TryParse(value, d) Then
                Return d
            Else
                Return resultDate
            End If
        End If
    End Function

    Friend Function ParseToValue(value As String, now As Date) As Date
        Dim nowDate = now.Date
        Dim nowTime = nowDate.AddHours(now.Hour)
        Dim resultDate = nowDate
        If (value.Contains("heute", StringComparison.OrdinalIgnoreCase)) Then
            ' Adding a day makes the end the midnight after the chosen day. With 'heute|-1' the
            ' start is midnight yesterday and the end is midnight today, so the pair covers all of
            ' yesterday.
            Return GetHeute(value, nowDate).AddDays(1)
        ElseIf value.Contains("stunde", StringComparison.OrdinalIgnoreCase) Then
            ' The end is likewise one hour past the chosen hour: at 14:37, 'stunde|3' starts at
            ' 17:00 and ends at 18:00.
            Return GetStunde(value, nowTime).AddHours(1)
        ElseIf value.Contains("jetzt", StringComparison.OrdinalIgnoreCase) Then
            Return GetJetzt(value, now)
        Else
            Dim d As Date
            If Date.TryParse(value, d) Then
                Return d
            Else
                Return resultDate
            End If
        End If
    End Function

    Friend Function GetHeute(value As String, startDate As Date) As Date
        Dim heute = startDate.Date
        If Not value.Contains("|") Then
            Return heute
        End If
        Dim lstArgs = value.Split("|", StringSplitOptions.None)
        Dim heuteTage As Integer = 0
        ' Only the second '|' segment is read. With 'heute|x' or 'heute|' the day is kept
        ' unchanged, and any further segments are ignored.
        If lstArgs.Length > 1 AndAlso Integer.TryParse(lstArgs(1), heuteTage) Then
            heute = heute.AddDays(heuteTage)
        End If
        Return heute
    End Function

    Friend Function GetStunde(value As String, startDate As Date) As Date
        ' Cuts the time down to the whole hour before the offset is applied, so minutes and
        ' seconds are dropped.
        Dim nowTime = startDate.Date.AddHours(startDate.Hour)
        If Not value.Contains("|") Then
            Return nowTime
        End If
        Dim lstArgs = value.Split("|", StringSplitOptions.None)
        Dim heuteStunden As Integer = 0
        If lstArgs.Length > 1 AndAlso Integer.TryParse(lstArgs(1), heuteStunden) Then
            nowTime = nowTime.AddHours(heuteStunden)
        End If
        Return nowTime
    End Function

    Friend Function GetJetzt(value As String, startDate As Date) As Date
        Dim nowTime = startDate
        If Not value.Contains("|") Then
            Return nowTime
        End If
        Dim lstArgs = value.Split("|", StringSplitOptions.None)
        Dim heuteTage As Integer = 0
        ' Unlike the other helpers, this keeps the exact time of day and counts the offset in
        ' days, so 'jetzt|2' is now plus 48 hours for both start and end.
        If lstArgs.Length > 1 AndAlso Integer.TryParse(lstArgs(1), heuteTage) Then
            nowTime = nowTime.AddDays(heuteTage)
        End If

        Return nowTime
    End Function

End Module
