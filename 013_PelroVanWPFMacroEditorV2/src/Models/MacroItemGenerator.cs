/*
 * Builds the editor workspace items for each macro entry in an EditorItemCache. Entries need both
 * a template name and an SName. For each one, the entry's input and output IO records are gathered
 * and its macro template is looked up, with the template and its metadata parser cached per name.
 * The entry then becomes a missing-item placeholder, a custom-visualisation item when the
 * template's IOSchema names a known schema, or a regular macro item. Every created item is
 * appended with its point to the Items list, which callers read once CreateMacroItems finishes. A
 * one-slot semaphore guards the template cache, so lookups from the parallel variant are
 * serialised.
 */
using System.Windows;
using System.Windows.Controls;
using System.Collections.Concurrent;
using System.Diagnostics;
using CommunityToolkit.Mvvm.Messaging;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using SiMon_Common.Extensions;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using SiMon_XAML_DLL;

namespace PelroVan.WPF.MacroEditorV2.Models;

/// <summary>
/// _Items is never cleared here, so running CreateMacroItems again on the same generator appends a
/// second set of items after the first.
/// </summary>
public class MacroItemGenerator
{
    /// <summary>
    /// Items in creation order, each paired with the workspace point converted from its saved
    /// coordinates.
    /// </summary>
    private readonly List<(EditorWorkspaceItem Item, Point Coordinates)> _Items = [];
    private readonly IXamlParserService _XamlParserService;
    
    private readonly clsCacheBase _Cache;
    private readonly IWebsocket _Socket;
    private readonly IMessenger _ControlMessenger;
    private readonly IEditorMacroSNameGenerator _MacroSNameGenerator;
    private readonly ILogger _Logger;
    private readonly IProgress<clsDateString> _Progress;
    private readonly bool _IsReadOnly;
    /// <summary>
    /// Schemas keyed by sName. DistinctBy keeps the first schema per name, so ToDictionary cannot
    /// throw on duplicates. Keys use the default case-sensitive comparer, unlike the
    /// case-insensitive template search.
    /// </summary>
    private readonly Dictionary<string, clsSchemaXAML> _SchemaLookup;
    /// <summary>
    /// Keyed by the requested name, so "Pump" and "PUMP" become separate entries for the same
    /// template. Only successful lookups are stored, so a missing template is searched for again on
    /// every request.
    /// </summary>
    private readonly Dictionary<string, (clsMacroVorlage Template, clsMacroTemplateMetaDataParser Parser)> _CachedFoundTemplates = [];
    /// <summary>
    /// With an initial and maximum count of 1, this serves as an async lock around the plain
    /// Dictionary in _CachedFoundTemplates.
    /// </summary>
    private readonly SemaphoreSlim _Semaphore = new(1, 1);
    
    public MacroItemGenerator(clsCacheBase cache,
        IWebsocket socket,
        IMessenger controlMessenger,
        IEditorMacroSNameGenerator macroSNameGenerator,
        ILogger? logger = null,
        IProgress<clsDateString>? progress = null,
        bool isReadOnly = false)
    {
        _Cache = cache;
        _Socket = socket;
        _ControlMessenger = controlMessenger;
        _MacroSNameGenerator = macroSNameGenerator;
        _Logger = logger;
        // The null-forgiving operator does not make this non-null; every use goes through ?. to
        // allow a null progress sink.
        _Progress = progress!;
        _IsReadOnly = isReadOnly;
        
        // Built once here, so schemas added to the cache after construction are never matched.
        _SchemaLookup = cache.CachedSchemaXAML
                             .DistinctBy(x => x.sName)
                             .ToDictionary(x => x.sName);
        
        _XamlParserService = new DefaultXamlParserService(controlMessenger, logger);
    }

    public List<(EditorWorkspaceItem Item, Point Coordinates)> Items => _Items;
    
    /// <summary>
    /// Only the sequential path is used here, and its total duration is traced through TraceTime.
    /// </summary>
    public async Task CreateMacroItems(EditorItemCache itemCache)
    {
        var watch = Stopwatch.StartNew();
        
        await CreateMacroItemsIteratively(itemCache);
        
        watch.TraceTime("Creating macro items (iteratively)");
    }

    /// <summary>
    /// Entries lacking a template name or SName are skipped without creating any item or logging.
    /// </summary>
    private async Task CreateMacroItemsIteratively(EditorItemCache itemCache)
    {
        foreach (var (_, itemData) in itemCache.MacroData)
        {
            if (itemData.MacroTemplateSName is not { } macroTemplateName) continue;
            if (itemData.MacroSName is not { } macroSName) continue;
            
            // IO records are split by element type into separate input and output lists, and those
            // of any other type are ignored.
            var itemIOs = FindIOsForItem(itemCache, itemData);
            var cachedInputs = itemIOs.Where(x => x.IOElementType == IOElementType.Input).ToList();
            var cachedOutputs = itemIOs.Where(x => x.IOElementType == IOElementType.Output).ToList();

            var macroTemplateParserResult = await AddOrGetSharedTemplateParser(macroTemplateName);
            
            (clsMacroVorlage foundTemplate, clsMacroTemplateMetaDataParser templateParser) = macroTemplateParserResult;
            
            if (foundTemplate is null || templateParser is null)
            {
                CreateMissingItem(itemData, cachedInputs, cachedOutputs);
                continue;
            }
                
            // The template metadata's IOSchema decides the item kind: a matching schema gives a
            // custom-visualisation item, and anything else gives a regular macro.
            if (_SchemaLookup.TryGetValue(foundTemplate.MetaData.IOSchema, out clsSchemaXAML? schema))
            {
                CreateCustomVisuItem(itemData,
                    foundTemplate,
                    templateParser,
                    cachedInputs,
                    cachedOutputs,
                    schema,
                    isReadOnly: _IsReadOnly);
            }
            else
            {
                CreateRegularMacro(itemData, foundTemplate, templateParser, cachedInputs, cachedOutputs, _IsReadOnly);
            }
        }

        await Task.CompletedTask;
    }
    
    /// <summary>
    /// This version is the same as <see cref="CreateMacroItemsIteratively"/> but some items, in particular Items with a Custom visualisation use multi-threading.
    /// </summary>
    private async Task CreateMacroItemsInParallel(EditorItemCache itemCache)
    {
        // Custom items are collected first rather than built at once, so their library caches can
        // be prepared concurrently before any item is created.
        var customMacroItemsToCreate = new List<CustomVisuItemDataContainer>();
        
        foreach (var (_, itemData) in itemCache.MacroData)
        {
            if (itemData.MacroTemplateSName is not { } macroTemplateName) continue;
            if (itemData.MacroSName is not { } macroSName) continue;
            
            var itemIOs = FindIOsForItem(itemCache, itemData);
            var cachedInputs = itemIOs.Where(x => x.IOElementType == IOElementType.Input).ToList();
            var cachedOutputs = itemIOs.Where(x => x.IOElementType == IOElementType.Output).ToList();

            var macroTemplateParserResult = await AddOrGetSharedTemplateParser(macroTemplateName);
            
            (clsMacroVorlage foundTemplate, clsMacroTemplateMetaDataParser templateParser) = macroTemplateParserResult;
            
            if (foundTemplate is null || templateParser is null)
            {
                CreateMissingItem(itemData, cachedInputs, cachedOutputs);
                continue;
            }
                
            if (_SchemaLookup.TryGetValue(foundTemplate.MetaData.IOSchema, out clsSchemaXAML? schema))
            {
                var customVisuContainer = new CustomVisuItemDataContainer(itemData,
                    foundTemplate,
                    templateParser,
                    cachedInputs,
                    cachedOutputs,
                    schema);
                
                customMacroItemsToCreate.Add(customVisuContainer);
            }
            else
            {
                // Regular macros on this path are always created editable, while custom ones still
                // receive _IsReadOnly through CreateCustomVisuMacro.
                CreateRegularMacro(itemData, foundTemplate, templateParser, cachedInputs, cachedOutputs, isReadOnly: false);
            }
        }
        
        var token = CancellationToken.None;
        // The parallel pass only fills each container's LibCache. Items are added to _Items
        // afterwards on one thread, so custom items follow all regular and missing items, in
        // collection order.
        await Parallel.ForEachAsync(customMacroItemsToCreate,
            token,
            async (x, token) =>
            {
                await CreateLibraryCache(x);
            });

        foreach (var container in customMacroItemsToCreate)
        {
            CreateCustomVisuMacro(container);
        }
    }

    #region Item creation
    
    /// <summary>
    /// Logs an error and reports progress, then adds a MissingMacroItem that keeps the item's data
    /// and IO lists at its saved coordinates.
    /// </summary>
    private void CreateMissingItem(MacroItemData itemData,
        List<IOItemData> cachedInputs,
        List<IOItemData> cachedOutputs)
    {
        // Both names were already checked for null by every caller before reaching here.
        string macroSName = itemData.MacroSName!;
        string macroTemplateName = itemData.MacroTemplateSName!;
        
        _Logger?.LogError(new Exception($"Template {macroTemplateName} for macro {macroSName} is missing"));
        _Progress?.Report(new clsDateString($"Macro template {macroTemplateName} seems to be missing, maybe a dependent package was uninstalled?"));
        
        var missingItem = new MissingMacroItem(itemData, cachedInputs, cachedOutputs);
        
        _Items.Add((missingItem, itemData.Coordinates.ToPoint()));
    }
    
    private void CreateRegularMacro(MacroItemData itemData,
        clsMacroVorlage foundTemplate,
        clsMacroTemplateMetaDataParser templateParser,
        List<IOItemData> cachedInputs,
        List<IOItemData> cachedOutputs,
        bool isReadOnly = false)
    {
        var id = itemData.ID;
        string macroSName = itemData.MacroSName!;
        var macroItem = new MacroItem(foundTemplate,
            templateParser,
            _MacroSNameGenerator,
            _Logger,
            _ControlMessenger,
            macroSName,
            cachedInputs,
            cachedOutputs,
            isReadOnly)
        {
            ID = id,
            Data = itemData,
            ControlMessenger = _ControlMessenger
        };
                        
        // References are resolved against the shared cache after construction and before the item
        // is added to _Items.
        macroItem.SetMacroItemReference(_Cache);
        macroItem.SetDKReferencesForOutputs(_Cache);
        // Keeps the name the MacroItem produced itself when the saved data has no display name.
        macroItem.DisplayName = itemData.DisplayName ?? macroItem.DisplayName;
                        
        _Items.Add((macroItem, itemData.Coordinates.ToPoint()));
    }
    
    /// <summary>
    /// Returns the template whose sName matches case-insensitively, plus its parser, or null for
    /// both when none matches. For example, the first request for "Pump" scans CachedMacroVorlagen
    /// and builds a parser. Later requests reuse that same parser instance for every item of that
    /// template.
    /// </summary>
    private async Task<SharedTemplateParserResult> AddOrGetSharedTemplateParser(string macroTemplateName)
    {
        clsMacroVorlage foundTemplate;
        clsMacroTemplateMetaDataParser templateParser;

        try
        {
            await _Semaphore.WaitAsync();
            
            if (_CachedFoundTemplates.TryGetValue(macroTemplateName, out var tempCacheEntry))
            {
                (foundTemplate, templateParser) = tempCacheEntry;
            }
            else
            {
                foundTemplate = _Cache.CachedMacroVorlagen
                                      .FirstOrDefault(x => string.Equals(x.sName,
                                          macroTemplateName,
                                          StringComparison.OrdinalIgnoreCase));
                
                // A parser is only constructed when a template was found.
                templateParser = foundTemplate is not null ? new clsMacroTemplateMetaDataParser(foundTemplate) : null;
                
                if (foundTemplate is not null && templateParser is not null)
                {
                    _CachedFoundTemplates.Add(macroTemplateName, (foundTemplate, templateParser));
                }
            }
        }
        finally
        {
            _Semaphore.Release();
        }

        // The result is built after the lock is released; both branches above have already
        // assigned the locals.
        return new SharedTemplateParserResult(foundTemplate, templateParser);
    }
    
    #region Custom Visu

    /// <summary>
    /// Fills LibCache synchronously and returns a ValueTask so it fits the delegate shape of
    /// Parallel.ForEachAsync.
    /// </summary>
    private async ValueTask CreateLibraryCache(CustomVisuItemDataContainer container)
    {
        container.LibCache = _XamlParserService.CreateLazyLibraryCache(_Cache, _Socket);
        await Task.CompletedTask;
    }
    
    /// <summary>
    /// Passes the prepared LibCache, so CreateCustomVisuItem does not create another one.
    /// </summary>
    private void CreateCustomVisuMacro(CustomVisuItemDataContainer container)
    {
        CreateCustomVisuItem(container.ItemData,
            container.FoundTemplate,
            container.TemplateParser,
            container.CachedInputs,
            container.CachedOutputs,
            container.Schema,
            container.LibCache,
            _IsReadOnly);
    }

    private void CreateCustomVisuItem(MacroItemData itemData,
        clsMacroVorlage foundTemplate,
        clsMacroTemplateMetaDataParser templateParser,
        List<IOItemData> cachedInputs,
        List<IOItemData> cachedOutputs,
        clsSchemaXAML schema,
        clsCacheBase? libCache = null,
        bool isReadOnly = false)
    {
        
        var id = itemData.ID;
        string macroSName = itemData.MacroSName!;

        // Custom items are created only when a logger was supplied; without one the macro is
        // created as a plain macro item instead.
        if (_Logger is null)
        {
            CreateRegularMacro(itemData, foundTemplate, templateParser, cachedInputs, cachedOutputs, isReadOnly);
            return;
        }
        // On the sequential path no cache is passed in, so each custom item gets its own freshly
        // created lazy library cache.
        libCache ??= _XamlParserService.CreateLazyLibraryCache(_Cache, _Socket);

        var macroItem = new CustomVisuMacroItem(foundTemplate,
            templateParser,
            _MacroSNameGenerator,
            _Cache,
            _Logger,
            _Socket,
            _ControlMessenger,
            macroSName,
            cachedInputs,
            cachedOutputs,
            libCache,
            schema,
            isReadOnly: isReadOnly)
        {
            ID = id,
            Data = itemData,
            ControlMessenger = _ControlMessenger
        };
                        
        macroItem.SetMacroItemReference(_Cache);
        macroItem.SetDKReferencesForOutputs(_Cache);
        macroItem.DisplayName = itemData.DisplayName ?? macroItem.DisplayName;
                        
        _Items.Add((macroItem, itemData.Coordinates.ToPoint()));
    }
    
    /// <summary>
    /// Holds everything needed to build one custom item later. LibCache is settable because the
    /// parallel pass fills it after construction.
    /// </summary>
    private sealed record CustomVisuItemDataContainer(MacroItemData ItemData,
        clsMacroVorlage FoundTemplate,
        clsMacroTemplateMetaDataParser TemplateParser,
        List<IOItemData> CachedInputs,
        List<IOItemData> CachedOutputs,
        clsSchemaXAML Schema)
    {
        public clsCacheBase LibCache { get; set; }
    }
    #endregion
    
    /// <summary>
    /// Callers deconstruct this into the template and parser pair.
    /// </summary>
    private sealed record SharedTemplateParserResult(clsMacroVorlage Template,
        clsMacroTemplateMetaDataParser Parser);
    
    #endregion Item creation

    /// <summary>
    /// For macro and data-konfig items, collects the IOs whose ParentID equals the item's ID. For a
    /// connection, it collects the IOs keyed by its InputID or OutputID, which is at most two since
    /// keys are unique. Any other item type yields an empty list.
    /// </summary>
    private static List<IOItemData> FindIOsForItem(EditorItemCache itemCache, DataItemBase item)
    {
        var cachedIOs = new List<IOItemData>();
        IEnumerable<IOItemData>? itemIOs = null;

        switch (item)
        {
            case DataKonfigItemData or MacroItemData:
                itemIOs = itemCache.IOData.Values
                                   .Where(x => x.ParentID == item.ID);
                break;

            case ConnectionItemData cItem:
                string inputID = cItem.InputID;
                string outputID = cItem.OutputID;
                    
                itemIOs = itemCache.IOData
                                   .Where(x => x.Key == inputID || x.Key == outputID)
                                   .Select(x => x.Value);
                break;

            default:
                return [];
        }
                
        // Materialises the deferred query into a new list, so callers filter a fixed snapshot
        // rather than re-querying IOData.
        cachedIOs.AddRange(itemIOs);
        return cachedIOs;
    }
}
