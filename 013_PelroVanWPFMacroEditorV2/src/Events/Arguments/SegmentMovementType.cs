/*
 * Names the three stages of moving a segment: it starts, moves, then finishes.
 */
namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public enum SegmentMovementType
    {
        Started,
        Movement,
        Finished
    }
}
