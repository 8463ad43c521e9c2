/*
 * Search record for one grid cell: cost so far, estimated remaining cost and predecessor.
 */
#nullable enable
namespace PelroVan.WPF.MacroEditorV2.Pathfinding;

public class Cell
{
    public double TotalMovementCost
    {
        get
        {
            // Returns MaxValue instead of adding the parts, since adding two MaxValue parts gives
            // infinity.
            if (MovementCost.IsMaxValue()) return double.MaxValue;
            if (EstimatedMovementCost.IsMaxValue()) return double.MaxValue;

            return MovementCost + EstimatedMovementCost;
        }
    }
    public double MovementCost { get; set; }
    public double EstimatedMovementCost { get; set; }
    public Coordinate2D Predecessor { get; } = new Coordinate2D(0, 0);
}
