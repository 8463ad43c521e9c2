/*
 * Builds a grouped bar chart of meter consumption. Meters come from a saved DiagramData
 * (InitializeFromData) or one by one (TryAddMeterAndReturn). Each AddMeterToAnalasys call turns a
 * year, month and day plus the aggregation level into a period, fetches the meter's readings for
 * it and stores one bar per sub-period in _Analyses. Regenerating then draws every stored analysis
 * as one series side by side.
 */
using System.Collections.ObjectModel;
using CommunityToolkit.Mvvm.Messaging;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using SiMon_ValueViewer.Library.Models;
using SiMon_ValueViewer.Library.Models.Enums;
using SiMon_ValueViewer.Library.Services;
using SiMon_ValueViewer.Library.ViewModels.Base;

namespace SiMon_ValueViewer.Library.ViewModels;

/// <summary>
/// Meter analysis: the consumption of counter data points (last minus first value) in the
/// sub-periods of chosen periods, as grouped bars: a day by hours, a month by days, a year by
/// months, a decade by years (<see cref="SelectedAggregationLevel"/>).
/// </summary>
public class MeterAnalasysControlViewModel : ScottPlotViewModelBase
{
    private readonly IMessenger _Messenger;
    /// <summary>
    /// One entry per AddMeterToAnalasys call, in call order: the meter, its legend text and its
    /// bars in time order; Regenerating draws entry s as series s.
    /// </summary>
    private readonly List<(MeterBasis Meter, string Label, List<(string Tick, double Value)> Bars)> _Analyses = new();
    private AggregationLevel _SelectedAggregationLevel = AggregationLevel.Days;
    private bool _ShowLeftPanel = true;
    private bool _AllTimeIsSelected, _YearsIsSelected, _MonthsIsSelected, _DaysIsSelected;
    private ScottPlot.Color _ScottBackground = ScottPlot.Colors.Black;
    private ScottPlot.Color _ScottForeground = ScottPlot.Colors.White;
    private double _Height = 400;

    public MeterAnalasysControlViewModel(IMessenger messenger, clsCacheBase cache, IWebsocketSender sender, LanguageProvider languageProvider,
                                         IDispatcherService dispatcherService, ILogger logger) : base(cache, sender)
    {
        _Messenger = messenger;
        LanguageProvider = languageProvider;
    }

    public LanguageProvider LanguageProvider { get; }

    public ObservableCollection<MeterBasis> Meters { get; } = new();

    public AggregationLevel SelectedAggregationLevel { get => _SelectedAggregationLevel; set => SetProperty(ref _SelectedAggregationLevel, value); }
    public bool ShowLeftPanel { get => _ShowLeftPanel; set => SetProperty(ref _ShowLeftPanel, value); }
    public bool AllTimeIsSelected { get => _AllTimeIsSelected; set => SetProperty(ref _AllTimeIsSelected, value); }
    public bool YearsIsSelected { get => _YearsIsSelected; set => SetProperty(ref _YearsIsSelected, value); }
    public bool MonthsIsSelected { get => _MonthsIsSelected; set => SetProperty(ref _MonthsIsSelected, value); }
    public bool DaysIsSelected { get => _DaysIsSelected; set => SetProperty(ref _DaysIsSelected, value); }
    public ScottPlot.Color ScottBackground { get => _ScottBackground; set => SetProperty(ref _ScottBackground, value); }
    public ScottPlot.Color ScottForeground { get => _ScottForeground; set => SetProperty(ref _ScottForeground, value); }
    public double Height { get => _Height; set => SetProperty(ref _Height, value); }

    /// <summary>
    /// Adds the saved meters to Meters without clearing it and without the duplicate check of
    /// TryAddMeterAndReturn.
    /// </summary>
    public void InitializeFromData(DiagramData data)
    {
        Height = data.Height;
        AllTimeIsSelected = data.AllTimeIsSelected;
        YearsIsSelected = data.YearsIsSelected;
        MonthsIsSelected = data.MonthsIsSelected;
        DaysIsSelected = data.DaysIsSelected;
        SelectedAggregationLevel = data.SelectedAggregationLevel;
        foreach (var meter in data.MeterElements) Meters.Add(meter);
    }

    /// <summary>Adds the data point as a meter named <paramref name="name"/>; an already added data point is returned as it is.</summary>
    public MeterBasis TryAddMeterAndReturn(clsDataKonfig dataKonfig, string name)
    {
        // Meters match on the data point name (sName), so a data point is listed once whatever
        // name is passed.
        var existing = Meters.FirstOrDefault(m => m.DataKonfig?.sName == dataKonfig.sName);
        if (existing != null) return existing;
        var meter = new MeterBasis { DataKonfig = dataKonfig, Name = name };
        Meters.Add(meter);
        return meter;
    }

    /// <summary>
    /// Adds the consumption of <paramref name="meter"/> in the period given by year (and month,
    /// day: the parts the aggregation level needs). Missing parts make the period the whole year/month.
    /// </summary>
    public async Task AddMeterToAnalasys(MeterBasis meter, int? year, int? month, int? day)
    {
        if (meter?.DataKonfig == null || year == null) return;
        // The period is built before the busy message, so an invalid date such as day 31 of April
        // throws from the DateTime constructor with no busy state set.
        var (from, to, step, format) = GetPeriod(year.Value, month, day);
        _Messenger?.Send(new BusyMessage(true, meter.Name));
        try
        {
            // Sorted by time because each bar is the last reading minus the first reading of its
            // sub-period.
            var values = (await RequestDataAsync(meter.DataKonfig.sName, from, to, CancellationToken.None)).OrderBy(v => v.Datum).ToList();
            var bars = new List<(string, double)>();
            for (var start = from; start < to; start = step(start))
            {
                var end = step(start);
                var inside = values.Where(v => v.Datum >= start && v.Datum < end).ToList();
                // Only readings with start <= Datum < end count; with fewer than two the bar is 0.
                // Example: 100 at 10:05 and 112 at 10:50 give the 10 o'clock bar 12.
                bars.Add((start.ToString(format), inside.Count > 1 ? inside[^1].WertNumeric - inside[0].WertNumeric : 0));
            }
            _Analyses.Add((meter, $"{meter.Name} {from.ToString(format)}", bars));
        }
        finally
        {
            // Cleared in finally, so a failed request does not leave the busy state on; the
            // exception still reaches the caller.
            _Messenger?.Send(new BusyMessage(false, ""));
        }
    }

    /// <summary>
    /// Fallbacks: Days without both month and day acts like Months, and Months without a month,
    /// Years and Minutes get a whole year by months. Example: year 2023 with Decades gives
    /// 2020-01-01 to 2030-01-01 in ten yearly bars.
    /// </summary>
    private (DateTime From, DateTime To, Func<DateTime, DateTime> Step, string Format) GetPeriod(int year, int? month, int? day)
    {
        switch (SelectedAggregationLevel)
        {
            case AggregationLevel.Days when month.HasValue && day.HasValue:
                var d = new DateTime(year, month.Value, day.Value);
                return (d, d.AddDays(1), t => t.AddHours(1), "HH");
            case AggregationLevel.Days:
            case AggregationLevel.Months when month.HasValue:
                var m = new DateTime(year, month ?? 1, 1);
                return (m, m.AddMonths(1), t => t.AddDays(1), "dd");
            case AggregationLevel.Decades:
                var dec = new DateTime(year - year % 10, 1, 1);
                return (dec, dec.AddYears(10), t => t.AddYears(1), "yyyy");
            default:
                var y = new DateTime(year, 1, 1);
                return (y, y.AddYears(1), t => t.AddMonths(1), "MM");
        }
    }

    public override Task Regenerating(bool fetchData)
    {
        var plot = PlotControl.Plot;
        // Clearing first means each call draws _Analyses anew instead of stacking series on the
        // old ones.
        plot.Clear();
        // A sub-period group is one unit wide and each bar 1/(series+1) of it, leaving a gap
        // between groups. Example: two analyses give bars 1/3 wide at i and i + 1/3.
        int series = Math.Max(1, _Analyses.Count);
        for (int s = 0; s < _Analyses.Count; s++)
        {
            var analysis = _Analyses[s];
            var bars = analysis.Bars.Select((b, i) => new ScottPlot.Bar { Position = i + (double)s / (series + 1), Value = b.Value, Size = 1.0 / (series + 1) }).ToList();
            var barPlot = plot.Add.Bars(bars);
            barPlot.LegendText = analysis.Label;
        }
        if (_Analyses.Count > 0)
        {
            // Tick labels come from the first analysis only; the other series line up with them by
            // bar index.
            var ticks = _Analyses[0].Bars.Select((b, i) => new ScottPlot.Tick(i, b.Tick)).ToArray();
            plot.Axes.Bottom.TickGenerator = new ScottPlot.TickGenerators.NumericManual(ticks);
        }
        plot.Axes.Color(ScottForeground);
        plot.FigureBackground.Color = ScottBackground;
        plot.ShowLegend();
        RefreshPlot(true);
        return Task.CompletedTask;
    }
}
