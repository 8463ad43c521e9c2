namespace SiMon_Common.ReturnValues;

/// <summary>
/// A search found nothing.
/// </summary>
public record NoResult;

/// <summary>
/// The searched content could not be loaded.
/// </summary>
public record FailedToLoad;
