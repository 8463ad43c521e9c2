/*
 * Loads an editor item cache, either for the global configuration or for one page; optional flags
 * control reloading and whether the cache reference is set.
 */
using PelroVan.WPF.MacroEditorV2.Models;
using System.Threading.Tasks;

namespace PelroVan.WPF.MacroEditorV2.Interfaces.Services
{
    public interface IEditorItemCacheLoadingService
    {
        Task<EditorItemCache> LoadGlobalContent();
        Task<EditorItemCache> LoadPageContent(EditorPage page, bool reloadIfLoadedAlready = false, bool setCacheReference = true);
    }
}
