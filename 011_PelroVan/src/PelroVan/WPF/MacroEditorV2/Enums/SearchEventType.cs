/*
 * Search event kind: run a search (0) or reset it (1).
 */
namespace PelroVan.WPF.MacroEditorV2.Enums
{
    public enum SearchEventType : int
    {
        Search = 0,
        Reset
    }
}
