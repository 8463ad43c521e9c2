namespace SiMon_Common.Models;

/// <summary>
/// A colour picked in a colour dialog.
/// </summary>
public record DialogColor(byte A, byte R, byte G, byte B);
