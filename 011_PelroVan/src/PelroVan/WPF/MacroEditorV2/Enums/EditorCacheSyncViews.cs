/*
 * Names three views by location count (one, several or none), each with Description display text.
 */
using System.ComponentModel;

namespace PelroVan.WPF.MacroEditorV2.Enums
{
    public enum EditorCacheSyncViews : int
    {
        [Description("One location")]
        OneLocation = 0,
        [Description("Multiple locations")]
        MultipleLocations = 1,
        [Description("No location")]
        NoLocation = 2,
    }
}
