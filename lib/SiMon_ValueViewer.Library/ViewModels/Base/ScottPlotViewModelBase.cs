using CommunityToolkit.Mvvm.ComponentModel;
using ScottPlot;
using ScottPlot.WPF;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;

namespace SiMon_ValueViewer.Library.ViewModels.Base;

/// <summary>
/// Base of the value-viewer view models that draw into one ScottPlot control: the control, the
/// data source (cache + websocket sender) and the shared plot styles.
/// </summary>
public abstract class ScottPlotViewModelBase : ObservableObject
{
    private bool _IsBusy;

    protected ScottPlotViewModelBase(clsCacheBase cache, IWebsocketSender sender)
    {
        Cache = cache;
        Sender = sender;
    }

    protected clsCacheBase Cache { get; }

    protected IWebsocketSender Sender { get; }

    public WpfPlot PlotControl { get; } = new();

    public bool IsBusy { get => _IsBusy; protected set => SetProperty(ref _IsBusy, value); }

    /// <summary>Builds the plot again from the data; with <paramref name="fetchData"/> the data is first requested from the host.</summary>
    public abstract Task Regenerating(bool fetchData);

    /// <summary>Redraws; with <paramref name="autoScale"/> the axes first fit the data.</summary>
    public void RefreshPlot(bool autoScale)
    {
        if (autoScale) PlotControl.Plot.Axes.AutoScale();
        PlotControl.Refresh();
    }

    /// <summary>Requests the values of one data point between two times (empty on no answer).</summary>
    protected Task<List<clsValueDate>> RequestDataAsync(string sName, DateTime from, DateTime to, CancellationToken token) =>
        Task.Run(() => Sender?.RequestDiagramDataAndWaitForResult(sName, from, to, token) ?? new List<clsValueDate>(), token);

    /// <summary>Colours of a diagram (hex strings) and, when given, of its legend.</summary>
    public static void SetPlotControlStyle(WpfPlot plotControl, string figureBackground, string dataBackground, string axesColor,
                                           bool showGrid, ScottPlot.Color? legendBackground, ScottPlot.Color? legendForeground)
    {
        var plot = plotControl.Plot;
        plot.FigureBackground.Color = ScottPlot.Color.FromHex(figureBackground);
        plot.DataBackground.Color = ScottPlot.Color.FromHex(dataBackground);
        plot.Axes.Color(ScottPlot.Color.FromHex(axesColor));
        if (showGrid) plot.ShowGrid(); else plot.HideGrid();
        if (legendBackground.HasValue) plot.Legend.BackgroundColor = legendBackground.Value;
        if (legendForeground.HasValue) plot.Legend.FontColor = legendForeground.Value;
    }

    /// <summary>Style of the meter analysis bar chart (dark, no grid lines across the bars).</summary>
    public static void SetMeterAnalasysPlotStyle(WpfPlot plotControl)
    {
        SetPlotControlStyle(plotControl, "#131519", "#262626", "#95b8bf", false, null, null);
        plotControl.Plot.Axes.Margins(bottom: 0);
    }
}
