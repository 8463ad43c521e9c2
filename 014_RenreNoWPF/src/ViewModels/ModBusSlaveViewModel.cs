/*
 * Writes configuration sections through DevOpsSaveDataService and, for MQTT brokers, manages the
 * cached broker list. ModBusSlaveViewModel asks the service to save just the Modbus slave
 * selection. MQTTBrokerViewModel builds on DevOpsCollectionViewModel over
 * Cache.ConfigMQTT_Collect: the constructor creates ItemView from that collection, and the delete
 * and open-page commands refresh ItemView afterwards. Saving requests just the MQTT broker
 * selection, and LoadConfiguration fills a separate list of MQTTBrokerViewer objects for display.
 * The overrides tell the base class which collection, content type and add/remove operations to
 * use.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using SiMon_Common.Models;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using RenreNo.WPF.Services;
using System.CodeDom.Compiler;
using System.Collections.ObjectModel;
namespace RenreNo.WPF.ViewModels;

public partial class ModBusSlaveViewModel
    : DevOpsViewModelCacheBase
{
    private readonly DevOpsSaveDataService _SaveDataService;

    public ModBusSlaveViewModel(
        DevOpsCache cache,
        IMessageService messageService,
        ILogger logger,
        DevOpsSaveDataService saveDataService)
        : base(cache, messageService, logger)
    {
        _SaveDataService = saveDataService;
    }

    [RelayCommand]
    private async Task SaveModBusSlave()
    {
        // The selection names one section, so this saves only the Modbus slave configuration.
        var saveTypes = new List<DevOpsSaveType>()
        {
            DevOpsSaveType.ModbusSlave
        };

        var saveArgs = new SaveHostDataArguments();

        await _SaveDataService.SaveSelection(saveTypes, saveArgs, false);
    }
}

public partial class MQTTBrokerViewModel
    : DevOpsCollectionViewModel<clsConfigMQTTBroker>
{
    private DevOpsSaveDataService _SaveDataService;

    public MQTTBrokerViewModel(
        DevOpsCache cache,
        IMessageService messageService,
        ILogger logger,
        IUnsavedContentStorage contentStorage,
        DevOpsSaveDataService saveDataService)
        : base(cache, messageService, logger, contentStorage, true)
    {
        _SaveDataService = saveDataService;
        TypeDescription = "MQTT broker";
        
        var collection = GetCollection();

        // ItemView is built over the same cache collection that the remove and add overrides
        // change, so a Refresh is enough to show those changes.
        ItemView = CreateViewSource(collection, "SName");
    }

    public IAsyncRelayCommand<clsConfigMQTTBroker> DeleteItemCommand
    {
        get
        {
            // Each read of the property builds a new command instance, so a binding keeps
            // whichever instance it read.
            return new AsyncRelayCommand<clsConfigMQTTBroker>(DeleteItem);
        }
    }

    /// <summary>
    /// The item passed by the command is removed; CurrentItem is used when none is passed.
    /// </summary>
    private async Task DeleteItem(clsConfigMQTTBroker item)
    {
        // For example, a button inside a list row passes its row's item, while a toolbar button
        // without a parameter deletes the currently selected item.
        await RemoveItem(item ?? CurrentItem);
        ItemView?.Refresh();
        
        await Task.CompletedTask;
    }

    public IAsyncRelayCommand OpenPageCommand
    {
        get
        {
            return new AsyncRelayCommand(OpenPage);
        }
    }

    private async Task OpenPage()
    {
        var message = new Messages.OpenAddMQTTBrokerViewModelMessage();
        // The add page is opened by whoever handles this message; this view model does not wait
        // for a result.
        _Messenger.Send(message);

        // Set unconditionally, before any broker has actually been added.
        HasItems = true;

        ItemView?.Refresh();

        await Task.CompletedTask;
    }

    [RelayCommand]
    private async Task SaveMQTTBrokerConfig()
    {
        var saveTypes = new List<DevOpsSaveType>()
        {
            DevOpsSaveType.MQTTBroker
        };

        var saveArgs = new SaveHostDataArguments();

        await _SaveDataService.SaveSelection(saveTypes, saveArgs, false);
    }

    [ObservableProperty]
    ObservableCollection<MQTTBrokerViewer> _MQTTBroker;

    [ObservableProperty]
    MQTTBrokerViewer _CurrentSelected;

    public void LoadConfiguration()
    {
        // Replacing the collection, rather than clearing it, raises the property change for
        // bindings; it also means repeated calls rebuild the list instead of appending duplicates.
        MQTTBroker = [];

        foreach (var broker in Cache.ConfigMQTT_Collect)
        {
            var newItem = MQTTBrokerViewer
                .ConvertMQTTBrokerIntoNewViewerInstance(broker, Cache);

            MQTTBroker.Add(newItem);
        }
    }

    /// <summary>
    /// Reports to the base class that its own add command cannot run for brokers.
    /// </summary>
    protected override bool CanAddNewItemExecute()
    {
        return false;
    }

    /// <summary>
    /// Likewise reports the base class's remove command as unable to run; DeleteItemCommand calls
    /// RemoveItem directly.
    /// </summary>
    protected override bool CanRemoveItemExecute(clsConfigMQTTBroker item)
    {
        return false;
    }

    protected override IEnumerable<clsConfigMQTTBroker> GetCollection()
    {
        return _Cache.ConfigMQTT_Collect;
    }

    protected override SavableContent GetContentType()
    {
        return SavableContent.IO_MQTT;
    }

    protected override void RemoveItemFromCache(clsConfigMQTTBroker item)
    {
        _Cache.ConfigMQTT_Collect.Remove(item);
    }

    protected override async Task<clsConfigMQTTBroker> AddNewItemToCache(string identifier)
    {
        var item = new clsConfigMQTTBroker();
        item.SetIdentifier(identifier);
        // Returns null when adding fails; the overload below always reports success, so here the
        // new item is always returned.
        return await AddNewItemToCache(item) ? item : null;
    }

    protected override Task<bool> AddNewItemToCache(clsConfigMQTTBroker item)
    {
        _Cache.ConfigMQTT_Collect.Add(item);
        return Task.FromResult(true);
    }
}
