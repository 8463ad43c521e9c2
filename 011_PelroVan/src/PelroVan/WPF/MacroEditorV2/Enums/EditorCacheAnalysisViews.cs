/*
 * Names the five cache analysis views, numbered 0 to 4, each with its display text in a
 * Description attribute.
 */
using System.ComponentModel;

namespace PelroVan.WPF.MacroEditorV2.Enums
{
    public enum EditorCacheAnalysisViews : int
    {
        [Description("Datakonfigs")]
        DKs = 0,
        [Description("Macros")]
        Macros = 1,
        [Description("Trigger macros")]
        TriggerMacros = 2,
        [Description("Cache content")]
        CacheContent = 3,
        [Description("Issues")]
        Issues = 4
    }
}
