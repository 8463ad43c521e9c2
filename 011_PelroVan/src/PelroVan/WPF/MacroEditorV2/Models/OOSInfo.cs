/*
 * Immutable set of four flags, one per side: left, top, right and bottom, fixed when constructed.
 */
namespace PelroVan.WPF.MacroEditorV2.Models
{
    internal readonly struct OOSInfo
    {
        internal bool Left { get; }
        internal bool Top { get; }
        internal bool Right { get; }
        internal bool Bottom { get; }

        internal OOSInfo(bool left, bool top, bool right, bool bottom)
        {
            Left = left;
            Top = top;
            Right = right;
            Bottom = bottom;
        }
    }
}
