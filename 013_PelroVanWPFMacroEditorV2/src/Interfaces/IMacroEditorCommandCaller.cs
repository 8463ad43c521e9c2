/*
 * Contract for a caller that is handed an updated editor item cache.
 */
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.Interfaces
{
    public interface IMacroEditorCommandCaller
    {
        void EditorItemCacheUpdated(EditorItemCache itemCache);
    }
}
