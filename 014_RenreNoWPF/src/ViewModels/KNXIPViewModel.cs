/*
 * Holds the KNX/IP connection settings and the KNX read and write data entries for the view,
 * pulling them from the shared cache and asking the save service to store them. Until
 * LoadConfiguration runs, the three generated collections are the empty ones created at
 * construction. LoadConfiguration also resolves each data entry's refDK key into the matching
 * cache entry stored in myDK.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using SiMon_Common.Models;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using RenreNo.WPF.Services;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;

namespace RenreNo.WPF.ViewModels;

public partial class KNXIPViewModel : DevOpsViewModelCacheBase
{
    #region fields ...

    DevOpsSaveDataService _SaveDataService;

    private ICollectionView _Items;
    private ICollectionView _ReadAddressItems;
    private ICollectionView _WriteAddressItems;
    private clsConfigKNXNet _SelectedItem;

    #endregion

    public KNXIPViewModel(
        DevOpsCache cache,
        IMessageService messageService,
        ILogger logger,
        DevOpsSaveDataService saveDataService) : base(cache, messageService, logger)
    {
        _SaveDataService = saveDataService;
    }

    #region properties

    public ICollectionView Items
    {
        get => _Items;
        // SetProperty only raises PropertyChanged when the new value differs from the stored one.
        set => SetProperty(ref _Items, value);
    }

    public ICollectionView ReadAddressItems
    {
        get => _ReadAddressItems;
        set => SetProperty(ref _ReadAddressItems, value);
    }

    public ICollectionView WriteAddressItems
    {
        get => _WriteAddressItems;
        set => SetProperty(ref _WriteAddressItems, value);
    }

    public clsConfigKNXNet SelectedItem
    {
        get => _SelectedItem;
        set => SetProperty(ref _SelectedItem, value);
    }

    /// <summary>
    /// The toolkit generates a public KNXItems property with change notification from this field.
    /// </summary>
    [ObservableProperty]
    ObservableCollection<clsConfigKNXNet> _KNXItems = [];
    [ObservableProperty]
    ObservableCollection<clsConfigKNXData> _KNXReadItems = [];
    [ObservableProperty]
    ObservableCollection<clsConfigKNXData> _KNXWriteItems = [];

    #endregion

    #region functions

    /// <summary>
    /// Speichert die KNXIP-definitionen
    /// </summary>
    [RelayCommand]
    public async Task SaveKNXIP()
    {
        var saveTypes = new List<DevOpsSaveType>()
        {
            DevOpsSaveType.KNXData,
            DevOpsSaveType.KNXData
        };
        var args = new SaveHostDataArguments();
        // The arguments are passed with their default values, and the command finishes only when
        // the save service's SaveSelection task completes.
        await _SaveDataService.SaveSelection(saveTypes, args);
    }

    /// <summary>
    /// Lädt die KNXIP-Konfiguration aus dem Cache
    /// </summary>
    public void LoadConfiguration()
    {
        KNXItems = _Cache.ConfigKNXNet_Collect;
        KNXReadItems = Cache.ConfigKNXDataR_Collect;
        foreach (var setting in KNXReadItems)
        {
            // When refDK is not found, TryGetValue yields the default value, so myDK is set to
            // null instead of an exception being thrown.
            _Cache.NewDKCacheDictionary.TryGetValue(setting.refDK, out var dk);
            setting.myDK = dk;
        }
        KNXWriteItems = Cache.ConfigKNXDataW_Collect;
        foreach (var setting in KNXWriteItems)
        {
            // Write entries are resolved against the same dictionary as read entries, with the
            // same null result for unknown keys.
            _Cache.NewDKCacheDictionary.TryGetValue(setting.refDK, out var dk);
            setting.myDK = dk;
        }
    }

    #endregion

}
