/*
 * Turns an item finder result into three observable lists of cached macros for display: macros
 * found at one location, at several locations, and at none. The constructor first builds a lookup
 * from macro name to active flag from the cache. It then turns each result group into display
 * helpers that carry name, type, page header text and active flag, and wraps each group in a
 * default collection view. It also copies the group sizes into count properties, and a relay
 * command switches which group is current.
 */
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Models;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Data;

namespace PelroVan.WPF.MacroEditorV2.ViewModels;

public partial class EditorCacheSyncStatusViewModel : ObservableObject
{
    private readonly clsCacheBase _SimonCache;
    private readonly EditorItemFinderResult _Result;
    /// <summary>
    /// Maps a macro's sName to whether its istAktiv value is nonzero; it is filled once in the
    /// constructor and afterwards only read by IsMacroActive.
    /// </summary>
    private readonly IDictionary<string, bool> _MacroActiveStatus;

    [ObservableProperty]
    EditorCacheSyncViews _CurrentView;

    [ObservableProperty]
    ICollectionView? _MacrosWithOneLocationView;

    [ObservableProperty]
    ICollectionView? _MacrosWithNoLocationView;

    [ObservableProperty]
    ICollectionView? _MacrosWithMultipleLocationsView;

    [ObservableProperty]
    int _MacrosWithSingleLocationCount;

    [ObservableProperty]
    int _MacrosWithMultipleLocationsCount;

    [ObservableProperty]
    int _MacrosWithNoLocationCount;

    public EditorCacheSyncStatusViewModel(clsCacheBase simonCache,
                                          EditorItemFinderResult result)
    {
        _SimonCache = simonCache;
        _Result = result;
        // This must be assigned before the projections below are enumerated, because every
        // projected helper calls IsMacroActive, which reads this dictionary.
        _MacroActiveStatus = CreateMacroActiveDictionary(simonCache);
        // Select is deferred, so the helper objects are created when the view enumerates its
        // source; the Refresh calls below ask each view to rebuild its contents from that source.
        MacrosWithOneLocationView = CollectionViewSource.GetDefaultView(TransformMacrosWithSingleLocation(result));
        MacrosWithMultipleLocationsView = CollectionViewSource.GetDefaultView(TransformMacrosWithMultipleLocation(result));
        MacrosWithNoLocationView = CollectionViewSource.GetDefaultView(TransformMacrosWithNoLocation(result));
        MacrosWithOneLocationView?.Refresh();
        MacrosWithMultipleLocationsView?.Refresh();
        MacrosWithNoLocationView?.Refresh();
        // The counts are read from the result collections directly rather than from the views, so
        // they are the raw group sizes.
        MacrosWithSingleLocationCount = result.CachedMacrosWithSingleLocations.Count;
        MacrosWithMultipleLocationsCount = result.CachedMacrosWithMultipleLocations.Count;
        MacrosWithNoLocationCount = result.CachedMacrosWithoutLocation.Count;
    }

    /// <summary>
    /// The generated SetViewCommand passes its parameter here, and assigning CurrentView raises a
    /// change notification so bound content can switch groups.
    /// </summary>
    [RelayCommand]
    private void SetView(EditorCacheSyncViews view)
    {
        CurrentView = view;
    }

    private IEnumerable<MacroOneLocationDisplayHelper> TransformMacrosWithSingleLocation(EditorItemFinderResult result)
    {
        // A null location value, or one whose Page is null, shows "Unknown location" instead of
        // failing.
        return result.CachedMacrosWithSingleLocations
                     .Select(x => new MacroOneLocationDisplayHelper
                     {
                         SName = x.Key.Macro.sName,
                         Location = x.Value?.Page?.PageHeader ?? "Unknown location",
                         MacroType = x.Key.MacroType,
                         IsActive = IsMacroActive(x.Key.Macro.sName)
                     });
    }
    private IEnumerable<MacroMultipleLocationDisplayHelper> TransformMacrosWithMultipleLocation(EditorItemFinderResult result)
    {
        // Each location of a macro becomes one header string, in the original order; a macro on
        // three pages where one has no Page lists two headers plus "Unknown location".
        return result.CachedMacrosWithMultipleLocations
                     .Select(x => new MacroMultipleLocationDisplayHelper
                     {
                         SName = x.Key.Macro.sName,
                         Locations = x.Value.Select(y => y.Page?.PageHeader ?? "Unknown location").ToList(),
                         MacroType = x.Key.MacroType,
                         IsActive = IsMacroActive(x.Key.Macro.sName)
                     });
    }
    private IEnumerable<MacroNoLocationDisplayHelper> TransformMacrosWithNoLocation(EditorItemFinderResult result)
    {
        return result.CachedMacrosWithoutLocation
                     .Select(x => new MacroNoLocationDisplayHelper
                     {
                         SName = x.Macro.sName,
                         MacroType = x.MacroType,
                         IsActive = IsMacroActive(x.Macro.sName)
                     });                    
    }
    private IDictionary<string, bool> CreateMacroActiveDictionary(clsCacheBase cache)
    {
        // Any nonzero istAktiv counts as active, so both 1 and -1 map to true; ToDictionary throws
        // if two cached macros share an sName.
        return cache.CachedMacros.ToDictionary(x => x.sName, x => x.istAktiv != 0);
    }
    private bool IsMacroActive(string sname)
    {                
        // Names missing from the lookup are treated as inactive rather than raising an error.
        return _MacroActiveStatus.TryGetValue(sname, out var result) && result;
    }
}

/// <summary>
/// Helper class for CachedMacrosWithSingleLocations dictionary
/// </summary>
public partial class MacroOneLocationDisplayHelper : ItemDisplayHelper
{
    [ObservableProperty]
    private string _SName = string.Empty;

    [ObservableProperty]
    private string _Location = string.Empty;

    [ObservableProperty]
    private bool _IsActive;

    [ObservableProperty]
    private EditorMacroType _MacroType;

}
/// <summary>
/// Helper class for CachedMacrosWithMultipleLocations dictionary
/// </summary>
public partial class MacroMultipleLocationDisplayHelper : ItemDisplayHelper
{
    [ObservableProperty]
    private string _SName = string.Empty;

    /// <summary>
    /// Starts as an empty list, so bindings never see null before a projection sets it.
    /// </summary>
    [ObservableProperty]
    private List<string> _Locations = new();

    [ObservableProperty]
    private bool _IsActive;

    [ObservableProperty]
    private EditorMacroType _MacroType;

}
/// <summary>
/// Helper class for CachedMacrosWithoutLocation collection
/// </summary>
public partial class MacroNoLocationDisplayHelper : ItemDisplayHelper
{
    [ObservableProperty]
    private string _SName = string.Empty;

    [ObservableProperty]
    private bool _IsActive;

    [ObservableProperty]
    private EditorMacroType _MacroType;

}
