/*
 * Search scopes; Unset (0) means no scope is chosen yet.
 */
namespace PelroVan.WPF.MacroEditorV2.Enums
{
    public enum SearchType : int
    {
        Unset = 0,
        Everywhere,
        Macros,
        DKs,
        Annotations
    }
}
