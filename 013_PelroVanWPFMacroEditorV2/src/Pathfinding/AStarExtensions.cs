/*
 * Helpers over the open set, the closed-flag grid and the Cell grid that AStar uses, each indexing
 * its 2D array as [X, Y]. Every SetPredecessorAndCost overload ends in the Cell overload, which
 * overwrites both costs and the predecessor's coordinates.
 */
#nullable enable

using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Pathfinding;

public static class AStarExtensions
{
    public static void Add(this SortedSet<OpenListItem> items, double estimation, Coordinate2D coordinate)
    {
        // SortedSet.Add ignores an item that compares equal, meaning the same estimation and
        // coordinate, so such a repeat leaves the set unchanged.
        items.Add(new(estimation, coordinate));
    }

    public static void SetClosed(this bool[,] closedItems, OpenListItem openListItem)
    {
        SetClosed(closedItems, openListItem.Coordinate);
    }

    public static void SetClosed(this bool[,] closedItems, Coordinate2D coordinate)
    {
        closedItems[coordinate.X, coordinate.Y] = true;
    }

    public static Cell Get(this Cell[,] cellDetails, Coordinate2D coordinate)
    {
        return cellDetails[coordinate.X, coordinate.Y];
    }

    public static void Initialise(this Cell[,] cellDetails, int x, int y)
    {
        cellDetails[x, y] = new Cell();
    }

    /// <summary>
    /// Both costs default to 0, so passing only a predecessor, as FoundDestination does, zeros the
    /// cell's costs.
    /// </summary>
    public static void SetPredecessorAndCost(this Cell[,] cellDetails, Coordinate2D current, Coordinate2D predecessor, double movementCost = default, double estimatedMovementCost = default)
    {
        SetPredecessorAndCost(Get(cellDetails, current), predecessor, movementCost, estimatedMovementCost);
    }

    public static void SetPredecessorAndCost(this Cell[,] cellDetails, int x, int y, int parentX, int parentY, double movementCost = default, double estimatedMovementCost = default)
    {
        SetPredecessorAndCost(cellDetails[x, y], parentX, parentY, movementCost, estimatedMovementCost);
    }

    public static void SetPredecessorAndCost(this Cell cell, Coordinate2D predecessor, double movementCost = default, double estimatedMovementCost = default)
    {
        SetPredecessorAndCost(cell, predecessor.X, predecessor.Y, movementCost, estimatedMovementCost);
    }

    public static void SetPredecessorAndCost(this Cell cell, int parentX, int parentY, double movementCost = default, double estimatedMovementCost = default)
    {
        cell.MovementCost = movementCost;
        cell.EstimatedMovementCost = estimatedMovementCost;
        // Predecessor is get-only, so its coordinates are changed on the existing object rather
        // than replaced.
        cell.Predecessor.X = parentX;
        cell.Predecessor.Y = parentY;
    }

    public static void SetMovementCost(this Cell[,] cellDetails, Coordinate2D current, double cost)
    {
        SetMovementCost(Get(cellDetails, current), cost);
    }

    public static void SetMovementCost(this Cell cell, double cost)
    {
        cell.MovementCost = cost;
    }

    public static double AlmostDoubleMaxValue => double.MaxValue;

    /// <summary>
    /// AlmostDoubleMaxValue equals double.MaxValue, so this is true only for exactly
    /// double.MaxValue; positive infinity and NaN give false. That value is the unvisited marker
    /// written by AStar.InitialiseCells.
    /// </summary>
    public static bool IsMaxValue(this double value)
    {
        return AlmostDoubleMaxValue <= value && value <= double.MaxValue;
    }
}
