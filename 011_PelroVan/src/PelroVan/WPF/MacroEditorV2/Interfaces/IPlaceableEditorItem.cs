/*
 * An editor item that has a position on the workspace, given as coordinates.
 */
using SiMon_Common.Models;

namespace PelroVan.WPF.MacroEditorV2.Interfaces
{
    public interface IPlaceableEditorItem
    {
        Point2D Coordinates { get; }
    }
}
