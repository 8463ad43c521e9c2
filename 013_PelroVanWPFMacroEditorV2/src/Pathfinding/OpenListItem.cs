/*
 * Record pairing a grid coordinate with a numeric estimation value.
 */
namespace PelroVan.WPF.MacroEditorV2.Pathfinding;
public record OpenListItem(double Estimation, Coordinate2D Coordinate);
