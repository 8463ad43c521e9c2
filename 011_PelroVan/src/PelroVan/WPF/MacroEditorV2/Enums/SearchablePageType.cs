/*
 * Item categories on a page that a search can cover, numbered from 0.
 */
namespace PelroVan.WPF.MacroEditorV2.Enums
{
    public enum SearchablePageType
    {
        Macros = 0,
        Datakonfigs,
        Annotations
    }
}
