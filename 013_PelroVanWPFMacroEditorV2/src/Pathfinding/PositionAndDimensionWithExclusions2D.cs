/*
 * Record pairing a rectangle with optional sub-rectangles to exclude, which may be null. The
 * debugger shows it by position and dimension.
 */
using System.Diagnostics;
namespace PelroVan.WPF.MacroEditorV2.Pathfinding;
[DebuggerDisplay(@"(Pos: {Space.Position.X}/{Space.Position.Y}, Dim: {Space.Dimension.X}/{Space.Dimension.Y})")]
public record PositionAndDimensionWithExclusions2D(PositionAndDimension2D Space, List<PositionAndDimension2D>? Exclusions = null);
