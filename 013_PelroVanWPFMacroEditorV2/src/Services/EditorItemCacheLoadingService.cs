/*
 * Loads editor item caches by taking a datakonfig's last value from the shared cache dictionary
 * and deserializing it from JSON. The global configuration is loaded once and then kept in a
 * field. A page's cache is stored on the page itself unless the caller opts out. An empty or
 * whitespace value yields a new empty cache, while a value that fails to parse yields null.
 */
using System;
using System.Threading.Tasks;
using CommunityToolkit.Mvvm.Messaging;
using Newtonsoft.Json;
using PelroVan.WPF.MacroEditorV2.Extensions;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Models;
using static SiMon_Classes.modStringExtensions;
using Trace = System.Diagnostics.Trace;

namespace PelroVan.WPF.MacroEditorV2.Services;

public class EditorItemCacheLoadingService : IEditorItemCacheLoadingService
{
    private readonly SiMon_Classes.clsCacheBase _Cache;
    private readonly IMessenger _Messenger;
    private EditorItemCache? _GlobalItemCache;

    public EditorItemCacheLoadingService(SiMon_Classes.clsCacheBase cache, IMessenger messenger)
    {
        _Cache = cache;
        _Messenger = messenger;
    }

    public async Task<EditorItemCache?> LoadGlobalContent()
    {
        // A null result from a failed load is not kept, so the next call tries the lookup and
        // deserialization again.
        if (_GlobalItemCache is not null)
            return _GlobalItemCache;

        if (!_Cache.NewDKCacheDictionary.TryGetValue("xNetMacroEditorConfig", out var configDK))
        {
            _Messenger.AddToActivityLog("Could not load global configuration, datakonfig does not exist", SiMon_Classes.MessagePriority.Error);
            return null;
        }

        _GlobalItemCache = await LoadEditorCache(configDK);
        return _GlobalItemCache;
    }

    public async Task<EditorItemCache?> LoadPageContent(EditorPage page, bool reloadIfLoadedAlready = false, bool setCacheReference = true)
    {
        // Passing reloadIfLoadedAlready as true skips the stored cache and reads the datakonfig
        // afresh.
        if (page.LoadedCache is not null && !reloadIfLoadedAlready)
            return page.LoadedCache;

        var pageDKsName = page.ConfigDatakonfigSName;

        if (!_Cache.NewDKCacheDictionary.TryGetValue(pageDKsName, out var originalDK))
        {
            // A missing page datakonfig is only traced and not sent to the activity log, unlike
            // the global case.
            Trace.TraceInformation($"Config dk {page.ConfigDatakonfigSName} for page {page.PageHeader} does not exist");
            return null;
        }

        EditorItemCache? pageCache = await LoadEditorCache(originalDK);
        if (pageCache == null)
            return null;

        // With setCacheReference false, the caller gets a freshly parsed cache while the page
        // keeps its earlier one.
        if (setCacheReference)
            page.LoadedCache = pageCache;

        return pageCache;
    }

    private static async Task<EditorItemCache?> LoadEditorCache(SiMon_Classes.clsDataKonfig dk)
    {
        EditorItemCache? itemCache = null;
        var content = dk.LastValue;
        try
        {
            // The exception is swallowed below, so itemCache stays null and callers see the same
            // result as a missing datakonfig.
            if (content.IsNullOrWhiteSpace())
                itemCache = new EditorItemCache();
            else
                itemCache = JsonConvert.DeserializeObject<EditorItemCache>(content);
        }
        catch (Exception)
        {
            // does not have to be informed to the mainapp/user.
            Trace.TraceInformation($"Could not deserialise dk content {content} into a editoritemcache");
        }

        await Task.CompletedTask;
        return itemCache;
    }
}
