namespace SiMon_ValueViewer.Library.Models.Enums;

/// <summary>Width of one bar of a meter analysis.</summary>
public enum AggregationLevel
{
    Minutes,
    Days,
    Months,
    Years,
    Decades
}

/// <summary>Range of time a meter analysis looks at.</summary>
public enum TimeLevel
{
    AllTimes,
    Days,
    Months,
    Years
}
