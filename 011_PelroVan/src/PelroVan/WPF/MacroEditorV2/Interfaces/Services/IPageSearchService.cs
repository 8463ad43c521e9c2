/*
 * Runs page searches with the given PageSearchOptions at several scopes: one page wrapper, the
 * global configuration, one page, one editor item cache, or everything at once. Most methods
 * accept an optional SearchService, which is null by default. SearchAll returns a list of
 * per-configuration results.
 */
using SiMon_Common.Services;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Models.Search;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace PelroVan.WPF.MacroEditorV2.Interfaces.Services
{
    public interface IPageSearchService
    {
        Task<SingleConfigurationSearchResult> Search(EditorPageWrapper pageWrapper,
                                                     PageSearchOptions options,
                                                     SearchService service = null);

        Task<List<EditorConfigurationSearchResult>> SearchAll(PageSearchOptions options);

        Task<SingleConfigurationSearchResult> SearchGlobalConfiguration(PageSearchOptions options,
                                                                        SearchService service = null);

        Task<SingleConfigurationSearchResult> SearchPage(EditorPage page,
                                                         PageSearchOptions options,
                                                         SearchService service = null);

        /// <summary>
        /// SearchCache works on a cache directly and returns the cache-level result type rather
        /// than a single configuration result.
        /// </summary>
        Task<EditorItemCacheSearchResults> SearchCache(EditorItemCache editorItem,
                                                       PageSearchOptions options,
                                                       SearchService service = null);
    }
}
