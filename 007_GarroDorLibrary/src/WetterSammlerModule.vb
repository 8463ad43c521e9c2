' Collects weather forecasts and writes them as numeric data values through the host cache's
' database object. On load it registers the data configurations that the values go into. It then
' starts a timer whose ticks run a background worker, which fetches the weather for the location
' held in the cache's latitude and longitude values. It also starts a second five-minute timer
' that takes named locations from WetterStack one at a time and handles each on another worker.
' Both fetch paths fill the shared _WeatherList under a lock and write each forecast entry twice:
' once under a running series name and once under a name with the relative day and hour appended.
' Unloading stops the first timer and detaches its handlers.
Imports System.ComponentModel
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports SiMon_Classes
Imports SiMon_Classes.Weather

Public Class WetterSammlerModule
    Inherits SiMonModuleBase
    ''' <summary>
    ''' Buffer for the latest GetWeather result, and also the lock object. It keeps the timer worker
    ''' and the stack worker from clearing or refilling it while the other is iterating.
    ''' </summary>
    Private ReadOnly _WeatherList As New List(Of WeatherDetails)()
    Private ReadOnly _System As String = "WetterSammler"
    Private ReadOnly _WetterWorker As New BackgroundWorker
    Private ReadOnly _WetterTimer As New Timers.Timer
    Private ReadOnly _StackWorker As New BackgroundWorker
    Private ReadOnly _StackTimer As New Timers.Timer
    Private _CurrentlyWorking As Boolean = False
    ''' <summary>
    ''' Set by doWorkStackTimer before it starts the stack worker and cleared when that worker
    ''' completes or has nothing to do. While it is set, later stack ticks return early, so zwList
    ''' is not cleared while it is being processed.
    ''' </summary>
    Private _MaybeBusy As Boolean = False
    ''' <summary>
    ''' Ensures the stack timer and the stack worker handlers are set up once, even if CopiedLoad
    ''' runs again after an unload.
    ''' </summary>
    Private _SecondInit As Boolean = False

#Region "Props"
    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.WetterSammler
    Public Overrides Property InitOrderNumber As Long = 21
    Public Overrides Property ShutDownOrderNumber As Long = 9
    Public Overrides Property SystemName As String = "[WEATHER]"
    ''' <summary>
    ''' Queue of named locations filled from outside this class. doWorkStackTimer removes at most
    ''' one item per tick.
    ''' </summary>
    Public ReadOnly Property WetterStack As New BlockingCollection(Of WetterStackStruct)
    ''' <summary>
    ''' Batch handed to the stack worker as its argument. It is reused on every tick, so it may only
    ''' be cleared once the previous run has finished.
    ''' </summary>
    Private zwList As New ObservableCollection(Of WetterStackStruct)
    ''' <summary>
    ''' Seven value types with their units. CreateWeatherDKs combines them with every relative day
    ''' and every third hour.
    ''' </summary>
    Private Shared ReadOnly _DataTypesAndUnits As New List(Of DatatypeAndUnit) From {New DatatypeAndUnit("TemperaturMax", "°C"), New DatatypeAndUnit("TemperaturMin", "°C"), New DatatypeAndUnit("Wetter", ""), New DatatypeAndUnit("Windrichtung", "°"), New DatatypeAndUnit("Windgeschwindigkeit", "mps"), New DatatypeAndUnit("LuftDruck", "hPa"), New DatatypeAndUnit("Luftfeuchtigkeit", "%")}
    ''' <summary>
    ''' Day labels used for the pre-created names. getDateAsString can also return "morgen+4", which
    ''' has no entry here.
    ''' </summary>
    Private Shared ReadOnly _RelativeDays As New List(Of String) From {"heute", "morgen", "morgen+1", "morgen+2", "morgen+3", "gestern", "gestern+1"}
    Private TargetCount As Long = 0
#End Region ' Props

    ''' <summary>
    ''' Pairs a value-type name with its unit, as input for CreateWeatherDKs.
    ''' </summary>
    Public Structure DatatypeAndUnit
        Public Property DataType As String
        Public Property Unit As String
        Public Sub New(dataType As String, unit As String)
            Me.DataType = dataType
            Me.Unit = unit
        End Sub
    End Structure

    ''' <summary>
    ''' One generated data-configuration name with its unit, as produced by CreateWeatherDKs.
    ''' </summary>
    Public Structure DatakonfigAndUnit
        Public Property Name As String
        Public Property Unit As String
        Public Sub New(name As String, unit As String)
            Me.Name = name
            Me.Unit = unit
        End Sub
    End Structure

    Public Sub New(cacheinstance As clsCacheBase)
        MyBase.New(cacheinstance)
    End Sub

    ''' <summary>
    ''' Runs the blocking setup on the thread pool. It reports success without exception, because
    ''' CopiedLoad catches and logs its own errors.
    ''' </summary>
    Public Overrides Async Function LoadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedLoad)
        Return SiMonModuleResult.success
    End Function

    Private Sub CopiedLoad()
        Try
            ' Every method reads the shared host cache through HostCacheInstance, typed as
            ' clsCache to reach the weather settings and the database object.
            Dim oCache As clsCache = HostCacheInstance
            modLogWrapperHost.LogInfoForHostStartUpAndPush($"{SystemName} init")
            ' The timer and worker handlers are attached on every load. CopiedUnLoad removes them,
            ' so a reload does not attach them twice.
            AddHandler _WetterWorker.DoWork, AddressOf doWork
            AddHandler _WetterTimer.Elapsed, AddressOf WetterTimer_Tick

            ' Data configurations and the periodic fetch are set up only when weather collection
            ' is switched on. The stack path below is set up either way.
            If oCache.WetterSammeln = 1 Then
                Dim dki As New List(Of clsDataKonfig) From {
                    New clsDataKonfig With {.bez = oCache.TempMaxName, .Dezimalen = 2, .Einheit = "°C", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric, .sName = oCache.TempMaxName},
                    New clsDataKonfig With {.bez = oCache.TempMinName, .Dezimalen = 2, .Einheit = "°C", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric, .sName = oCache.TempMinName},
                    New clsDataKonfig With {.bez = oCache.HumidityName, .Dezimalen = 2, .Einheit = "%", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric, .sName = oCache.HumidityName},
                    New clsDataKonfig With {.bez = oCache.WetterName, .Dezimalen = 0, .Einheit = "", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric, .sName = oCache.WetterName},
                    New clsDataKonfig With {.bez = oCache.WindDirName, .Dezimalen = 0, .Einheit = "", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric, .sName = oCache.WindDirName},
                    New clsDataKonfig With {.bez = oCache.WindSpName, .Dezimalen = 2, .Einheit = "mps", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric, .sName = oCache.WindSpName},
                    New clsDataKonfig With {.bez = oCache.PressName, .Dezimalen = 2, .Einheit = "hPa", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric, .sName = oCache.PressName}
                }
                ' Upserts the seven base series in a single call, with two decimals for measured
                ' values and none for the weather code and wind direction.
                oCache.xNetDB.WriteDataKonfigs(SIMON.enumDKWriteType.upsertForWeather.GetDKWriteInput, dki.ToList)
                oCache.AddToDataKCollIfNotExists(oCache.TempMaxName)
                oCache.AddToDataKCollIfNotExists(oCache.TempMinName)
                oCache.AddToDataKCollIfNotExists(oCache.HumidityName)
                oCache.AddToDataKCollIfNotExists(oCache.WetterName)
                oCache.AddToDataKCollIfNotExists(oCache.WindSpName)
                oCache.AddToDataKCollIfNotExists(oCache.PressName)
                ' Produces 7 types × 7 day labels × 8 hours (0, 3, …, 21) = 392 names, for example
                ' xTempCont_LuftDruck_morgen_9 with unit hPa.
                Dim dataKonfigAndUnits = CreateWeatherDKs()
                For Each daKoAndU In dataKonfigAndUnits
                    Dim nam = daKoAndU.Name
                    Dim unit = daKoAndU.Unit
                    ' Only names missing from NewDKCacheDictionary are written, each in its own
                    ' upsert call with history 0. A second load therefore skips names that are
                    ' already cached.
                    If oCache.NewDKCacheDictionary.ContainsKey(nam) = False Then
                        Dim outputResult As SIMON.clsDKWriteOutput = oCache.xNetDB.WriteDataKonfigs(SIMON.enumDKWriteType.upsertForWeather.GetDKWriteInput, (New clsDataKonfig With {.bez = nam, .sName = nam, .Einheit = unit, .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric, .history = 0}).ToList)
                    End If

                Next
                dataKonfigAndUnits.Clear()
                dataKonfigAndUnits = Nothing

                ' WetterInterval is read as seconds, so 600 becomes 600000 ms. If it cannot be
                ' converted to an integer, the exception skips the timer start and the stack setup
                ' below, and it is logged in the catch block.
                _WetterTimer.Interval = New TimeSpan(0, 0, Convert.ToInt32(oCache.WetterInterval)).TotalMilliseconds
                _WetterTimer.Start()
            End If

            If _SecondInit = False Then
                _SecondInit = True
                _CurrentlyWorking = True
                ' Five minutes, or 300000 ms, between attempts to take one location from
                ' WetterStack.
                _StackTimer.Interval = New TimeSpan(0, 0, 5, 0, 0).TotalMilliseconds
                AddHandler _StackTimer.Elapsed, AddressOf doWorkStackTimer
                _StackTimer.Start()

                ' The stack worker handlers are attached after the timer starts. This is harmless
                ' because the first tick comes five minutes later.
                AddHandler _StackWorker.DoWork, AddressOf StackBW_DoWork
                AddHandler _StackWorker.RunWorkerCompleted, AddressOf StackBW_Completed
            End If
            modLogWrapperHost.LogInfoForHostStartUpAndPush($"{SystemName} done")
        Catch ex As Exception
            modLogWrapperHost.LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub

    Public Overrides Async Function UnloadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedUnLoad)
        Return SiMonModuleResult.success
    End Function
    ''' <summary>
    ''' Stops the periodic fetch before detaching its handlers, so no new tick can start the worker
    ''' while it is being unwired. The stack timer and its worker are not touched here.
    ''' </summary>
    Private Sub CopiedUnLoad()
        Try
            LogInfo($"{SystemName} Unloading...")
            ' stop timer from aktion
            _CurrentlyWorking = False
            _WetterTimer.Stop()
            ' remove handler of worker
            RemoveHandler _WetterWorker.DoWork, AddressOf doWork
            ' remove handler of timer
            RemoveHandler _WetterTimer.Elapsed, AddressOf WetterTimer_Tick
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
#Region "Worker"
    ''' <summary>
    ''' Starts a fetch only when the previous one has finished. RunWorkerAsync on a busy
    ''' BackgroundWorker throws, so overlapping ticks are simply dropped.
    ''' </summary>
    Public Sub WetterTimer_Tick(sender As Object, e As Timers.ElapsedEventArgs)
        Try
            If _WetterWorker.IsBusy = False Then _WetterWorker.RunWorkerAsync()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Findet aus einem DateTime den Tag und macht einen String draus wie heute, morgen, gestern bzw. übermorgen
    ''' </summary>
    ''' <param name="rDate"></param>
    ''' <returns></returns>
    Private Function getDateAsString(rDate As Date) As String
        ' ret is reached only when the try block fails, and then an empty string is returned.
        Dim ret As String = ""
        Try
            ' Compares calendar days against today. If today is day D, an entry for D+2 gives
            ' "morgen+1" and one for D-1 gives "gestern". Today, D+6 and later, and D-3 and
            ' earlier all fall through to "heute".
            If rDate.Date = Now.Date.AddDays(1) Then
                Return "morgen"
            ElseIf rDate.Date = Now.Date.AddDays(2) Then
                Return "morgen+1"
            ElseIf rDate.Date = Now.Date.AddDays(3) Then
                Return "morgen+2"
            ElseIf rDate.Date = Now.Date.AddDays(4) Then
                Return "morgen+3"
            ElseIf rDate.Date = Now.Date.AddDays(5) Then
                Return "morgen+4"
            ElseIf rDate.Date = Now.Date.AddDays(-1) Then
                Return "gestern"
            ElseIf rDate.Date = Now.Date.AddDays(-2) Then
                Return "gestern+1"
            Else
                Return "heute"
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Schreibt in die DB die aktuellen Wetterwerte
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Sub doWork(sender As Object, e As DoWorkEventArgs)
        ' Runs on the background worker started by WetterTimer_Tick.
        Dim oCache As clsCache = HostCacheInstance
        Try
            ' Both location values must exist in the cache. Their LastValue supplies the latitude
            ' and longitude passed to GetWeather.
            If IsNothing(oCache.xNetDKWetterLat) = True Then Exit Sub
            If IsNothing(oCache.xNetDKWetterLong) = True Then Exit Sub

            Dim dl As Double = 0
            Dim gr As Double = 0
            Dim hr As Double = 0
            ' The list is cleared and refilled inside the lock, so a concurrent DoWetter never
            ' sees a half-filled list.
            SyncLock _WeatherList
            _WeatherList.Clear()
            _WeatherList.AddRange(GetWeather(oCache.xNetDKWetterLat.LastValue, oCache.xNetDKWetterLong.LastValue))
            Dim Tagname As String = ""
            Dim StundeName As String = ""
            Dim Daystamp As String = ""
            ' Entries are processed from the latest date to the earliest, so the last write to
            ' each running series comes from the earliest entry.
            For Each de As WeatherDetails In _WeatherList.OrderByDescending(Function(x) x.RealDate)
                Tagname = getDateAsString(de.RealDate)
                StundeName = de.RealDate.Hour.ToString()
                ' For an entry dated tomorrow at 15:00 this gives "_morgen_15", which has the same
                ' _<day>_<hour> shape as the names CreateWeatherDKs registers.
                Daystamp = "_" & Tagname & "_" & StundeName


                ' Each value type is written only when its cache flag equals 1. Every enabled
                ' value goes to the running series and to its day/hour variant.
                If Convert.ToInt32(oCache.TempMax) = 1 Then
                    ' Strips everything except digits, comma, dot and minus, so "-3.5 °C" becomes
                    ' "-3.5". A value that fails to convert ends the loop for all remaining
                    ' entries through the outer catch.
                    dl = Convert.ToDouble(System.Text.RegularExpressions.Regex.Replace(de.MaxTemperature, "[^0-9,.-]", ""))
                    oCache.xNetDB.schreibeDataWert2DB(oCache.TempMaxName, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, dl)
                    oCache.xNetDB.schreibeDataWert2DB(oCache.TempMaxName & Daystamp, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, dl)
                End If

                If Convert.ToInt32(oCache.TempMin) = 1 Then
                    gr = Convert.ToDouble(System.Text.RegularExpressions.Regex.Replace(de.MinTemperature, "[^0-9,.-]", ""))
                    oCache.xNetDB.schreibeDataWert2DB(oCache.TempMinName, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, gr)
                    oCache.xNetDB.schreibeDataWert2DB(oCache.TempMinName & Daystamp, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, gr)
                End If

                If Convert.ToInt32(oCache.Humidity) = 1 Then
                    hr = Convert.ToDouble(System.Text.RegularExpressions.Regex.Replace(de.Humidity, "[^0-9,.-]", ""))
                    oCache.xNetDB.schreibeDataWert2DB(oCache.HumidityName, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, hr)
                    oCache.xNetDB.schreibeDataWert2DB(oCache.HumidityName & Daystamp, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, hr)
                End If

                If Convert.ToInt32(oCache.Wetter) = 1 Then
                    ' The weather code is stored as an integer in a numeric series.
                    oCache.xNetDB.schreibeDataWert2DB(oCache.WetterName, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, Convert.ToInt32(de.Weather))
                    oCache.xNetDB.schreibeDataWert2DB(oCache.WetterName & Daystamp, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, Convert.ToInt32(de.Weather))
                End If

                If Convert.ToInt32(oCache.WindDir) = 1 Then
                End If

                If Convert.ToInt32(oCache.WindSp) = 1 Then
                    Dim WiSp As String = Convert.ToString(System.Text.RegularExpressions.Regex.Replace(de.WindSpeed, "[^0-9,.-]", ""))
                    ' Turns the dot into a comma before conversion. Under a culture that uses the
                    ' comma as decimal separator, "4.2" then parses as 4.2.
                    Dim sz As Double = Convert.ToDouble(WiSp.Replace(".", ","))
                    oCache.xNetDB.schreibeDataWert2DB(oCache.WindSpName, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, sz)
                    oCache.xNetDB.schreibeDataWert2DB(oCache.WindSpName & Daystamp, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, sz)
                End If

                If Convert.ToInt32(oCache.Press) = 1 Then
                    Dim LuDr As String = Convert.ToString(System.Text.RegularExpressions.Regex.Replace(de.Pressure, "[^0-9,.-]", ""))
                    ' Same dot-to-comma step as for wind speed. For example, "1013.2 hPa" becomes
                    ' "1013,2" before conversion.
                    Dim ldr As Double = Convert.ToDouble(LuDr.Replace(".", ","))
                    oCache.xNetDB.schreibeDataWert2DB(oCache.PressName, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, ldr)
                    oCache.xNetDB.schreibeDataWert2DB(oCache.PressName & Daystamp, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, ldr)
                End If

            Next
            End SyncLock

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Schreibt in die DB die aktuellen Wetterwerte eines Ortes
    ''' </summary>
    ''' <param name="sName"></param>
    ''' <param name="longitude"></param>
    ''' <param name="latitude"></param>
    Public Sub DoWetter(sName As String, longitude As String, latitude As String)
        ' Called from StackBW_DoWork for each queued location. Unlike doWork it ignores the
        ' per-type cache flags and writes temperature, humidity, weather, wind speed and pressure
        ' every time.
        Try
            ' A location without both coordinates is skipped without logging anything.
            If String.IsNullOrEmpty(longitude) Then Exit Sub
            If String.IsNullOrEmpty(latitude) Then Exit Sub
            Dim oCache As clsCache = HostCacheInstance

            Dim dl As Double = 0
            Dim gr As Double = 0
            Dim hr As Double = 0
            ' Uses the same lock and buffer as doWork, so the timer fetch and a queued fetch never
            ' overlap on _WeatherList.
            SyncLock _WeatherList
            _WeatherList.Clear()
            ' GetWeather takes latitude first, while this method's parameters put longitude first.
            _WeatherList.AddRange(GetWeather(latitude, longitude))
            Dim Tagname As String = ""
            Dim StundeName As String = ""
            Dim Daystamp As String = ""

            For Each de As WeatherDetails In _WeatherList.OrderByDescending(Function(x) x.RealDate)
                Tagname = getDateAsString(de.RealDate)
                StundeName = de.RealDate.Hour.ToString()
                ' Without a name the suffix matches doWork, for example "_morgen_6". With the name
                ' "Nord" it becomes "_Nord_morgen_6", which keeps separate locations in separate
                ' series.
                If String.IsNullOrEmpty(sName) Then
                    Daystamp = "_" & Tagname & "_" & StundeName
                Else
                    Daystamp = "_" & sName & "_" & Tagname & "_" & StundeName
                End If

                dl = Convert.ToDouble(System.Text.RegularExpressions.Regex.Replace(de.MaxTemperature, "[^0-9,.-]", ""))
                ' Each series is registered through addRealDataKonfig right before its first
                ' write, so a new location gets its data configurations without a separate setup
                ' step. The running series is stored under the base name or under base_name.
                If String.IsNullOrEmpty(sName) Then
                    oCache.addRealDataKonfig(oCache.TempMaxName, oCache.TempMaxName, 0, 1, clsDataKonfig.DataKonfigTyp._Numeric, "°C", 0)
                    oCache.xNetDB.schreibeDataWert2DB(oCache.TempMaxName, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, dl)
                Else
                    oCache.addRealDataKonfig(oCache.TempMaxName & "_" & sName, oCache.TempMaxName & "_" & sName, 0, 1, clsDataKonfig.DataKonfigTyp._Numeric, "°C", 0)
                    oCache.xNetDB.schreibeDataWert2DB(oCache.TempMaxName & "_" & sName, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, dl)


                End If
                ' The day/hour variant is registered with 0 as its fourth argument, where the
                ' running series above uses 1.
                oCache.addRealDataKonfig(oCache.TempMaxName & Daystamp, oCache.TempMaxName & Daystamp, 0, 0, clsDataKonfig.DataKonfigTyp._Numeric, "°C", 0)
                oCache.xNetDB.schreibeDataWert2DB(oCache.TempMaxName & Daystamp, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, dl)
                ' Same character stripping as for the maximum temperature. A value that does not
                ' convert ends the run for this location through the outer catch.
                gr = Convert.ToDouble(System.Text.RegularExpressions.Regex.Replace(de.MinTemperature, "[^0-9,.-]", ""))
                If String.IsNullOrEmpty(sName) Then
                    oCache.addRealDataKonfig(oCache.TempMinName, oCache.TempMinName, 0, 1, clsDataKonfig.DataKonfigTyp._Numeric, "°C", 0)
                    oCache.xNetDB.schreibeDataWert2DB(oCache.TempMinName, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, gr)
                Else
                    oCache.addRealDataKonfig(oCache.TempMinName & "_" & sName, oCache.TempMinName & "_" & sName, 0, 1, clsDataKonfig.DataKonfigTyp._Numeric, "°C", 0)
                    oCache.xNetDB.schreibeDataWert2DB(oCache.TempMinName & "_" & sName, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, gr)

                End If
                oCache.addRealDataKonfig(oCache.TempMinName & Daystamp, oCache.TempMinName & Daystamp, 0, 0, clsDataKonfig.DataKonfigTyp._Numeric, "°C", 0)
                oCache.xNetDB.schreibeDataWert2DB(oCache.TempMinName & Daystamp, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, gr)


                hr = Convert.ToDouble(System.Text.RegularExpressions.Regex.Replace(de.Humidity, "[^0-9,.-]", ""))
                If String.IsNullOrEmpty(sName) Then
                    oCache.addRealDataKonfig(oCache.HumidityName, oCache.HumidityName, 0, 1, clsDataKonfig.DataKonfigTyp._Numeric, "%", 0)
                    oCache.xNetDB.schreibeDataWert2DB(oCache.HumidityName, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, hr)
                Else
                    oCache.addRealDataKonfig(oCache.HumidityName & "_" & sName, oCache.HumidityName & "_" & sName, 0, 1, clsDataKonfig.DataKonfigTyp._Numeric, "%", 0)
                    oCache.xNetDB.schreibeDataWert2DB(oCache.HumidityName & "_" & sName, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, hr)
                End If
                oCache.addRealDataKonfig(oCache.HumidityName & Daystamp, oCache.HumidityName & Daystamp, 0, 0, clsDataKonfig.DataKonfigTyp._Numeric, "%", 0)
                oCache.xNetDB.schreibeDataWert2DB(oCache.HumidityName & Daystamp, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, hr)

                If String.IsNullOrEmpty(sName) Then
                    oCache.addRealDataKonfig(oCache.WetterName, oCache.WetterName, 0, 1, clsDataKonfig.DataKonfigTyp._Numeric, "", 0)
                    oCache.xNetDB.schreibeDataWert2DB(oCache.WetterName, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, Convert.ToInt32(de.Weather))
                Else
                    oCache.addRealDataKonfig(oCache.WetterName & "_" & sName, oCache.WetterName & "_" & sName, 0, 1, clsDataKonfig.DataKonfigTyp._Numeric, "", 0)
                    oCache.xNetDB.schreibeDataWert2DB(oCache.WetterName & "_" & sName, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, Convert.ToInt32(de.Weather))

                End If
                oCache.addRealDataKonfig(oCache.WetterName & Daystamp, oCache.WetterName & Daystamp, 0, 0, clsDataKonfig.DataKonfigTyp._Numeric, "", 0)
                oCache.xNetDB.schreibeDataWert2DB(oCache.WetterName & Daystamp, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, Convert.ToInt32(de.Weather))

                ' Wind speed and pressure get the dot-to-comma step before conversion, while
                ' temperatures and humidity do not.
                Dim WiSp As String = Convert.ToString(System.Text.RegularExpressions.Regex.Replace(de.WindSpeed, "[^0-9,.-]", ""))
                Dim sz As Double = Convert.ToDouble(WiSp.Replace(".", ","))
                If String.IsNullOrEmpty(sName) Then
                    oCache.addRealDataKonfig(oCache.WindSpName, oCache.WindSpName, 0, 1, clsDataKonfig.DataKonfigTyp._Numeric, "mps", 0)
                    oCache.xNetDB.schreibeDataWert2DB(oCache.WindSpName, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, sz)
                Else
                    oCache.addRealDataKonfig(oCache.WindSpName & "_" & sName, oCache.WindSpName & "_" & sName, 0, 1, clsDataKonfig.DataKonfigTyp._Numeric, "mps", 0)
                    oCache.xNetDB.schreibeDataWert2DB(oCache.WindSpName & "_" & sName, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, sz)
                End If
                oCache.addRealDataKonfig(oCache.WindSpName & Daystamp, oCache.WindSpName & Daystamp, 0, 0, clsDataKonfig.DataKonfigTyp._Numeric, "mps", 0)
                oCache.xNetDB.schreibeDataWert2DB(oCache.WindSpName & Daystamp, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, sz)

                Dim LuDr As String = Convert.ToString(System.Text.RegularExpressions.Regex.Replace(de.Pressure, "[^0-9,.-]", ""))
                Dim ldr As Double = Convert.ToDouble(LuDr.Replace(".", ","))
                If String.IsNullOrEmpty(sName) Then
                    oCache.addRealDataKonfig(oCache.PressName, oCache.PressName, 0, 1, clsDataKonfig.DataKonfigTyp._Numeric, "hPa", 0)
                    oCache.xNetDB.schreibeDataWert2DB(oCache.PressName, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, ldr)
                Else
                    oCache.addRealDataKonfig(oCache.PressName & "_" & sName, oCache.PressName & "_" & sName, 0, 1, clsDataKonfig.DataKonfigTyp._Numeric, "hPa", 0)
                    oCache.xNetDB.schreibeDataWert2DB(oCache.PressName & "_" & sName, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, ldr)

                End If
                oCache.addRealDataKonfig(oCache.PressName & Daystamp, oCache.PressName & Daystamp, 0, 0, clsDataKonfig.DataKonfigTyp._Numeric, "hPa", 0)
                oCache.xNetDB.schreibeDataWert2DB(oCache.PressName & Daystamp, clsDataKonfig.DataKonfigTyp._Numeric, de.RealDate, 0, 0, ldr)

            Next
            End SyncLock
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
#End Region ' Worker

#Region "stack"

    ''' <summary>
    ''' Runs after StackBW_DoWork returns, including when it caught an error, and re-enables
    ''' doWorkStackTimer.
    ''' </summary>
    Private Sub StackBW_Completed(sender As Object, e As RunWorkerCompletedEventArgs)
        Try
            _MaybeBusy = False
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The argument is zwList, passed by reference. Each item is handled in turn by DoWetter, which
    ''' catches its own errors, so a failing location does not stop the rest.
    ''' </summary>
    Private Sub StackBW_DoWork(sender As Object, e As DoWorkEventArgs)
        Try
            Dim datenliste As ObservableCollection(Of WetterStackStruct) = e.Argument
            For Each itm As WetterStackStruct In datenliste
                DoWetter(itm.Name, itm.longitude, itm.latitude)
            Next
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Fired by the five-minute stack timer. It takes at most one queued location per tick, so
    ''' three queued locations need three ticks, that is up to 15 minutes.
    ''' </summary>
    Private Sub doWorkStackTimer(sender As Object, e As EventArgs)
        Try
            ' Both checks are needed: _MaybeBusy covers the gap between setting it and the worker
            ' reporting IsBusy, and IsBusy covers a worker that is still running.
            If _MaybeBusy = True Then Exit Sub
            If _StackWorker.IsBusy = True Then Exit Sub

            _MaybeBusy = True
            zwList.Clear()
            Dim stackItem As New WetterStackStruct
            ' TryTake returns at once when the queue is empty, so the timer thread never blocks on
            ' WetterStack.
            If WetterStack.TryTake(stackItem) Then zwList.Add(stackItem)
            If zwList.Count > 0 Then
                _StackWorker.RunWorkerAsync(zwList)

            Else
                ' Nothing was queued, so the flag is released here because no completion event
                ' will follow.
                _MaybeBusy = False
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

#End Region

#Region "log"
    ''' <summary>
    ''' Builds the full set of day/hour series names that CopiedLoad pre-registers.
    ''' </summary>
    Private Shared Function CreateWeatherDKs() As List(Of DatakonfigAndUnit)
        Dim result As New List(Of DatakonfigAndUnit)

        For Each dt In _DataTypesAndUnits
            Dim DatatypeName = dt.DataType
            Dim Unit = dt.Unit

            For Each daytype In _RelativeDays
                ' Only every third hour is generated, so a Daystamp hour such as 14 has no
                ' pre-created name.
                For i As Integer = 0 To 23 Step 3
                    Dim newKonfigName As String = $"xTempCont_{DatatypeName}_{daytype}_{i}"
                    Dim dkx As New DatakonfigAndUnit(newKonfigName, Unit)
                    result.Add(dkx)
                Next
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Routes module messages to the host log and pushes them on.
    ''' </summary>
    Private Sub LogInfo(info As String)
        modLogWrapperHost.LogInfoAndPush(info)
    End Sub
    ''' <summary>
    ''' Routes caught exceptions to the host log and pushes them on.
    ''' </summary>
    Private Sub LogError(ex As Exception)
        modLogWrapperHost.LogErrorAndPush(ex)
    End Sub
#End Region ' log
End Class
