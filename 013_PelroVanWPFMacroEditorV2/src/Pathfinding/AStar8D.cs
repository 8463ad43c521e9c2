#nullable enable

using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace PelroVan.WPF.MacroEditorV2.Pathfinding;

/// <summary>
/// Eight-direction search using Euclidean distance; a diagonal step still costs 1 in the base
/// class, so the estimate is the Euclidean distance divided by the square root of 2.
/// </summary>
public class AStar8D : AStar
{
    private static readonly List<Offset2D> _NeighbourOffsets = GenerateNeighbourOffsets();

    public AStar8D(PathFindingParameter parameter) : base(parameter)
    {
    }

    protected override double CalculateMovementCostValue(Coordinate2D source, Coordinate2D destination)
    {
        return source.EuclideanDistance(destination) / Math.Sqrt(2);
    }

    protected override List<Offset2D> GetNeighbourCellOffsets()
    {
        return _NeighbourOffsets;
    }

    private static List<Offset2D> GenerateNeighbourOffsets()
    {
        const int count = 8;
        var offsets = new List<Offset2D>(count);
        // Sets the count first so the span covers all eight slots.
        CollectionsMarshal.SetCount(offsets, count);
        var span = CollectionsMarshal.AsSpan(offsets);

        span[0] = new Offset2D(-1, 0);  //  Bottom
        span[1] = new Offset2D(0, -1);  //  Left
        span[2] = new Offset2D(0, 1);   //  Right
        span[3] = new Offset2D(1, 0);   //  Top
        span[4] = new Offset2D(-1, 1);  //  Bottom-right
        span[5] = new Offset2D(-1, -1); //  Bottom-left
        span[6] = new Offset2D(1, -1);  //  Top-left
        span[7] = new Offset2D(1, 1);   //  Top-right

        return offsets;
    }
}
