/*
 * Mutable integer pairs used for grid coordinates, neighbour offsets and sizes. The subclasses add
 * no members and differ only in type. XY.Deconstruct allows forms like var (row, col) =
 * coordinate.
 */
#nullable enable

using System.Diagnostics;

namespace PelroVan.WPF.MacroEditorV2.Pathfinding;

/// <summary>
/// The tripled braces leave a literal {X} and {Y} in the string, which the debugger evaluates to
/// show "(3, 4)".
/// </summary>
[DebuggerDisplay($"({{{nameof(X)}}}, {{{nameof(Y)}}})")]
public class XY
{
    public XY(int x, int y)
    {
        X = x;
        Y = y;
    }
    public int X { get; set; }
    public int Y { get; set; }

    public void Deconstruct(out int x, out int y)
    {
        x = X;
        y = Y;
    }
}

[DebuggerDisplay($"({{{nameof(X)}}}, {{{nameof(Y)}}})")]
public class Coordinate2D : XY
{
    public Coordinate2D(int X, int Y) : base(X, Y)
    {
    }
}

[DebuggerDisplay($"({{{nameof(X)}}}, {{{nameof(Y)}}})")]
public class Offset2D : XY
{
    public Offset2D(int X, int Y) : base(X, Y)
    {
    }
}

public class Dimension2D : XY
{
    public Dimension2D(int width, int height) : base(width, height)
    {
    }
}

/// <summary>
/// Record equality compares these references with default class equality, since XY does not
/// override Equals.
/// </summary>
[DebuggerDisplay($"(Pos: {{{nameof(Position)}.{nameof(Position.X)}}}/{{{nameof(Position)}.{nameof(Position.Y)}}}, Dim: {{{nameof(Dimension)}.{nameof(Dimension.X)}}}/{{{nameof(Dimension)}.{nameof(Dimension.Y)}}})")]
public record PositionAndDimension2D(Coordinate2D Position, Dimension2D Dimension);
