''' <summary>
''' Interprets diagram limit strings of the form start, start|offset or start|offset|unit, where
''' start is the Today or Now enum description or a date parsed with _ViewerInputCulture, and unit
''' is one of the OffsetUnit descriptions. Three extension functions read this same format for
''' different consumers. ParseDateStringToDate resolves it to a concrete Date, and
''' ParseDateStringToPreviewDateString renders readable text through GetReadableDate and the
''' GetReadableOffset overloads. ParseDateStringToDiagramDate packs the parts into a clsDiagramDate
''' without resolving them. Matching runs on the lowercased string, and exceptions are caught,
''' logged and replaced by an unbounded or unset fallback.
''' </summary>
Public Module DiagramSettingsParser

    ''' <summary>
    ''' Display format for absolute dates in the preview text: day first, 24-hour clock with
    ''' seconds.
    ''' </summary>
    Private ReadOnly _DisplayDateTimeStringFormat As String = "dd.MM.yyyy HH:mm:ss"

    ''' <summary>
    ''' Resolves the string to a Date: the start part becomes a reference date, then the optional
    ''' offset is added in the optional unit, using hours when the unit is absent or unrecognized.
    ''' dateIdentifier decides the fallback and what Today means. Example: the Today description, -2
    ''' and the Days description, parsed as a ToDate, give tomorrow 00:00 minus two days, which is
    ''' yesterday 00:00. Without a pipe, the start part is returned as is.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ParseDateStringToDate(dateString As String, dateIdentifier As DateIdentifier) As Date

        ' Now and today are captured once, so every branch of the lambda below sees the same
        ' instant.
        Dim oNow As Date = Date.Now
        Dim oToday As Date = Date.Now.Date
        ' Fallback for empty, unrecognized or failing input: MinValue (an open lower bound) for a
        ' FromDate, and MaxValue (an open upper bound) for any other identifier.
        Dim parseDate = Function() If(dateIdentifier = DateIdentifier.FromDate, Date.MinValue, Date.MaxValue)

        If String.IsNullOrWhiteSpace(dateString) Then Return parseDate()

        Dim defaultDate As Date = Date.Now.Date.AddHours(Date.Now.Hour)

        ' Lowercasing once makes the keyword and unit comparisons case-insensitive; the date parse
        ' also receives the lowercased text.
        Dim dateStringOrFunctionString As String = dateString.ToLower

        ' Resolves only the start part; an unrecognized string yields the open bound from
        ' parseDate rather than an error.
        Dim parseSubsubdateFunction As Func(Of String, Date) =
            Function(startDateString)
                Dim lowerDateString As String = startDateString.ToLower
                Dim parsedDate As Date = Date.MinValue
                ' For a ToDate, Today means the following midnight, which makes a range ending at
                ' Today cover the whole current day.
                If lowerDateString.Equals(RelativeStartingTime.Today.GetEnumDescription.ToLower) Then
                    ' Return today or tomorrow, depending on whether we parse a from or to date
                    Return If(dateIdentifier = DateIdentifier.ToDate, oToday.AddDays(1), oToday)
                ElseIf lowerDateString.Equals(RelativeStartingTime.Now.GetEnumDescription.ToLower) Then
                    Return oNow
                ElseIf Date.TryParse(lowerDateString, _ViewerInputCulture, Globalization.DateTimeStyles.None, parsedDate) Then
                    Return parsedDate
                Else
                    ' User entered some random string -> fallback to default, but don't set an error state here
                    Return parseDate()
                End If
            End Function

        Try

            ' Only strings with a pipe carry an offset; the split yields start, offset and unit in
            ' that order, and any further parts are ignored.
            If (dateStringOrFunctionString.Contains("|")) Then

                Dim offsetParts As String() = dateStringOrFunctionString.Split("|"c)
                Dim referenceDate As Date? = New Date?(Date.MinValue)

                referenceDate = New Date?(parseSubsubdateFunction(offsetParts(0)))

                ' Hours are the default unit, kept when the unit part is absent or matches no
                ' OffsetUnit description.
                Dim offsetFunction As Func(Of Date, Double, Date) = Function(dt As Date, offset As Double) dt.AddHours(offset)
                Dim offsetValue As Double = 0

                ' Parse offset and unit if present. It is possible that there may be no
                ' offset at all.
                If offsetParts.Count > 1 Then

                    Dim offsetString As String = offsetParts(1)
                    ' A non-numeric offset leaves offsetValue at 0, so the reference date comes
                    ' back unchanged; the number is parsed with the current culture.
                    Double.TryParse(offsetString, offsetValue)

                    If offsetParts.Count > 2 Then

                        Dim offsetUnitString As String = offsetParts(2)

                        Select Case offsetUnitString.ToLower
                            Case OffsetUnit.Minutes.GetEnumDescription.ToLower
                                offsetFunction = Function(dt As Date, offset As Double) dt.AddMinutes(offset)
                            Case OffsetUnit.Hours.GetEnumDescription.ToLower
                                offsetFunction = Function(dt As Date, offset As Double) dt.AddHours(offset)
                            Case OffsetUnit.Days.GetEnumDescription.ToLower
                                offsetFunction = Function(dt As Date, offset As Double) dt.AddDays(offset)
                            Case OffsetUnit.Months.GetEnumDescription.ToLower
                                ' Months and years take whole numbers; CInt rounds halves to the
                                ' even integer, so 1.5 becomes 2 and 2.5 also becomes 2.
                                offsetFunction = Function(dt As Date, offset As Double) dt.AddMonths(CInt(offset))
                            Case OffsetUnit.Years.GetEnumDescription.ToLower
                                offsetFunction = Function(dt As Date, offset As Double) dt.AddYears(CInt(offset))
                        End Select
                    End If
                End If

                If referenceDate.HasValue Then
                    ' Adding an offset to an open bound can overflow. For a FromDate with an
                    ' unrecognized start the reference is MinValue, so an offset of -1 hours
                    ' throws, and the Catch below turns that into MinValue again.
                    Return If(offsetFunction IsNot Nothing, offsetFunction(referenceDate.Value, offsetValue), referenceDate.Value)
                End If

            Else

                Dim parsedDate As Date = Date.MinValue
                Return parseSubsubdateFunction(dateStringOrFunctionString)

            End If

        Catch ex As Exception
            ' The error is logged and swallowed; control falls through to the open-bound fallback.
            LogError(ex, True)
        End Try

        Return parseDate()

    End Function

    ''' <summary>
    ''' Gibt einen Ploteinstellungs-kompatiblen String zur Anzeige im ViewerSettingsPlot als Datum zurück.
    ''' </summary>
    ''' <param name="dateString">Ploteinstellungs-kompatibler String mit Absolut-/Relativdatum</param>
    ''' <returns>Andwenderfreundlichen String, falls Daten korrekt. Ansonsten den Standardtext.</returns>
    <Runtime.CompilerServices.Extension()>
    Public Function ParseDateStringToPreviewDateString(dateString As String) As String

        ' Collects the readable start part and then, when it is non-empty, the readable offset
        ' separated by a space.
        Dim previewDateBuilder As New Text.StringBuilder
        ' Text returned for an empty string or any exception; GetReadableDate also uses it for an
        ' unrecognized start part.
        Dim defaultValue = "Kein Limit (alle Werte)"


        If String.IsNullOrWhiteSpace(dateString) Then Return defaultValue

        Dim dateStringOrFunctionString As String = dateString.ToLower

        Try
            ' RelativeStartDate part
            Dim offsetParts As String() = dateStringOrFunctionString.Split("|"c)
            Dim referenceSubDateString As String = offsetParts(0)
            Dim referenceValue As Double = 0
            Dim unitValueString As String = Nothing

            ' An absolute start is echoed in _DisplayDateTimeStringFormat, while the Today and Now
            ' keywords are shown as their enum descriptions.
            previewDateBuilder.Append(GetReadableDate(referenceSubDateString, defaultValue))

            If offsetParts.Length > 1 Then

                Dim dateValueString As String = offsetParts(1)
                ' An unparsable offset counts as 0, which GetReadableOffset renders as an empty
                ' string, so no offset text is appended.
                If Not Double.TryParse(dateValueString, referenceValue) Then
                    referenceValue = 0
                End If

                If offsetParts.Length > 2 Then
                    ' The unit stays lowercased here, because GetReadableOffset(String) compares
                    ' it against lowercased descriptions without lowering it again.
                    unitValueString = offsetParts(2)
                Else
                    ' nothing to do here
                End If

            Else
                ' nothing to do here
            End If

            Dim offsetValueString As String = GetReadableOffset(referenceValue,
                                                                unitValueString)

            If (Not String.IsNullOrWhiteSpace(offsetValueString)) Then
                previewDateBuilder.Append(" "c).Append(offsetValueString)
            Else
                ' nothing to do here
            End If

            ' Return full dateOffset string
            Return previewDateBuilder.ToString()

        Catch ex As Exception
            LogError(ex, True)
        End Try

        ' return default text on failure
        Return defaultValue

    End Function

    ''' <summary>
    ''' Applies the same start-part rules as ParseDateStringToDate but returns display text instead
    ''' of a Date.
    ''' </summary>
    Private Function GetReadableDate(value As String, defaultValue As String) As String

        Dim subsubDateValueString As String = value.ToLower
        Dim parsedDate As Date = Date.MinValue

        If subsubDateValueString.Equals(RelativeStartingTime.Today.GetEnumDescription.ToLower) Then
            Return RelativeStartingTime.Today.GetEnumDescription
        ElseIf subsubDateValueString.Equals(RelativeStartingTime.Now.GetEnumDescription.ToLower) Then
            Return RelativeStartingTime.Now.GetEnumDescription
        ElseIf Date.TryParse(subsubDateValueString, _ViewerInputCulture, Globalization.DateTimeStyles.None, parsedDate) Then
            Return parsedDate.ToString(_DisplayDateTimeStringFormat)
        Else
            ' User entered some random string -> fallback to default, but don't set an error state here
            Return defaultValue
        End If

    End Function

    ''' <summary>
    ''' Maps the unit text to an OffsetUnit. Unmatched text, like Nothing, passes on an empty
    ''' nullable, so the other overload falls back to hours.
    ''' </summary>
    Private Function GetReadableOffset(value As Double, Optional unitString As String = Nothing) As String

        Dim parsedUnit As OffsetUnit? = Nothing

        If unitString IsNot Nothing Then

            Dim offsetUnitString As String = unitString

            Select Case offsetUnitString
                Case OffsetUnit.Minutes.GetEnumDescription.ToLower
                    parsedUnit = OffsetUnit.Minutes
                Case OffsetUnit.Hours.GetEnumDescription.ToLower
                    parsedUnit = OffsetUnit.Hours
                Case OffsetUnit.Days.GetEnumDescription.ToLower
                    parsedUnit = OffsetUnit.Days
                Case OffsetUnit.Months.GetEnumDescription.ToLower
                    parsedUnit = OffsetUnit.Months
                Case OffsetUnit.Years.GetEnumDescription.ToLower
                    parsedUnit = OffsetUnit.Years
                Case Else
                    ' nothing to do here
            End Select

        End If

        Return GetReadableOffset(value, parsedUnit)
    End Function

    ''' <summary>
    ''' Formats a signed offset as prefix, magnitude and unit description. Example: -2 with Days
    ''' gives "- 2 " followed by the Days description. A magnitude of 1 drops the description's last
    ''' character to make it singular, which needs a non-empty description. A value of 0 returns an
    ''' empty string for any unit.
    ''' </summary>
    Private Function GetReadableOffset(value As Double, unit As OffsetUnit?) As String

        Dim offsetUnitValue As OffsetUnit = If(unit, OffsetUnit.Hours)
        Dim offsetUnitString As String = offsetUnitValue.GetEnumDescription()

        Dim signValue = Math.Sign(value)
        Dim prefixString As String = If(signValue > 0, "+", If(signValue < 0, "-", ""))

        Dim unitValue As Double = Math.Abs(value)

        If unitValue = 0 Then
            Return ""
        ElseIf unitValue = 1 Then
            Dim unitString As String = offsetUnitString.Substring(0, offsetUnitString.Length - 1)
            Return $"{prefixString} {unitValue} {unitString}"
        Else
            ' The magnitude is interpolated with the current culture, so a fraction such as 1.5
            ' follows that culture's decimal separator.
            Return $"{prefixString} {unitValue} {offsetUnitString}"
        End If

    End Function

    ''' <summary>
    ''' Classifies the string into a clsDiagramDate without computing a date. Unset keeps only the
    ''' text, Absolute carries the parsed date, and Relative carries the starting time, unit and
    ''' offset. The original, not the lowercased, dateString is passed to each constructor.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ParseDateStringToDiagramDate(dateString As String) As clsDiagramDate

        Dim oNow As Date = Date.Now
        Dim oToday As Date = Date.Now.Date
        ' Unset result used for empty input, an unrecognized start part and exceptions.
        Dim parseDiagramDate = Function() New clsDiagramDate(dateString, DateRange.Unset)

        If String.IsNullOrWhiteSpace(dateString) Then Return parseDiagramDate()

        Dim dateStringOrFunctionString As String = dateString.ToLower
        Try

            ' default values for RelativeDate function
            Dim range As DateRange = DateRange.Unset
            ' These defaults apply to a relative start without offset parts: Now, offset 0, hours.
            Dim startingTime As RelativeStartingTime = RelativeStartingTime.Now
            Dim offsetSpecified As Boolean = False
            Dim offsetValue As Double = 0
            Dim unit As OffsetUnit = OffsetUnit.Hours
            Dim absoluteDate As Date = Date.MinValue

            ' Split to identify functions, absolute dates or unset daterange
            Dim offsetParts As String() = dateStringOrFunctionString.Split("|"c)

            ' RelativeStartDate part. This going to be a full date definition with already
            ' seperated StartDate, StartDateOffsetValue and StartDateOffsetUnit
            If offsetParts.Length > 0 Then

                ' * StartDate part. The date part of the function datestring.
                Dim subDateString As String = offsetParts(0)
                Dim subsubDateValueString As String = subDateString.ToLower
                Dim parsedDate As Date = Date.MinValue

                If subsubDateValueString.Equals(RelativeStartingTime.Today.GetEnumDescription.ToLower) Then
                    range = DateRange.Relative
                    startingTime = RelativeStartingTime.Today
                ElseIf subsubDateValueString.Equals(RelativeStartingTime.Now.GetEnumDescription.ToLower) Then
                    range = DateRange.Relative
                    startingTime = RelativeStartingTime.Now
                ElseIf Date.TryParse(subsubDateValueString, _ViewerInputCulture, Globalization.DateTimeStyles.None, parsedDate) Then
                    ' An absolute start ignores any offset and unit parts, because the offset
                    ' block below runs only for Relative.
                    range = DateRange.Absolute
                    absoluteDate = parsedDate
                Else
                    ' User entered some random string -> fallback to default, but don't set an error state here
                    range = DateRange.Unset
                End If
            End If

            ' * OffsetValue part. The value of the function datestring.
            ' This value is only relevant, if the first part isn't defining an absolute date form
            ' original date format of the datestring
            If range = DateRange.Relative AndAlso offsetParts.Length > 1 Then

                Dim offsetString As String = offsetParts(1)

                ' An unparsable offset leaves offsetValue at 0.
                If Double.TryParse(offsetString, offsetValue) Then offsetSpecified = True

                ' * OffsetUnit part. The unit of the function datestring.
                If offsetParts.Length > 2 Then

                    Dim offsetUnitString As String = offsetParts(2)

                    ' If the unit of the datestring is unknown, hours are used.
                    Select Case offsetUnitString.ToLower
                        Case OffsetUnit.Minutes.GetEnumDescription.ToLower
                            unit = OffsetUnit.Minutes
                        Case OffsetUnit.Hours.GetEnumDescription.ToLower
                            unit = OffsetUnit.Hours
                        Case OffsetUnit.Days.GetEnumDescription.ToLower
                            unit = OffsetUnit.Days
                        Case OffsetUnit.Months.GetEnumDescription.ToLower
                            unit = OffsetUnit.Months
                        Case OffsetUnit.Years.GetEnumDescription.ToLower
                            unit = OffsetUnit.Years
                        Case Else
                            ' Unknown units fall back to hours, as in ParseDateStringToDate.
                            unit = OffsetUnit.Hours
                    End Select

                End If
            End If

            Select Case range
                Case DateRange.Unset
                    Return parseDiagramDate()
                Case DateRange.Absolute
                    Return New clsDiagramDate(dateString, range, absoluteDate)
                Case DateRange.Relative
                    Return New clsDiagramDate(dateString, range, startingTime, unit, offsetValue)
                Case Else
                    ' Nothing to do here
            End Select

        Catch ex As Exception
            ' The error is logged and swallowed; the Unset fallback below is returned.
            LogError(ex, True)
        End Try

        Return parseDiagramDate()

    End Function

End Module
