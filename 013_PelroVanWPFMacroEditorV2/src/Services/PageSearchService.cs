/*
 * SearchAll searches the global configuration first, then every listed page, adding unlisted pages
 * when ShowRestrictedPages is set. All of these searches share one SearchService. Only
 * configurations with hits are collected, and the other outcomes are dropped. Each single search
 * gets a cache, flattens it into items with named values through GetSearchableItems, and keeps the
 * items in which at least one value matches. It then tags every found item with a wrapper for its
 * page or for the global configuration.
 */
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Models.Search;
using SiMon_Common.MacroEditor.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;
using SiMon_Common.Services;

namespace PelroVan.WPF.MacroEditorV2.Services;

/// <summary>
/// Searches the editor caches of the global configuration and of the pages for macros, data points and
/// annotations whose names (or, without <see cref="PageSearchOptions.OnlyIdentifiers"/>, also display names
/// and texts) match the search string.
/// </summary>
public class PageSearchService(IPageService pageService, IEditorItemCacheLoadingService cacheLoadingService) : IPageSearchService
{
    public async Task<List<EditorConfigurationSearchResult>> SearchAll(PageSearchOptions options)
    {
        // Built once from the options and passed to every configuration search below.
        SearchService service = new(options);
        List<EditorConfigurationSearchResult> results = [];

        (await SearchGlobalConfiguration(options, service)).Switch(results.Add, _ => { }, _ => { });

        // ToList takes a copy of each page collection, so the loop runs over a fixed list while
        // the page searches are awaited.
        IEnumerable<EditorPage> pages = pageService.AvailablePages.ToList();
        if (options.ShowRestrictedPages) pages = pages.Concat(pageService.UnlistedPages.ToList());
        foreach (EditorPage page in pages)
            (await SearchPage(page, options, service)).Switch(results.Add, _ => { }, _ => { });

        return results;
    }

    public async Task<SingleConfigurationSearchResult> Search(EditorPageWrapper pageWrapper, PageSearchOptions options, SearchService service = null)
    {
        // Global configuration wrappers go to the global search; every other wrapper is searched
        // through its Page.
        if (pageWrapper.IsGlobalConfiguration) return await SearchGlobalConfiguration(options, service);
        return await SearchPage(pageWrapper.Page, options, service);
    }

    public async Task<SingleConfigurationSearchResult> SearchGlobalConfiguration(PageSearchOptions options, SearchService service = null)
    {
        EditorItemCache? cache = await cacheLoadingService.LoadGlobalContent();
        if (cache == null) return new FailedToLoad();
        return await CreateResult(cache, options, service, true, null);
    }

    public async Task<SingleConfigurationSearchResult> SearchPage(EditorPage page, PageSearchOptions options, SearchService service = null)
    {
        // A cache already loaded on the page is reused; otherwise it is loaded, and a null result
        // is reported as FailedToLoad.
        EditorItemCache? cache = page.LoadedCache ?? await cacheLoadingService.LoadPageContent(page);
        if (cache == null) return new FailedToLoad();
        return await CreateResult(cache, options, service, false, page);
    }

    public Task<EditorItemCacheSearchResults> SearchCache(EditorItemCache editorItem, PageSearchOptions options, SearchService service = null)
    {
        // Callers that pass no service get one built from the same options.
        service ??= new SearchService(options);
        EditorItemCacheSearchResults results = new();
        foreach (ItemAndSearchPropertyValues item in GetSearchableItems(editorItem, options))
        {
            // Null values are compared as an empty string. Each matching property adds one detail
            // with its name, and an item with no matching property is not added.
            List<EditorItemCacheSearchResultDetail> details = item.Properties
                .Where(x => service.Matches(x.Value?.ToString() ?? ""))
                .Select(x => new EditorItemCacheSearchResultDetail(x.PropertyName))
                .ToList();
            if (details.Count > 0) results.FoundItems.Add(new EditorItemCacheSearchResult(item.Item, details) { Options = options });
        }

        return Task.FromResult(results);
    }

    private async Task<SingleConfigurationSearchResult> CreateResult(EditorItemCache cache, PageSearchOptions options, SearchService? service,
        bool globalConfiguration, EditorPage? page)
    {
        EditorItemCacheSearchResults found = await SearchCache(cache, options, service ?? new SearchService(options));
        // An empty search is reported as NoResult, so SearchAll adds nothing for that
        // configuration.
        if (found.FoundItems.Count == 0) return new NoResult();

        // All items of one configuration share the same parent wrapper, which tells them apart
        // when results from several pages are combined.
        EditorPageWrapper parent = globalConfiguration ? new EditorPageWrapper(Enums.WorkspaceType.GlobalConfiguration) : new EditorPageWrapper(Enums.WorkspaceType.Page, page);
        foreach (EditorItemCacheSearchResult item in found.FoundItems) item.Parent = parent;

        return new EditorConfigurationSearchResult
        {
            GlobalConfiguration = globalConfiguration,
            Page = page,
            Results = found,
            Options = options,
        };
    }

    /// <summary>
    /// The items of the cache with the values that are searched
    /// </summary>
    private static IEnumerable<ItemAndSearchPropertyValues> GetSearchableItems(EditorItemCache cache, PageSearchOptions options)
    {
        // With OnlyIdentifiers set, macros are matched only on MacroSName and MacroTemplateSName
        // and data points only on DataKonfigSName. Annotations are always matched on their text.
        // The items are produced lazily while SearchCache enumerates them.
        bool all = !options.OnlyIdentifiers;
        if (options.SearchMacros)
        {
            foreach (MacroItemData item in cache.MacroData.Values)
            {
                List<PropertyAndValue> values = [new(nameof(item.MacroSName), item.MacroSName), new(nameof(item.MacroTemplateSName), item.MacroTemplateSName)];
                if (all) values.Add(new(nameof(item.DisplayName), item.DisplayName));
                yield return new ItemAndSearchPropertyValues(item, values);
            }
        }

        if (options.SearchDatakonfigs)
        {
            foreach (DataKonfigItemData item in cache.DataKonfigData.Values)
            {
                List<PropertyAndValue> values = [new(nameof(item.DataKonfigSName), item.DataKonfigSName)];
                if (all) values.Add(new(nameof(item.DisplayName), item.DisplayName));
                yield return new ItemAndSearchPropertyValues(item, values);
            }
        }

        if (options.SearchAnnotations)
        {
            foreach (AnnotationItemData item in cache.AnnotationData.Values)
                yield return new ItemAndSearchPropertyValues(item, [new(nameof(item.AnnotationString), item.AnnotationString)]);
        }
    }
}
