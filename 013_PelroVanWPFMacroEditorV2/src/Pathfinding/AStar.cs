/*
 * Grid-based A* search whose neighbour offsets and distance estimate come from subclasses. Search
 * checks that source and destination lie inside the grid, hold the value 1 and differ. It then
 * resets every cell record, seeds the open set with the source, and keeps taking the
 * lowest-estimation cell. Each taken cell is closed and its neighbours are scored, until the
 * destination appears as a neighbour or the open set runs out. The path is rebuilt by following
 * the predecessors stored in _CellDetails back from the destination. X indexes grid rows
 * (dimension 0) and Y indexes columns (dimension 1).
 */
#nullable enable

using System.Collections.Generic;
using System.Linq;

using SiMon_Common.Extensions;
using SiMon_Common.ReturnValues;

namespace PelroVan.WPF.MacroEditorV2.Pathfinding;

public abstract class AStar : IPathFindingAlgorithm
{
    /// <summary>
    /// Cells waiting to be expanded, with Min giving the lowest estimation. The same cell can sit
    /// here more than once under different estimations, because a cheaper rescoring adds a new
    /// entry and leaves the older one in place.
    /// </summary>
    private readonly SortedSet<OpenListItem> _OpenList;
    private readonly int _Columns;
    private readonly int _Rows;
    /// <summary>
    /// A cell is passable only when its value is exactly 1.
    /// </summary>
    private readonly int[,] _Grid;
    private readonly Coordinate2D _SourceNode;
    private readonly Coordinate2D _DestinationNode;
    /// <summary>
    /// Cost and predecessor record for each cell, indexed [X, Y], rebuilt by InitialiseCells at the
    /// start of Search.
    /// </summary>
    private readonly Cell[,] _CellDetails;
    /// <summary>
    /// True once a cell has been taken from the open set; closed cells are skipped as successors.
    /// </summary>
    private readonly bool[,] _ClosedList;

    protected AStar(PathFindingParameter parameter)
    {
        _Grid = parameter.Grid.Data;
        _SourceNode = parameter.SourceNode;
        _DestinationNode = parameter.DestinationNode;
        _Rows = _Grid.GetLength(0);
        _Columns = _Grid.GetLength(1);
        _CellDetails = new Cell[_Rows, _Columns];
        _ClosedList = new bool[_Rows, _Columns];
        _OpenList = new SortedSet<OpenListItem>(CreateOpenListItemComparer());
    }

    public SearchResult Search()
    {
        var source = _SourceNode;
        var destination = _DestinationNode;

        // The range check runs first because IsUnblocked indexes the grid directly and would throw
        // for an out-of-range coordinate.
        if (!IsInValidRange(source) || !IsInValidRange(destination))
            return new ErrorData("Source or destination is invalid").AsError();

        if (!IsUnblocked(source) || !IsUnblocked(destination))
            return new ErrorData("Source or the destination is blocked").AsError();

        if (source.IsEqualTo(destination))
            return new ErrorData("Source is destination").AsError();

        // Must run before InitialiseStartingNode, which overwrites the source cell's unvisited
        // values.
        InitialiseCells();
        InitialiseStartingNode();

        var foundDestination = SearchDestination();

        if (foundDestination)
        {
            var path = GetResultingPath();
            return path.AsSuccess();
        }
        else
            return new ErrorData("Did not find any path").AsError();
    }

    /// <summary>
    /// Each offset is added to a cell to get a candidate neighbour, which may fall outside the
    /// grid.
    /// </summary>
    protected abstract List<Offset2D> GetNeighbourCellOffsets();
    /// <summary>
    /// Estimate of the remaining cost from a cell to the destination, added to the steps already
    /// taken.
    /// </summary>
    protected abstract double CalculateMovementCostValue(Coordinate2D source, Coordinate2D destination);

    private bool SearchDestination()
    {
        var openList = _OpenList;
        var closedList = _ClosedList;
        var foundDestination = false;

        while (openList.Count > 0)
        {
            var openListItem = openList.Min;
            openList.Remove(openListItem);

            var current = openListItem.Coordinate;
            // A cell reached again through an older, costlier entry is closed again and its
            // neighbours are rescored.
            closedList.SetClosed(current);

            var foundDestinationInNeighbours = CheckNeighboursForDestination(current);

            if (foundDestinationInNeighbours)
            {
                return true;
            }
        }

        return foundDestination;
    }

    private bool CheckNeighboursForDestination(Coordinate2D current)
    {
        var neighbours = GetNeighbours(current);

        foreach (var neighbour in neighbours)
        {
            //  Only process this cell if this is a valid one
            if (!IsInValidRange(neighbour))
                continue;

            // The destination is accepted as soon as it is generated, before the closed and
            // blocked tests; Search has already checked that it is unblocked.
            if (IsDestination(neighbour))
                return FoundDestination(current);

            if (CanIgnoreAsSuccessor(neighbour))
                continue;

            CalculateMovementCosts(current, neighbour);
        }

        return false;
    }

    private bool FoundDestination(Coordinate2D predecessor)
    {
        _CellDetails.SetPredecessorAndCost(_DestinationNode, predecessor);
        return true;
    }

    private bool CanIgnoreAsSuccessor(Coordinate2D coordinate)
    {
        if (IsClosed(coordinate)) return true;
        if (!IsUnblocked(coordinate)) return true;
        return false;
    }

    private void CalculateMovementCosts(Coordinate2D predecessor, Coordinate2D successor)
    {
        var destination = _DestinationNode;
        var cellDetails = _CellDetails;

        var predecessorCell = cellDetails.Get(predecessor);
        var successorCell = cellDetails.Get(successor);

        // Every step costs 1 whatever the offset. Example: predecessor cost 2, successor (3,4),
        // destination (5,7) with a Manhattan estimate of 5 gives movementCost 3 and estimation 8.
        var movementCost = predecessorCell.MovementCost + 1;
        var estimatedMovementCost = CalculateMovementCostValue(successor, destination);
        var estimation = movementCost + estimatedMovementCost;

        var currentEstimation = successorCell.TotalMovementCost;

        // MaxValue marks a cell never scored; otherwise only a strictly smaller estimation
        // replaces the stored one, so an estimation of 8 beats a stored 9.
        if (currentEstimation.IsMaxValue() || currentEstimation > estimation)
        {
            _OpenList.Add(estimation, successor);
            successorCell.SetPredecessorAndCost(predecessor, movementCost, estimatedMovementCost);
        }
    }

    private bool IsInValidRange(Coordinate2D coordinate)
    {
        var (row, col) = coordinate;
        return row >= 0 && row < _Rows && col >= 0 && col < _Columns;
    }

    private bool IsUnblocked(Coordinate2D coordinate) => IsUnblocked(coordinate.X, coordinate.Y);
    private bool IsUnblocked(int row, int col) => _Grid[row, col] == 1;

    private bool IsClosed(Coordinate2D coordinate) => IsClosed(coordinate.X, coordinate.Y);
    private bool IsClosed(int x, int y) => _ClosedList[x, y];

    private List<Coordinate2D> GetResultingPath()
    {
        var coordinate = _DestinationNode;
        var path = new List<Coordinate2D>();

        // Walks back until it reaches a cell that is its own predecessor, which only
        // InitialiseStartingNode sets up. Example: (0,2)←(0,1)←(0,0) collects [(0,1),(0,2)].
        while (HasPredecessor(coordinate, out var predecessor))
        {
            path.Insert(0, coordinate);
            coordinate = predecessor;
        }

        // The loop stops before inserting the self-linked source, so it is prepended here, giving
        // [(0,0),(0,1),(0,2)].
        path.Insert(0, _SourceNode);

        return path;
    }

    private List<Coordinate2D> GetNeighbours(Coordinate2D coordinate)
    {
        return GetNeighbourCellOffsets()
            .Select(offset => coordinate.AddOffset(offset))
            .ToList();
    }

    private bool IsDestination(Coordinate2D coordinate)
    {
        return coordinate.IsEqualTo(_DestinationNode);
    }

    private void InitialiseCells()
    {
        var cellDetails = _CellDetails;

        for (var row = 0; row < _Rows; row++)
        {
            for (var col = 0; col < _Columns; col++)
            {
                cellDetails.Initialise(row, col);
                // A predecessor of (-1,-1) and MaxValue costs mark a cell as unvisited for
                // CalculateMovementCosts.
                cellDetails.SetPredecessorAndCost(row, col, -1, -1, double.MaxValue, double.MaxValue);
            }
        }
    }

    private void InitialiseStartingNode()
    {
        var cellDetails = _CellDetails;
        var (i, j) = _SourceNode;

        // Pointing the source at itself ends the walk in GetResultingPath, and both of its costs
        // become 0.
        cellDetails.SetPredecessorAndCost(i, j, i, j);
        _OpenList.Add(new OpenListItem(0, new Coordinate2D(i, j)));
    }

    private bool HasPredecessor(Coordinate2D coordinate, out Coordinate2D predecessor)
    {
        var cell = _CellDetails.Get(coordinate);
        predecessor = cell.Predecessor;
        return !predecessor.IsEqualTo(coordinate);
    }

    private static Comparer<OpenListItem> CreateOpenListItemComparer() => Comparer<OpenListItem>.Create((a, b) =>
    {
        // SortedSet treats a comparison of 0 as a duplicate. Without the X and Y tie-breakers, a
        // different cell with an equal estimation would be silently dropped.
        var result = a.Estimation.CompareTo(b.Estimation);
        if (result != 0) return result;
        result = a.Coordinate.X.CompareTo(b.Coordinate.X);
        return result != 0 ? result : a.Coordinate.Y.CompareTo(b.Coordinate.Y);
    });
}
