namespace SiMon_Common.Packages.CacheUpdate;

/// <summary>
/// Marker value: the incoming item may replace the cached one.
/// </summary>
public record struct Updatable;
