/*
 * View model for one time-series diagram. InitializeFromData copies title, sync flags and data
 * configurations; Regenerating, when told to fetch, requests each configuration's values for the
 * TimeSpanPicker range keyed by sName, then redraws from that cache, so a redraw without fetching
 * reuses the last values. Plot mouse moves become axis coordinates raised as CustomMouseMove,
 * which handlers can pass to MoveMarker of this or other diagrams.
 */
using System.Collections.ObjectModel;
using System.Windows.Input;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using ScottPlot;
using ScottPlot.Plottables;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_ValueViewer.Library.Events;
using SiMon_ValueViewer.Library.Models;
using SiMon_ValueViewer.Library.Services;
using SiMon_ValueViewer.Library.ViewModels;
using SiMon_ValueViewer.Library.ViewModels.Base;

namespace SiMon_ValueViewer.Controls.WPF.ViewModels;

/// <summary>
/// One value-history diagram: a line per data point over the time range of <see cref="TimeSpanPicker"/>,
/// a vertical marker that follows the mouse (also across synced diagrams) and axis syncing flags.
/// </summary>
public class ScottPlotControlViewModel : ScottPlotViewModelBase
{
    private readonly IMessenger _Messenger;
    /// <summary>
    /// Values per configuration name; filled only when Regenerating fetches, read on every redraw.
    /// </summary>
    private readonly Dictionary<string, List<clsValueDate>> _Data = new();
    /// <summary>
    /// Null until the first Regenerating; recreated on each redraw because plot.Clear removes the
    /// old one.
    /// </summary>
    private VerticalLine _Marker;
    private string _Title = "";
    private bool _IsSynchedX, _IsSynchedY;
    private ScottPlot.Color _LegendBackground = ScottPlot.Colors.White;
    private ScottPlot.Color _LegendForeground = ScottPlot.Colors.Black;

    public event EventHandler<MouseMoveEventArgs> CustomMouseMove;
    public event EventHandler AddDkPressed;

    public ScottPlotControlViewModel(clsCacheBase cache, IWebsocketSender sender, IMessenger messenger, LanguageProvider languageProvider,
                                     IDispatcherService dispatcherService, ILogger logger, DiagramData data) : base(cache, sender)
    {
        _Messenger = messenger;
        LanguageProvider = languageProvider;
        // Only raises AddDkPressed; adding a configuration is left to its handlers.
        AddDkCommand = new RelayCommand(() => AddDkPressed?.Invoke(this, EventArgs.Empty));
        PlotControl.MouseMove += (s, e) =>
        {
            // Position relative to the plot control, converted from pixels to axis coordinates, so
            // listeners get time and value rather than screen points.
            var position = e.GetPosition(PlotControl);
            var cords = PlotControl.Plot.GetCoordinates(new Pixel((float)position.X, (float)position.Y));
            CustomMouseMove?.Invoke(this, new MouseMoveEventArgs(cords));
        };
    }

    public LanguageProvider LanguageProvider { get; }

    public ICommand AddDkCommand { get; }

    public ObservableCollection<clsDataKonfig> DataKonfigs { get; } = new();

    public TimeSpanPicker TimeSpanPicker { get; } = new();

    public string Title { get => _Title; set => SetProperty(ref _Title, value); }
    public bool IsSynchedX { get => _IsSynchedX; set => SetProperty(ref _IsSynchedX, value); }
    public bool IsSynchedY { get => _IsSynchedY; set => SetProperty(ref _IsSynchedY, value); }
    public ScottPlot.Color LegendBackground { get => _LegendBackground; set => SetProperty(ref _LegendBackground, value); }
    public ScottPlot.Color LegendForeground { get => _LegendForeground; set => SetProperty(ref _LegendForeground, value); }

    public void InitializeFromData(DiagramData data)
    {
        Title = data.Title;
        IsSynchedX = data.IsSynchedX;
        IsSynchedY = data.IsSynchedY;
        DataKonfigs.Clear();
        // Fills the existing collection so bindings to DataKonfigs stay attached.
        foreach (var dk in data.DataKonfigs) DataKonfigs.Add(dk);
    }

    /// <summary>Puts the vertical marker at the x position of <paramref name="cords"/>.</summary>
    public void MoveMarker(Coordinates cords)
    {
        // Before the first redraw there is no marker and the call does nothing.
        if (_Marker == null) return;
        _Marker.X = cords.X;
        PlotControl.Refresh();
    }

    public override async Task Regenerating(bool fetchData)
    {
        IsBusy = true;
        try
        {
            if (fetchData)
            {
                _Data.Clear();
                // Requests run one after another; a repeated sName overwrites the earlier result.
                foreach (var dk in DataKonfigs)
                    _Data[dk.sName] = await RequestDataAsync(dk.sName, TimeSpanPicker.From, TimeSpanPicker.To, CancellationToken.None);
            }

            var plot = PlotControl.Plot;
            plot.Clear();
            plot.Title(Title);
            foreach (var dk in DataKonfigs)
            {
                // Configurations without values are skipped and get no line or legend entry.
                if (!_Data.TryGetValue(dk.sName, out var values) || values.Count == 0) continue;
                // Sorted by date so the line joins points in time order; x values are OLE
                // automation dates, the numeric form the DateTime ticks read.
                var ordered = values.OrderBy(v => v.Datum).ToList();
                var scatter = plot.Add.Scatter(ordered.Select(v => v.Datum.ToOADate()).ToArray(), ordered.Select(v => v.WertNumeric).ToArray());
                // Legend shows bez, or sName when bez is empty.
                scatter.LegendText = string.IsNullOrEmpty(dk.bez) ? dk.sName : dk.bez;
            }
            plot.Axes.DateTimeTicksBottom();
            plot.Legend.BackgroundColor = LegendBackground;
            plot.Legend.FontColor = LegendForeground;
            plot.ShowLegend();
            // The new marker starts at the beginning of the selected range.
            _Marker = plot.Add.VerticalLine(TimeSpanPicker.From.ToOADate());
            RefreshPlot(true);
        }
        finally
        {
            // In finally so the busy state resets even if a request or the redraw throws.
            IsBusy = false;
        }
    }
}
