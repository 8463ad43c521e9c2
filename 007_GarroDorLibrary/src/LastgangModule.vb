' Keeps the host cache's shared list of load profiles (clsLastgang), fills it from the database at
' start-up, and derives hourly day-by-hour grids from the history of a referenced data
' configuration. For a calculation, GetHistorySumValuesForDK loads history bucketed by mode,
' ValueListToArray places it into a rows-by-24 grid, CalculateLastgangFromHistoryValues turns each
' row into percentages of its row total, and CalculationsToString flattens the grid into a
' semicolon string that SaveLastgang stores. ParseCalculationStringToArray rebuilds the grid from
' that string into ParsedValues, which LastgangWert reads by weekday and hour. ErstelleDiagramm
' writes the rows of CalculatedValues as hourly history values of separate data configurations.
' Errors are logged and callers get defaults such as -1, 0 or a 1x1 zero array instead of
' exceptions.
Imports System.Collections.Concurrent
Imports SIMON
Imports SiMon_Classes
Imports WebSockets.Common


Public Class LastgangModule
    Inherits SiMonModuleBase

    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.Lastgang
    Public Overrides Property InitOrderNumber As Long = 20
    Public Overrides Property SystemName As String = "[Lastgang]"

    'Die Datumswerte müssen so gewählt werden, dass sie der Enumeration entsprechen
    'Sonntag-Sonntag
    Private ReadOnly _UnixDateTime As Date = New Date(1970, 1, 1)
    ''' <summary>
    ''' Fixed reference day for diagram output: hour column idx is written at this date plus idx
    ''' hours, so every diagram series shares the axis 2000-01-01 00:00 to 23:00.
    ''' </summary>
    Private ReadOnly _Diagramday As Date = New Date(2000, 1, 1)
    Private ReadOnly _Monday As Date = New Date(2001, 1, 1)
    Private ReadOnly _Tuesday As Date = New Date(2001, 1, 2)
    Private ReadOnly _Wednesday As Date = New Date(2001, 1, 3)
    Private ReadOnly _Thursday As Date = New Date(2001, 1, 4)
    Private ReadOnly _Friday As Date = New Date(2001, 1, 5)
    Private ReadOnly _Saturday As Date = New Date(2001, 1, 6)
    Private ReadOnly _Sunday As Date = New Date(2001, 1, 7)
    Private ReadOnly _Elseday As Date = New Date(2001, 1, 8)

    ''' <summary>
    ''' Same collection object as the host cache's LastgangCollection, so additions here are visible
    ''' to other users of the cache; all lookups scan it by SName with FirstOrDefault, so with
    ''' duplicate names the first match wins.
    ''' </summary>
    Private _LastgangCollection As BlockingCollection(Of clsLastgang)

    ' Nachkommastellen für Kalkulationen, danach wird gerundet
    Private decimalPlaces As Integer = 4

    Private ReadOnly _HostModules As IHostModuleFactory

    ''' <summary>
    ''' Only the reference to the cache's collection is taken, so it must already exist on the
    ''' cache; hostModules is used later to find the WebSocket module when a diagram data
    ''' configuration is created.
    ''' </summary>
    Public Sub New(cacheinstance As clsCacheBase, hostModules As IHostModuleFactory)
        MyBase.New(cacheinstance)
        _LastgangCollection = HostCacheInstance.LastgangCollection
        _HostModules = hostModules
    End Sub

    ''' <summary>
    ''' Runs on a thread pool thread from LoadModuleAsync; exceptions are logged and not rethrown,
    ''' so a failed init still ends with the DONE message and a success result.
    ''' </summary>
    Private Sub CopiedLoad()
        Try

            LogInfoForHostStartUpAndPush($"{SystemName} init")

            ReadAllLastgaengeAndInit()

            LogInfoForHostStartUpAndPush($"{SystemName} init done")

        Catch ex As Exception
            LogInfoForHostStartUpAndPush($"{SystemName} -> EXCEPTION DURING INIT")
            LogErrorForHostStartUpAndPush(ex)
        End Try
        LogInfoForHostStartUpAndPush($"{SystemName} -> DONE LOADING LASTGAENGE")
    End Sub
    Private Sub CopiedUnLoad()

    End Sub

    ''' <summary>
    ''' Creates or overwrites a profile entry with an empty calculation string; values exist only
    ''' after BerechneLastgang or BerechneLastgangSummenwerte run for the same name.
    ''' </summary>
    Public Sub ErzeugeLastgang(lastgangSName As String,
                               refSName As String,
                               Optional bez As String = "",
                               Optional mode As clsLastgang.CalculationMode = clsLastgang.CalculationMode.SevenDays24HoursPerWeek,
                               Optional von As Date = Nothing,
                               Optional bis As Date = Nothing,
                               Optional autocalc As Integer = 0)

        Try
            ' A blank name is replaced with the current tick count, so the caller has no direct
            ' way to learn the generated name except by scanning the collection.
            If String.IsNullOrWhiteSpace(lastgangSName) Then
                lastgangSName = Date.Now.Ticks.ToString
            End If

            ' Nothing here is the default Date, so if either bound is unset both are replaced: the
            ' interval becomes 1970-01-01 up to the moment of the call.
            If von = Nothing OrElse bis = Nothing Then
                von = _UnixDateTime
                bis = Date.Now
            End If

            Dim calculations = ""

            ' The enum mode is passed into SaveLastgang's Integer parameter and stored as a number
            ' on the profile.
            SaveLastgang(lastgangSName, refSName, bez, calculations, Date.Now, von, bis, mode, autocalc)

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Stores raw history sums in Calculations instead of percentages; SaveLastgangSummenwerte then
    ''' parses those sums into ParsedValues and derives percentages into CalculatedValues, so
    ''' LastgangWert returns sums while diagrams show percentages.
    ''' </summary>
    Public Sub BerechneLastgangSummenwerte(lastgangSName As String)
        Try
            Dim cache = Me.HostCacheInstance

            ' An unknown name ends the call silently without logging.
            Dim lastgang As clsLastgang = _LastgangCollection.FirstOrDefault(Function(x) x.SName.Equals(lastgangSName))

            If lastgang Is Nothing Then Exit Sub

            Dim historyValues As List(Of LastgangHistoryValue) = GetHistorySumValuesForDK(lastgang.RefSName,
                                                                                          lastgang.CalcMode,
                                                                                          lastgang.CalcIntervalBegin,
                                                                                          lastgang.CalcIntervalEnd)
            Dim calculations = CalculationsToString(historyValues, lastgang.CalcMode)

            SaveLastgangSummenwerte(lastgangSName, lastgang.RefSName, lastgang.Bez, calculations, Date.Now, lastgang.CalcIntervalBegin, lastgang.CalcIntervalEnd, lastgang.CalcMode, lastgang.AutoCalc)

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Recomputes the percentage grid from history in the profile's interval and stores it in
    ''' CalculatedValues, in the Calculations string and, reparsed from that string, in
    ''' ParsedValues.
    ''' </summary>
    Public Sub BerechneLastgang(lastgangSName As String)
        Try
            Dim cache = Me.HostCacheInstance

            Dim lastgang As clsLastgang = _LastgangCollection.FirstOrDefault(Function(x) x.SName.Equals(lastgangSName))

            If lastgang Is Nothing Then Exit Sub

            Dim historyValues As List(Of LastgangHistoryValue) = GetHistorySumValuesForDK(lastgang.RefSName,
                                                                                          lastgang.CalcMode,
                                                                                          lastgang.CalcIntervalBegin,
                                                                                          lastgang.CalcIntervalEnd)
            ' If the reference data configuration is unknown or has no history, this returns a 1x1
            ' zero grid, which is saved as "0" and parses back to a zero grid of the mode's full
            ' size.
            Dim calculatedValues = CalculateLastgangFromHistoryValues(historyValues, lastgang.CalcMode)

            lastgang.CalculatedValues = calculatedValues

            ' The stored string now holds percentages, and ParsedValues is parsed from it as at
            ' load.
            Dim calculations = CalculationsToString(calculatedValues)

            SaveLastgang(lastgangSName, lastgang.RefSName, lastgang.Bez, calculations, Date.Now, lastgang.CalcIntervalBegin, lastgang.CalcIntervalEnd, lastgang.CalcMode, lastgang.AutoCalc)
            ' Must follow SaveLastgang, which writes the new Calculations string that the parser
            ' reads; parsing first would rebuild the old values.
            lastgang.ParsedValues = ParseCalculationStringToArray(lastgang)

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns -1 when the profile is missing, has not been parsed, has an unsupported mode or the
    ''' lookup throws (for example a grid too small for the row index); other values come straight
    ''' from ParsedValues.
    ''' </summary>
    Public Function LastgangWert(lastgangSName As String, abfrageDatum As Date) As Double
        Dim result As Double = -1
        Try
            Dim cache = Me.HostCacheInstance

            Dim lastgang As clsLastgang = _LastgangCollection.FirstOrDefault(Function(x) x.SName.Equals(lastgangSName))

            If lastgang Is Nothing Then Return -1
            If lastgang.ParsedValues Is Nothing Then Return -1

            'wochentag ermitteln
            'Summenwerte oder Prozentwerte sind nicht relevant fürs auslesen, die Berechnung wird ja per Array aufgebaut
            If lastgang.CalcMode = clsLastgang.CalculationMode.SevenDays24HoursPerWeek Then 'Salden 7
                ' DayOfWeek counts Sunday as 0 up to Saturday as 6, matching the row order of the
                ' 7-row grid; for example Wednesday 14:30 reads row 3, column 14.
                Dim HVDay As Integer = abfrageDatum.DayOfWeek
                Dim HVHour As Integer = abfrageDatum.Hour
                result = lastgang.ParsedValues(HVDay, HVHour)
            ElseIf lastgang.CalcMode = clsLastgang.CalculationMode.ThreeDays24HoursPerWeek Then 'Salden 2
                Dim dayInArray As Integer
                Dim HVDayValue As Integer = abfrageDatum.DayOfWeek
                ' Rows of the 3-row grid are Sunday, Monday to Friday, Saturday; for example
                ' Friday 08:00 reads row 1, column 8.
                Select Case HVDayValue
                    Case 0
                        dayInArray = 0
                    Case 1 To 5
                        dayInArray = 1
                    Case 6
                        dayInArray = 2
                End Select
                Dim HVHour As Integer = abfrageDatum.Hour
                result = lastgang.ParsedValues(dayInArray, HVHour)
            ElseIf lastgang.CalcMode = clsLastgang.CalculationMode.OneDay24HoursPerWeek Then 'Salden 0
                ' hetzt normale Tage raus um diese für das Summarisch in z.b. spalte 0 zu haben
                Dim HVHour As Integer = abfrageDatum.Hour
                ' All weekdays share the single row, so only the hour selects the value.
                result = lastgang.ParsedValues(0, HVHour)
            Else
                ' Caught below, so the caller just gets -1 and a log entry.
                Throw New InvalidOperationException($"Mode {lastgang.CalcMode} in Lastgang {lastgang.SName} is not valid")
            End If
        Catch ex As Exception
            LogError(ex)
        End Try

        Return result
    End Function
#Region "Lastgang Diagramm"
    ''' <summary>
    ''' Creates one diagram series per grid row, suffixed with German day names in the same row
    ''' order that LastgangWert uses, for example name_Montag for row 1 in the 7-day mode.
    ''' </summary>
    Public Sub ErstelleDiagramm(lastgangSName As String, diagrammDKSName As String)
        Try
            Dim cache = Me.HostCacheInstance

            Dim lastgang As clsLastgang = _LastgangCollection.FirstOrDefault(Function(x) x.SName.Equals(lastgangSName))

            If lastgang Is Nothing Then Exit Sub

            If lastgang.CalcMode = clsLastgang.CalculationMode.SevenDays24HoursPerWeek Then ' Kalkulationsmodus 0
                CreateHistoryValueDKForDiagram(lastgang, diagrammDKSName & "_Sonntag", 0)
                CreateHistoryValueDKForDiagram(lastgang, diagrammDKSName & "_Montag", 1)
                CreateHistoryValueDKForDiagram(lastgang, diagrammDKSName & "_Dienstag", 2)
                CreateHistoryValueDKForDiagram(lastgang, diagrammDKSName & "_Mittwoch", 3)
                CreateHistoryValueDKForDiagram(lastgang, diagrammDKSName & "_Donnerstag", 4)
                CreateHistoryValueDKForDiagram(lastgang, diagrammDKSName & "_Freitag", 5)
                CreateHistoryValueDKForDiagram(lastgang, diagrammDKSName & "_Samstag", 6)
            ElseIf lastgang.CalcMode = clsLastgang.CalculationMode.ThreeDays24HoursPerWeek Then ' Kalkulationsmodus 1
                CreateHistoryValueDKForDiagram(lastgang, diagrammDKSName & "_Sonntag", 0)
                CreateHistoryValueDKForDiagram(lastgang, diagrammDKSName & "_Werktage", 1)
                CreateHistoryValueDKForDiagram(lastgang, diagrammDKSName & "_Samstag", 2)
            ElseIf lastgang.CalcMode = clsLastgang.CalculationMode.OneDay24HoursPerWeek Then 'Kalkulationsmodus 2
                CreateHistoryValueDKForDiagram(lastgang, diagrammDKSName & "_Wochentag", 0)
            Else
                Throw New Exception($"Mode {lastgang.CalcMode} in Lastgang {lastgang.SName} is not valid")
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Finds or creates a numeric, history-enabled data configuration named dkSName and writes row
    ''' index of CalculatedValues into its history as 24 hourly points on the reference day.
    ''' </summary>
    Private Sub CreateHistoryValueDKForDiagram(lastgang As clsLastgang, dkSName As String, index As Long)
        Try
            Dim cache = Me.HostCacheInstance

            Dim hostModules = _HostModules

            Dim dk As clsDataKonfig = Nothing

            ' A new configuration is first upserted by SName so the database assigns its ID, then
            ' cached and pushed to WebSocket clients before any values are written.
            If Not cache.NewDKCacheDictionary.TryGetValue(dkSName, dk) Then
                dk = New clsDataKonfig With {
                    .bez = dkSName,
                    .history = 1,
                    .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric,
                    .lastvalueupdate = Date.Now,
                    .sName = dkSName
                }

                Dim r = cache.xNetDB.WriteDataKonfigs(enumDKWriteType.upsertFullBySNameReturningID.GetDKWriteInput, dk.ToList)
                ' The new ID is taken from the first returning value of the first write result.
                dk.ID = r.Results(0).ReturningValues(0).ReturningValue

                ' TryAdd leaves an entry that another thread added in the meantime in place, while
                ' dk here keeps the instance just written.
                cache.NewDKCacheDictionary.TryAdd(dk.sName, dk)

                Dim ws = CType(hostModules.Modules_TryGetSingle(SiMonModuleID.HostWebSocket), WebSocketModule)
                ws.PushSingleDKToClients(dk)
            End If

            Dim refDate As Date = _Diagramday

            ' Only two-dimensional grids are written; the data configuration may already have been
            ' created even when no values follow.
            If lastgang.CalculatedValues.Rank < 2 Then Exit Sub

            Dim upperBound = lastgang.CalculatedValues.GetUpperBound(1)
            For idx = 0 To upperBound
                ' A row index past the grid's first bound throws and is logged, for example row 1
                ' of the 1x1 grid produced from empty history.
                Dim value = lastgang.CalculatedValues(index, idx)

                ' Each hour column idx becomes one history value at the reference day plus idx
                ' hours, for example idx 13 at 2000-01-01 13:00.
                cache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(dk, 3, refDate.AddHours(idx), 0, 0, value, "", False, False, Nothing, Date.MinValue)

            Next

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Normalises each row of the history grid to percentages of its own row total, rounded to
    ''' decimalPlaces; for example a row with 1 at hour 0, 3 at hour 1 and zeros elsewhere has sum 4
    ''' and becomes 25, 75 and zeros.
    ''' </summary>
    Public Function CalculateLastgangFromHistoryValues(lastgangValues As List(Of LastgangHistoryValue), mode As clsLastgang.CalculationMode) As Double(,)
        Dim result(0, 0) As Double
        Try
            ' Null or empty input returns the 1x1 zero grid instead of a full-size grid of the
            ' mode.
            If lastgangValues Is Nothing OrElse lastgangValues.Count = 0 Then Return result

            ' Kalkulationen in array wandeln
            Dim values(,) As Double = ValueListToArray(lastgangValues, mode)

            ' The result keeps the exact shape of the history grid, so row and column indexes mean
            ' the same as in ValueListToArray.
            ReDim result(values.GetUpperBound(0), values.GetUpperBound(1))


            ' pro Wochentag durchlaufen
            For i = 0 To values.GetUpperBound(0)
                ' Summe des Wochentags
                Dim sum As Double = 0

                ' Summe berechnen
                For k = 0 To values.GetUpperBound(1)
                    sum += values(i, k)
                Next

                ' Prozentwerte berechnen
                If sum <> 0 Then
                    For j As Integer = 0 To values.GetUpperBound(1)
                        ' Negative values in a row are kept as they are, so percentages are not
                        ' limited to the range 0 to 100.
                        Dim percent = ((values(i, j) * 100) / sum)
                        percent = Math.Round(percent, decimalPlaces)
                        result(i, j) = percent

                    Next
                Else
                    ' Fallback: Gleichverteilung innerhalb des Wochentags
                    Dim fallback As Double = 0
                    Dim upperBound = values.GetUpperBound(1)

                    If upperBound >= 0 Then
                        ' With 24 columns every hour of a zero-sum row gets 100 / 24, rounded to
                        ' 4.1667.
                        fallback = Math.Round(100 / (upperBound + 1), decimalPlaces)
                    End If

                    For idx = 0 To values.GetUpperBound(1)
                        result(i, idx) = fallback
                    Next
                End If
            Next

        Catch ex As Exception
            LogError(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Same row-wise percentage calculation, but on the profile's ParsedValues, which
    ''' SaveLastgangSummenwerte has just filled with raw sums; if ParsedValues is Nothing the
    ''' exception is logged and the 1x1 zero grid is returned.
    ''' </summary>
    Public Function CalculateLastgangFromHistoryValues(lastgang As clsLastgang) As Double(,)
        Dim values = lastgang.ParsedValues
        Dim result(0, 0) As Double
        Try

            ReDim result(values.GetUpperBound(0), values.GetUpperBound(1))


            ' pro Wochentag durchlaufen
            For i = 0 To values.GetUpperBound(0)
                ' Summe des Wochentags
                Dim sum As Double = 0

                ' Summe berechnen
                For k = 0 To values.GetUpperBound(1)
                    sum += values(i, k)
                Next

                ' Prozentwerte berechnen
                If sum <> 0 Then
                    For j As Integer = 0 To values.GetUpperBound(1)
                        Dim percent = ((values(i, j) * 100) / sum)
                        percent = Math.Round(percent, decimalPlaces)
                        result(i, j) = percent

                    Next
                Else
                    ' Fallback: Gleichverteilung innerhalb des Wochentags
                    Dim fallback As Double = 0
                    Dim upperBound = values.GetUpperBound(1)

                    If upperBound >= 0 Then
                        fallback = Math.Round(100 / (upperBound + 1), decimalPlaces)
                    End If

                    For idx = 0 To values.GetUpperBound(1)
                        result(i, idx) = fallback
                    Next
                End If
            Next

        Catch ex As Exception
            LogError(ex)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Resolves the data configuration by SName through the cache and loads its history between von
    ''' and bis, already grouped according to mode; an unknown SName or a failed load yields an
    ''' empty list.
    ''' </summary>
    Public Function GetHistorySumValuesForDK(sname As String, mode As clsLastgang.CalculationMode, von As Date, bis As Date) As List(Of LastgangHistoryValue)
        Dim result As New List(Of LastgangHistoryValue)
        Try

            Dim cache = Me.HostCacheInstance
            Dim dk As clsDataKonfig = Nothing

            If cache.NewDKCacheDictionary.TryGetValue(sname, dk) Then
                result = cache.xNetDB.LoadFormattedHistoryByDKIDWithinTimeframe(dk.ID, mode, von, bis)
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Places history values into a grid of 7, 3 or 1 rows by 24 hours; each value's Weekday and
    ''' Hour are used directly as indexes, so a later entry for the same slot overwrites an earlier
    ''' one and slots without data stay 0.
    ''' </summary>
    Public Function ValueListToArray(values As List(Of LastgangHistoryValue), mode As clsLastgang.CalculationMode) As Double(,)
        Dim resultArray(0, 0) As Double
        Try
            If values Is Nothing Then Return resultArray

            If mode = clsLastgang.CalculationMode.SevenDays24HoursPerWeek Then
                ReDim resultArray(6, 23)

                For idx As Integer = 0 To values.Count - 1
                    Dim weekday As Integer = values(idx).Weekday
                    Dim hour As Integer = values(idx).Hour

                    ' A weekday or hour outside the grid throws, and the partly filled grid is
                    ' returned after logging.
                    resultArray(weekday, hour) = values(idx).Value
                Next

            ElseIf mode = clsLastgang.CalculationMode.ThreeDays24HoursPerWeek Then
                ReDim resultArray(2, 23)

                For idx As Integer = 0 To values.Count - 1
                    Dim weekday As Integer = values(idx).Weekday
                    Dim hour As Integer = values(idx).Hour

                    resultArray(weekday, hour) = values(idx).Value
                Next

            ElseIf mode = clsLastgang.CalculationMode.OneDay24HoursPerWeek Then
                ReDim resultArray(0, 23)

                For idx As Integer = 0 To values.Count - 1
                    Dim hour As Integer = values(idx).Hour

                    ' In the single-row mode the Weekday of the history value is ignored.
                    resultArray(0, hour) = values(idx).Value
                Next
            Else
                Throw New InvalidOperationException($"Mode {mode} not supported")
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
        Return resultArray
    End Function

    ''' <summary>
    ''' Replaces the shared collection's contents with all profiles from the database and rebuilds
    ''' their grids from the stored strings.
    ''' </summary>
    Private Sub ReadAllLastgaengeAndInit()
        Try

            Dim cache = Me.HostCacheInstance

            If _LastgangCollection IsNot Nothing Then
                ' Items are taken out one by one instead of replacing the collection, so the host
                ' cache keeps referring to the same object.
                While _LastgangCollection.Count > 0
                    Dim item = _LastgangCollection.Take()
                End While
            End If

            Dim result = cache.xNetDB.LoadAllLastgaenge

            If result IsNot Nothing Then
                For Each lastgang In result
                    _LastgangCollection.Add(lastgang)
                Next
            End If

            ' ParsedValues and CalculatedValues are both parsed from the same string, so after
            ' start-up the diagram grid equals the stored values, whether those were percentages
            ' or sums; profiles with a blank string keep the grids that the loader set.
            For Each lastgang In _LastgangCollection
                If Not String.IsNullOrWhiteSpace(lastgang.Calculations) Then
                    lastgang.ParsedValues = ParseCalculationStringToArray(lastgang)
                    lastgang.CalculatedValues = ParseCalculationStringToArray(lastgang)
                End If
            Next

        Catch ex As Exception
            LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the mode's grid and fills it from the semicolon string in row-major order: entry idx
    ''' goes to row idx \ 24, column idx Mod 24, so for example idx 29 lands at row 1, column 5.
    ''' </summary>
    Private Function ParseCalculationStringToArray(lastgang As clsLastgang) As Double(,)

        Dim calculationMode = lastgang.CalcMode
        Dim calculationString As String = lastgang.Calculations
        Dim parameters As String()

        Dim result(0, 0) As Double
        Try

            If calculationMode = clsLastgang.CalculationMode.SevenDays24HoursPerWeek Then
                ReDim result(6, 23)
            ElseIf calculationMode = clsLastgang.CalculationMode.ThreeDays24HoursPerWeek Then
                ReDim result(2, 23)
            ElseIf calculationMode = clsLastgang.CalculationMode.OneDay24HoursPerWeek Then
                ReDim result(0, 23)
            Else
                Throw New Exception($"Mode {calculationMode} not supported.")
            End If


            ' StringSplitOptions.None keeps empty entries, so every later value stays in its
            ' position; an empty entry leaves that slot at 0.
            parameters = calculationString.Split(";", StringSplitOptions.None)

            For idx As Integer = 0 To parameters.GetUpperBound(0)
                If parameters(idx) = "" Then
                    Continue For
                End If

                ' CDbl parses with the current culture, matching how StringBuilder.Append writes
                ' doubles in CalculationsToString; more entries than grid slots throw and the
                ' partly filled grid is returned.
                result(CInt(Math.Floor(idx / 24)), idx Mod 24) = CDbl(parameters(idx))
            Next

        Catch ex As Exception
            LogErrorForHostStartUpAndPush(ex)
        End Try
        Return result
    End Function

#Region "Save to DB"
    ''' <summary>
    ''' Updates the profile with this SName in memory, or adds a new one, then writes it to the
    ''' database and returns the ID from schreibeLastgang, or 0 on error; ParsedValues and
    ''' CalculatedValues are left untouched, so callers must refresh them.
    ''' </summary>
    Public Function SaveLastgang(sname As String, refSName As String, bez As String, calculations As String, lastValueUpdate As Date, calcIntervalBegin As Date, calcIntervalEnd As Date, Optional calcMode As Integer = 0, Optional autoCalc As Integer = 0) As Integer
        Try
            Dim cache = Me.HostCacheInstance

            Dim isNew As Boolean = False

            Dim id As Long = 0
            Dim lastgang As clsLastgang = _LastgangCollection.FirstOrDefault(Function(x) x.SName.Equals(sname))

            If lastgang Is Nothing Then
                lastgang = New clsLastgang
                isNew = True
            End If

            lastgang.SName = sname
            lastgang.RefSName = refSName
            lastgang.Bez = bez
            lastgang.Calculations = calculations
            lastgang.LastValueUpdate = lastValueUpdate
            lastgang.CalcIntervalBegin = calcIntervalBegin
            lastgang.CalcIntervalEnd = calcIntervalEnd
            lastgang.CalcMode = calcMode
            lastgang.AutoCalc = autoCalc

            ' The new profile joins the shared collection before the database write, so it stays
            ' in memory even when the write fails.
            If isNew Then
                _LastgangCollection.Add(lastgang)
            End If

            id = cache.xNetDB.schreibeLastgang(lastgang)

            Return id

        Catch ex As Exception
            LogError(ex)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Same upsert as SaveLastgang, but it also treats Calculations as raw sums: ParsedValues gets
    ''' the parsed sums and CalculatedValues their row-wise percentages.
    ''' </summary>
    Public Function SaveLastgangSummenwerte(sname As String, refSName As String, bez As String, calculations As String, lastValueUpdate As Date, calcIntervalBegin As Date, calcIntervalEnd As Date, Optional calcMode As Integer = 0, Optional autoCalc As Integer = 0) As Integer
        Try
            Dim cache = Me.HostCacheInstance

            Dim isNew As Boolean = False

            Dim id As Long = 0
            Dim lastgang As clsLastgang = _LastgangCollection.FirstOrDefault(Function(x) x.SName.Equals(sname))

            If lastgang Is Nothing Then
                lastgang = New clsLastgang
                isNew = True
            End If

            lastgang.SName = sname
            lastgang.RefSName = refSName
            lastgang.Bez = bez
            lastgang.Calculations = calculations
            lastgang.LastValueUpdate = lastValueUpdate
            lastgang.CalcIntervalBegin = calcIntervalBegin
            lastgang.CalcIntervalEnd = calcIntervalEnd
            lastgang.CalcMode = calcMode
            lastgang.AutoCalc = autoCalc

            If Not String.IsNullOrWhiteSpace(lastgang.Calculations) Then
                lastgang.ParsedValues = ParseCalculationStringToArray(lastgang)
                lastgang.CalculatedValues = CalculateLastgangFromHistoryValues(lastgang)
            End If

            If isNew Then
                _LastgangCollection.Add(lastgang)
            End If

            id = cache.xNetDB.schreibeLastgang(lastgang)

            Return id

        Catch ex As Exception
            LogError(ex)
        End Try
        Return 0
    End Function


    ''' <summary>
    ''' Joins a flat array with semicolons without any grid layout.
    ''' </summary>
    Public Function CalculationsToString(calculations As Double()) As String
        Dim result As String = ""
        Try
            result = String.Join(";", calculations)
        Catch ex As Exception
            LogError(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Flattens a grid row by row with semicolons; this matches the parser's idx \ 24 layout only
    ''' because every grid here has 24 columns, for example a 3x24 grid gives 72 entries.
    ''' </summary>
    Public Function CalculationsToString(calculations As Double(,)) As String
        Dim result As New Text.StringBuilder()
        Try
            Dim i As Integer
            Dim j As Integer

            i = calculations.GetUpperBound(0)
            j = calculations.GetUpperBound(1)

            For k = 0 To i
                For l = 0 To j
                    result.Append(calculations(k, l))
                    result.Append(";"c)
                Next
            Next

            ' Drops the trailing separator appended after the last value.
            If result.Length > 0 Then
                result.Length -= 1
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
        Return result.ToString
    End Function

    ''' <summary>
    ''' Converts a history list straight to the flat string without percentage calculation, which is
    ''' how raw sums reach storage.
    ''' </summary>
    Public Function CalculationsToString(calculations As List(Of LastgangHistoryValue), mode As clsLastgang.CalculationMode) As String
        Dim result As String = ""
        Try
            Dim calc(,) As Double = ValueListToArray(calculations, mode)
            result = CalculationsToString(calc)

        Catch ex As Exception
            LogError(ex)
        End Try
        Return result
    End Function

#End Region
    Private Sub LogInfo(info As String)
        LogInfoAndPush(info, False)
    End Sub
    ''' <summary>
    ''' Error path used by all non-start-up Catch blocks in this module; start-up code uses the
    ''' start-up logger instead.
    ''' </summary>
    Private Sub LogError(ex As Exception)
        LogErrorAndPush(ex, False)
    End Sub

    ''' <summary>
    ''' The cancellation token is not observed, and the result is success even when CopiedLoad
    ''' logged an exception.
    ''' </summary>
    Public Overrides Async Function LoadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedLoad)

        Return SiMonModuleResult.success
    End Function

    ''' <summary>
    ''' Unloading only runs the empty CopiedUnLoad, so profiles stay in the shared collection.
    ''' </summary>
    Public Overrides Async Function UnloadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedUnLoad)

        Return SiMonModuleResult.success
    End Function
End Class
