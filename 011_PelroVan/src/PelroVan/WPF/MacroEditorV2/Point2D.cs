namespace PelroVan.WPF.MacroEditorV2;

/// <summary>
/// A point on the editor workspace, kept without WPF types so it can be stored as JSON.
/// </summary>
public record struct Point2D(double X, double Y);
