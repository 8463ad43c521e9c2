/*
 * Manages the cached rules. It lists them sorted by sName, with a case-insensitive name filter.
 * Four collection views over other cache collections are exposed for binding: the values of
 * NewDKCacheDictionary, exports, formulas and macros. A debug command is published through
 * GetDebugCommands. Adding and removing update CachedRegeln directly.
 */
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2;
using RenreNo.WPF.Enums;
using RenreNo.WPF.Business;
using RenreNo.WPF.Business.Visual;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;
using System.ComponentModel;
using System.Windows.Data;
using System.Windows.Input;

namespace RenreNo.WPF.ViewModels;

public class RulesViewModel : DevOpsCollectionViewModel<clsRegel>, IHaveDebugCommands
{
    /// <summary>
    /// These are nullable only until the constructor assigns them, which is why the getters use the
    /// null-forgiving operator.
    /// </summary>
    private ICollectionView? _AvailableDKs;
    private ICollectionView? _AvailableExports;
    private ICollectionView? _AvailableFormulas;
    private ICollectionView? _AvailableMacros;
    private bool _IsDetailFlyoutOpen;
    public RulesViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger,
        IUnsavedContentStorage contentStorage) : base(cache, messageService, logger, contentStorage, true)
    {
        TypeDescription = "rule";
       
        ItemView = CreateViewSource(GetCollection(), nameof(clsRegel.sName));
        // The filter ignores case, so "abc" matches a rule named "ABC".
        ItemView.Filter = item =>
        {
            return item is clsRegel rule && rule.sName.Contains(FilterText, StringComparison.OrdinalIgnoreCase);
        };
        
        // GetDefaultView returns the shared default view for each collection, so any sorting or
        // filtering set on it also applies to other bindings to that same collection.
        AvailableDKs = CollectionViewSource.GetDefaultView(cache.NewDKCacheDictionary.Values);
        AvailableExports = CollectionViewSource.GetDefaultView(cache.CachedExports);
        AvailableFormulas = CollectionViewSource.GetDefaultView(cache.CachedFormeln);
        AvailableMacros = CollectionViewSource.GetDefaultView(cache.CachedMacros);
    }
    
    protected override IEnumerable<clsRegel> GetCollection() => _Cache.CachedRegeln;
    
    protected override SavableContent GetContentType() => SavableContent.Rule;

    /// <summary>
    /// A new command is built on each access. Its can-execute delegate always returns true.
    /// </summary>
    public IAsyncRelayCommand AddDebugItemCommand => new AsyncRelayCommand(AddDebugItem, () => true);
    
    public ICollectionView AvailableDKs
    {
        get => _AvailableDKs!;
        set => SetProperty(ref _AvailableDKs, value);
    }
    
    public ICollectionView AvailableExports
    {
        get => _AvailableExports!;
        set => SetProperty(ref _AvailableExports, value);
    }
    
    public ICollectionView AvailableFormulas
    {
        get => _AvailableFormulas!;
        set => SetProperty(ref _AvailableFormulas, value);
    }
    
    public ICollectionView AvailableMacros
    {
        get => _AvailableMacros!;
        set => SetProperty(ref _AvailableMacros, value);
    }
    
    /// <summary>
    /// Setting the same value again raises no change notification.
    /// </summary>
    public bool IsDetailFlyoutOpen
    {
        get => _IsDetailFlyoutOpen;
        set => SetProperty(ref _IsDetailFlyoutOpen, value);
    }

    /// <summary>
    /// Builds a rule, a rule detail and a rule result linked by one new GUID string, used as sName
    /// on the rule and as refsName on the other two.
    /// </summary>
    private async Task AddDebugItem()
    {
        string identifier = Guid.NewGuid().ToString();
        clsRegel regel = new clsRegel { sName = identifier};
        clsRegelDetail regelDetail = new clsRegelDetail { refsName = identifier};
        clsRegelErg ruleResult = new clsRegelErg { refsName = identifier};
        await Task.CompletedTask;
    }

    /// <summary>
    /// A new dictionary is built on each call. It maps the AddItem debug type to the debug command.
    /// </summary>
    public Dictionary<DebugCommandType, ICommand> GetDebugCommands()
    {
        return new Dictionary<DebugCommandType, ICommand>
        {
            {DebugCommandType.AddItem, AddDebugItemCommand!}
        };
    }

    /// <summary>
    /// The item overload always returns true, so the new item is always returned.
    /// </summary>
    protected override async Task<clsRegel> AddNewItemToCache(string identifier)
    {
        var item = new clsRegel();
        item.SetIdentifier(identifier);
        return await AddNewItemToCache(item) ? item : null;
    }

    protected override Task<bool> AddNewItemToCache(clsRegel item)
    {
        // Appends to the shared rule cache without checking for a duplicate identifier.
        _Cache.CachedRegeln.Add(item);
        return Task.FromResult(true);
    }

    /// <summary>
    /// List removal deletes the first match and does nothing if the item is absent.
    /// </summary>
    protected override void RemoveItemFromCache(clsRegel item) => _Cache.CachedRegeln.Remove(item);
}
