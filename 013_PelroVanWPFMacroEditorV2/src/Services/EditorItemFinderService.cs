using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Business;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Models;
using SiMon_Common.MacroEditor.Interfaces.Services;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Linq;
using System.Threading.Tasks;

namespace PelroVan.WPF.MacroEditorV2.Services;

/// <summary>
/// Matches cached editor-generated macros against the contents of every editor page and sorts each
/// macro as unused, used once, or used several times.
/// </summary>
public class EditorItemFinderService : IEditorItemFinderService
{
    private readonly clsCacheBase _PrinomexCache;
    private readonly IPageService _PageService;
    private readonly IEditorMacroSNameGenerator _SNameGenerator;
    private readonly IEditorItemCacheLoadingService _CacheLoadingService;

    internal readonly List<EditorMacro> _AllEditorMacros = [];
    internal readonly List<EditorMacro> _RegularEditorMacros = [];
    internal readonly List<EditorMacro> _TriggerEditorMacros = [];

    public EditorItemFinderService(clsCacheBase prinomexCache, IPageService pageService,
        IEditorMacroSNameGenerator sNameGenerator,
        IEditorItemCacheLoadingService cacheLoadingService)
    {
        _PrinomexCache = prinomexCache;
        _PageService = pageService;
        _SNameGenerator = sNameGenerator;
        _CacheLoadingService = cacheLoadingService;
    }

    public async Task<EditorItemFinderResult> FindLocations()
    {
        // Get the regular and trigger macros
        var macroLocations = await FindCachedMacroLocations();

        // Create a lookup to access each location by SName;
        var macroLocationLookup = macroLocations.ToLookup(x => x.SName, x => x);

        // Get all cached editor macros SNames, these are the macros that could be cached
        var cachedEditorMacros = _AllEditorMacros.ToDictionary(x => x.Macro.sName, x => x);

        // Each cached macro ends up in exactly one of these three collections. The keys come from
        // _AllEditorMacros, so a duplicate sName there makes the ToDictionary above throw.
        Dictionary<EditorMacro, MacroLocation> cachedMacrosWithSingleLocation = [];
        List<EditorMacro> cachedMacrosWithoutLocation = [];
        Dictionary<EditorMacro, List<MacroLocation>> cachedMacrosWithMultipleLocations = [];
        
        // Check if cached editor macro is contained in a matching location
        foreach (var (sname,  macro) in cachedEditorMacros) {
                // A macro with no entry in the lookup was not found on any page and goes to the
                // without-location list.
                if (macroLocationLookup.Contains(sname)) {
                    var locations = macroLocationLookup[sname].ToList();
                    if (locations.Count == 0) {
                    cachedMacrosWithoutLocation.Add(macro);
                    
                } else if (locations.Count == 1) {
                        cachedMacrosWithSingleLocation.Add(macro, locations[0]);
                    } else {
                        cachedMacrosWithMultipleLocations.Add(macro, locations);
                    }
                }
                else {
                cachedMacrosWithoutLocation.Add(macro);
                }
            }


        return new EditorItemFinderResult() {
            CachedMacrosWithSingleLocations = cachedMacrosWithSingleLocation,
            CachedMacrosWithoutLocation = cachedMacrosWithoutLocation,
            CachedMacrosWithMultipleLocations = cachedMacrosWithMultipleLocations};

      
    }
    
    /// <summary>
    /// Each call runs the full scan of all pages again.
    /// </summary>
    public async Task<List<EditorMacro>> FindCachedMacrosWithoutLocation()
    {
        var result = await FindLocations();
        return result.CachedMacrosWithoutLocation;
    }

    /// <summary>
    /// Each call runs the full scan of all pages again.
    /// </summary>
    public async Task<Dictionary<EditorMacro, List<MacroLocation>>>
        FindCachedMacrosWithMultipleLocations()
    {
        var result = await FindLocations();
        return result.CachedMacrosWithMultipleLocations;
    }

    /// <summary>
    /// Find all pages with contents for a list of editor macros. First gets all macro editor macros from the cache
    /// by filtering with the sname generator. Reads all pages, loads the page cache. Attempts
    /// to find available regular editor macro or trigger editor macro for each page. When an editor
    /// macro is found, read all macro occurances in the page cache that match that editor macro and stores its location.
    /// </summary>
    /// <returns>A list of all macro locations found with the search</returns>
    public async Task<ICollection<MacroLocation>> FindCachedMacroLocations()
    {
        // The order matters: the regular, trigger and combined macro lists are rebuilt before the
        // pages are scanned. FindLocations reads _AllEditorMacros only after this method returns.
        await FindAutogeneratedMacros();
        await FindPageDKsAndLoadEditorItems();

        var pages = _PageService.AvailablePages.ToList();
        // The lists are copied into immutable snapshots, so the page tasks that run at the same
        // time all read a fixed set of macros.
        var regularMacros = _RegularEditorMacros.ToImmutableList() ?? [];
        var triggerMacros = _TriggerEditorMacros.ToImmutableList() ?? [];
        // Page tasks add their results here concurrently, so the final list has no set order.
        var locations = new ConcurrentBag<MacroLocation>();

        // Collect positional information for found page macros
        var pageTasks = new List<Task>();
        foreach (var page in pages) {
            // Every page is started at once; WhenAll then waits for all of them.
            pageTasks.Add(BuildLocationsForPageAsyc(page));
        }

        await Task.WhenAll(pageTasks);
        return locations.ToList();

        async Task BuildLocationsForPageAsyc(EditorPage page)
        {
            var foundPageLocations = await CollectLocationInformationForPage(page, regularMacros, triggerMacros);
            foreach (var loc in foundPageLocations) {
                locations.Add(loc);
            }
        }
    }

    private async Task<List<MacroLocation>> CollectLocationInformationForPage(EditorPage page,
        ImmutableList<EditorMacro> regularMacros,
        ImmutableList<EditorMacro> triggerMacros)
    {
        // Both searches call TryLoadItemCache on their own. If the page has no LoadedCache yet,
        // each may load its content separately.
        var regularMacroTask = CollectLocationInformationForRegularMacros(page, regularMacros);
        var triggerMacroTask = CollectLocationInformationForTriggerMacros(page, triggerMacros);

        List<Task> taskList = [regularMacroTask, triggerMacroTask];
        await Task.WhenAll(taskList);

        var foundRegularMacroLocations = await regularMacroTask;
        var foundTriggerMacroLocations = await triggerMacroTask;

        List<MacroLocation> locations = [];
        locations.AddRange(foundRegularMacroLocations);
        locations.AddRange(foundTriggerMacroLocations);
        return locations;
    }


    internal async Task<List<MacroLocation>> CollectLocationInformationForRegularMacros(EditorPage page,
        ImmutableList<EditorMacro> macros)
    {
        var itemCache = await TryLoadItemCache(page);

        // If loading item cache failed, return nothing.
        if (itemCache is null) return [];

        // All locations we've found
        List<MacroLocation> results = [];

        // Create a lookup for occurances of macros
        var allMacrosInItemCache = GetItemCacheMacroData(itemCache);

        // Find occurances of macro
        var foundMacros =
            macros.Where(x => allMacrosInItemCache.Contains(x.Macro.sName));


        foreach (var foundMacroM in foundMacros) {
            var sname = foundMacroM.Macro.sName;

            // Occurances of cached editor macro in items in page
            var itemCacheOccurances = allMacrosInItemCache[sname].ToList();

            //Fetch each occurance
            foreach (var occurance in itemCacheOccurances) {
                //Get location Information for macro occurance
                results.Add(new MacroLocation(foundMacroM, page, itemCache));
            }
        }

        return results;
    }

    /// <summary>
    /// Groups the page's macro data by MacroSName. Looking up a key that is not present gives an
    /// empty group.
    /// </summary>
    private ILookup<string, MacroItemData> GetItemCacheMacroData(EditorItemCache itemCache)
    {
        return itemCache
            .MacroData
            .Values
            .ToLookup(x => x.MacroSName, x => x);
    }


    private async Task<List<MacroLocation>> CollectLocationInformationForTriggerMacros(EditorPage page,
        ImmutableList<EditorMacro> macros)
    {
        var itemCache = await TryLoadItemCache(page);

        // If loading item cache failed, return nothing.
        if (itemCache is null) return [];

        // Trigger macros are found through the evaluator's trigger data rather than through the
        // page's MacroData, unlike regular macros.
        EditorResultEvaluator evaluator = new(_PrinomexCache, itemCache, _SNameGenerator);
        var triggerMacroData = evaluator.CreateCustomTriggerMacroData();

        // ToDictionary throws if two trigger entries share a MacroName. A trigger macro yields at
        // most one location per page, whatever its number of uses there.
        var triggerMacroDict = triggerMacroData.ToDictionary(x => x.MacroName, x => x);

        var foundMacros = macros.Where(x => triggerMacroDict.ContainsKey(x.Macro.sName));

        return foundMacros.Select(x => new MacroLocation(x, page, itemCache)).ToList();
    }

    private async Task<EditorItemCache?> TryLoadItemCache(EditorPage page)
    {
        // An already loaded cache is reused. If loading fails, the failure is traced and null is
        // returned, and the callers then report no locations for that page instead of throwing.
        var itemCache = page.LoadedCache;
        if (itemCache == null) {
            itemCache = await _CacheLoadingService.LoadPageContent(page, false, true);
            if (itemCache is null) {
                System.Diagnostics.Trace.TraceInformation($"Could not load item cache for page {page}");
                return null;
            }
        }

        return itemCache;
    }


    internal async Task FindAutogeneratedMacros()
    {
        // Find Editor regular and Trigger macros
        var allMacros = _PrinomexCache.CachedMacros.ToList();
        var regularEditorMacros = allMacros
            .Where(x => _SNameGenerator.IsEditorRegularMacroSName(x.sName));
        var triggerEditorMacros = allMacros
            .Where(x => _SNameGenerator.IsEditorTriggerMacroSName(x.sName));
        
        // The lists are cleared before refilling, so repeated scans replace the earlier results
        // instead of adding to them.
        _RegularEditorMacros.Clear();
        _RegularEditorMacros.AddRange(regularEditorMacros
            .Select(x => new EditorMacro(x, EditorMacroType.Regular)));

        _TriggerEditorMacros.Clear();
        _TriggerEditorMacros.AddRange(triggerEditorMacros
            .Select(x => new EditorMacro(x, EditorMacroType.Trigger)));

        _AllEditorMacros.Clear();
        _AllEditorMacros.AddRange(_RegularEditorMacros);
        _AllEditorMacros.AddRange(_TriggerEditorMacros);
        
        // All the work above is synchronous; this await only keeps the method awaitable.
        await Task.CompletedTask;
    }

    private async Task FindPageDKsAndLoadEditorItems()
    {
        await _PageService.LoadPages();
    }
}
