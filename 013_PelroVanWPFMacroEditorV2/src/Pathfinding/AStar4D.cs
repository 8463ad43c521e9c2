/*
 * Four-direction A*: neighbours are one row or one column away, and the remaining cost is
 * estimated with ManhattanDistance from the cell to the destination.
 */
#nullable enable

using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace PelroVan.WPF.MacroEditorV2.Pathfinding;

public class AStar4D : AStar
{
    /// <summary>
    /// Built once and shared by every instance.
    /// </summary>
    private static readonly List<Offset2D> _NeighbourOffsets = GenerateNeighbourOffsets();

    public AStar4D(PathFindingParameter parameter) : base(parameter)
    {
    }

    protected override double CalculateMovementCostValue(Coordinate2D source, Coordinate2D destination)
    {
        return source.ManhattanDistance(destination);
    }

    protected override List<Offset2D> GetNeighbourCellOffsets()
    {
        return _NeighbourOffsets;
    }

    private static List<Offset2D> GenerateNeighbourOffsets()
    {
        const int count = 4;
        var offsets = new List<Offset2D>(count);
        // SetCount gives the list four default entries, which the span then overwrites in place
        // without reallocating.
        CollectionsMarshal.SetCount(offsets, count);
        var span = CollectionsMarshal.AsSpan(offsets);

        span[0] = new Offset2D(-1, 0);  //  Bottom
        span[1] = new Offset2D(0, -1);  //  Left
        span[2] = new Offset2D(0, 1);   //  Right
        span[3] = new Offset2D(1, 0);   //  Top

        return offsets;
    }
}
