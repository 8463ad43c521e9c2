using System.Collections.ObjectModel;
using SiMon_Classes;
using SiMon_ValueViewer.Library.Models.Enums;

namespace SiMon_ValueViewer.Library.Models;

/// <summary>
/// Saved description of one value-viewer element: a diagram (its data points and sync flags), a
/// meter analysis (meters, time range, aggregation) or a dashboard (its <see cref="Elements"/>).
/// Stored as JSON in a data point (see FileHandler).
/// </summary>
public class DiagramData
{
    public string Title { get; set; } = "";

    public ObservableCollection<clsDataKonfig> DataKonfigs { get; set; } = new();

    public bool IsSynchedX { get; set; }

    public bool IsSynchedY { get; set; }

    public List<MeterBasis> MeterElements { get; set; } = new();

    public double Height { get; set; } = 400;

    public bool AllTimeIsSelected { get; set; }

    public bool YearsIsSelected { get; set; }

    public bool MonthsIsSelected { get; set; }

    public bool DaysIsSelected { get; set; }

    public AggregationLevel SelectedAggregationLevel { get; set; } = AggregationLevel.Days;

    /// <summary>Elements of a dashboard, in display order.</summary>
    public List<DiagramData> Elements { get; set; } = new();
}

/// <summary>A meter (counter data point) with the name shown for it.</summary>
public class MeterBasis
{
    public clsDataKonfig DataKonfig { get; set; }

    public string Name { get; set; } = "";

    public override string ToString() => Name;
}
