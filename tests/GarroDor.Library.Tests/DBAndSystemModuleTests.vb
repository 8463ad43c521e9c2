Imports GarroDor.Instance
Imports GarroDor.Library
Imports Microsoft.Extensions.DependencyInjection
Imports SiMon_Classes
Imports Xunit

''' <summary>
''' DBStack, DBCleaner, Lastgang, SystemUsage and SolarInfo in the running host: values are written through
''' the host's cache, settings go into the XNSystem keys the host reads, and the results are read from its database.
''' </summary>
<Collection("Host")>
Public Class DBAndSystemModuleTests
    Private ReadOnly _Fixture As HostFixture

    Public Sub New(fixture As HostFixture)
        _Fixture = fixture
        ' The host stores and parses its values and time stamps in its own culture.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
    End Sub

    Private ReadOnly Property Cache As clsCache
        Get
            Return CType(_Fixture.Host.DataCache, clsCache)
        End Get
    End Property

    ''' <summary>A numeric data point with history, with values written at the given times.</summary>
    Private Function Numeric(name As String, maxHistory As Long, ParamArray values() As (At As Date, Value As Double)) As clsDataKonfig
        Cache.addRealDataKonfig(name, name, 0, 1, clsDataKonfig.DataKonfigTyp._Numeric, "", maxHistory)
        _Fixture.Reload()
        For Each v In values
            Cache.xNetDB.schreibeDataWert2DB(name, 0, v.At, _WertNumeric:=v.Value)
        Next
        Return Cache.NewDKCacheDictionary(name)
    End Function

    <Fact>
    Public Sub DBStackWritesTheBatchedValuesIntoTheHistory()
        Dim t0 = Now.AddMinutes(-10)
        Dim dk = Numeric("dbs_num", 0, (t0, 1), (t0.AddSeconds(1), 2), (t0.AddSeconds(2), 3), (t0.AddSeconds(3), 4))
        HostFixture.WaitFor(Function() Cache.xNetDB.GetHistoryValueCount(dk) = 4, 10000)
        Assert.Equal("4", dk.LastValue)
    End Sub

    <Fact>
    Public Sub DBCleanerKeepsOnlyTheNewestValues()
        Dim t0 = Now.AddHours(-1)
        Dim dk = Numeric("dbc_num", 3, Enumerable.Range(1, 8).Select(Function(i) (t0.AddMinutes(i), CDbl(i))).ToArray())
        HostFixture.WaitFor(Function() Cache.xNetDB.GetHistoryValueCount(dk) = 8, 10000)
        ' The cleaner loads with the host only; switched on in XNSystem it is loaded again, as at start.
        _Fixture.Reload("DBCleaner_istaktiv", "1")
        HostService.Services.GetRequiredService(Of IHostModuleFactory)().Modules_CallLoad(SiMonModuleID.DBCleaner).Wait()
        HostFixture.WaitFor(Function() Cache.xNetDB.GetHistoryValueCount(dk) = 3, 10000)
    End Sub

    <Fact>
    Public Sub LastgangComputesHourSharesFromHistory()
        Dim day = New Date(2026, 12, 7)
        Dim dk = Numeric("lg_num", 0, (day.AddHours(8), 10), (day.AddHours(9), 30), (day.AddDays(1).AddHours(8), 10))
        HostFixture.WaitFor(Function() Cache.xNetDB.GetHistoryValueCount(dk) = 3, 10000)
        Cache.ErzeugeLastgang("lg1", "lg_num", "", clsLastgang.CalculationMode.OneDay24HoursPerWeek, day, day.AddDays(7))
        Cache.BerechneLastgang("lg1")
        Dim shares = Cache.xNetDB.LoadAllLastgaenge().First(Function(x) x.SName = "lg1").Calculations.Split(";"c)
        Assert.Equal(24, shares.Length)
        Assert.Equal(40.0, CDbl(shares(8)))
        Assert.Equal(60.0, CDbl(shares(9)))
        Assert.Equal(0.0, CDbl(shares(10)))
    End Sub

    <Fact>
    Public Sub SystemUsageWritesTheCpuDataPoint()
        Cache.xNetDKCPUUsage.lastvaluenumeric = -1
        Try
            _Fixture.Reload("CPUUsageInterval", "300")
            HostFixture.WaitFor(Function() Cache.xNetDKCPUUsage.lastvaluenumeric <> -1, 10000)
            Assert.InRange(Cache.xNetDKCPUUsage.lastvaluenumeric, 0.0, 100.0)
        Finally
            _Fixture.Reload("CPUUsageInterval", "0")
        End Try
    End Sub

    <Fact>
    Public Sub SolarInfoGivesSunriseAndSunsetOfBerlinAtMidsummer()
        Dim berlin = TimeZoneInfo.FindSystemTimeZoneById("Europe/Berlin")
        ' Berlin (52.52 N, 13.405 E) on 21 June 2024: sunrise 04:43, sunset 21:33 (CEST).
        Dim rise = Cache.Sunrise(New Date(2024, 6, 21), 13.405, 52.52, berlin)
        Dim set1 = Cache.Sunset(New Date(2024, 6, 21), 13.405, 52.52, berlin)
        Assert.InRange((rise.TimeOfDay - New TimeSpan(4, 43, 0)).Duration().TotalMinutes, 0, 2)
        Assert.InRange((set1.TimeOfDay - New TimeSpan(21, 33, 0)).Duration().TotalMinutes, 0, 2)
        Assert.Equal(New Date(2024, 6, 21), rise.Date)
    End Sub
End Class
