/*
 * Presents the cache's CMI UDP read configurations as a list and lets the user add, remove and
 * save them. The constructor wraps ConfigUDPCMIRead_Collect in its default collection view and
 * subscribes to its changes, which keeps HasContentToDisplay and the view current. The first
 * navigation builds ItemView over the same collection. Adding sends AddCmiUdpReadItemMessage,
 * which the add-item dialog side answers with the new item. That item is appended to the cache
 * before the view refreshes. Saving persists nothing here and reports CMIUDP, the same content
 * type the write list uses.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Windows.Data;

namespace RenreNo.WPF.ViewModels;

public partial class TAUdpReadViewModel : DevOpsCollectionViewModel<clsConfigUDPCMI>
{
    #region Fields
    /// <summary>
    /// Set by InitialiseViewModel, so ItemView is created on the first navigation only.
    /// </summary>
    private bool _Initialised = false;

    #region Properties
    [ObservableProperty]
    private ICollectionView? _UdpReadItems;

    [ObservableProperty]
    private bool _HasContentToDisplay = false;
    #endregion Properties
    #endregion Fields

    #region Constructors
    public TAUdpReadViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger, IUnsavedContentStorage contentStorage)
        : base(cache, messageService, logger, contentStorage, true)
    {
        UdpReadItems = CollectionViewSource.GetDefaultView(_Cache.ConfigUDPCMIRead_Collect);
        TypeDescription = "cmi udp read";

        //Set events
        _Cache.ConfigUDPCMIRead_Collect.CollectionChanged += CollectionChanged;
        // A synthetic Reset runs the handler once, so items already loaded into the cache set
        // HasContentToDisplay at construction.
        CollectionChanged(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
    }
    #endregion Constructors

    #region Functions
    private void CollectionChanged(object? sender, NotifyCollectionChangedEventArgs e)
    {
        // The flag is raised whenever items exist, and the refresh below runs for every change,
        // removals included.
        if (_Cache.ConfigUDPCMIRead_Collect.Count != 0)
            HasContentToDisplay = true;
        UdpReadItems?.Refresh();
    }

    public override void OnNavigation(object? payload)
    {
        base.OnNavigation(payload);
        if (_Initialised)
            return;

        InitialiseViewModel();
    }

    private void InitialiseViewModel()
    {
        IEnumerable<clsConfigUDPCMI> collection = GetCollection();
        // ItemView covers the same collection as UdpReadItems, with ipadresse passed to
        // CreateViewSource.
        ItemView = CreateViewSource(collection, "ipadresse");

        _Initialised = true;
    }
    #region CollectionMethodImplementations
    protected override async Task AddItem()
    {   
        try
        {
            // The flag is cleared in the finally, so an exception during the add does not leave it
            // set.
            if (_CurrentlyAddingItem) return;
            _CurrentlyAddingItem = true;

            await AddNewCgiDataConfiguration();
        }
        finally { _CurrentlyAddingItem = false; }
    }

    private async Task AddNewCgiDataConfiguration()
    {
        AddCmiUdpReadItemMessage message = new();
        _Messenger.Send(message);

        // Response is read only after HasReceivedResponse confirms a recipient replied during
        // Send. A missing reply or one of another type ends with the toast.
        if (!message.HasReceivedResponse || message.Response is not AddCmiUdpReadItemMessageResult response)
        {
            await ShowToast("Received no response for message");
            return;
        }

        // Failure, cancellation or a reply without an item returns quietly and leaves the cache
        // unchanged.
        if (!response.Success || response.WasCancelled || response.AddedItem is not clsConfigUDPCMI addedItem)
            return;

        await AddNewItemToCache(addedItem);
        // The refresh follows the cache add so the new entry shows in ItemView.
        RefreshItemView(true);
    }
    protected override async Task<bool> AddNewItemToCache(clsConfigUDPCMI item)
    {
        _Cache.ConfigUDPCMIRead_Collect.Add(item);
        return await Task.FromResult(true);
    }
    protected override Task<clsConfigUDPCMI?> AddNewItemToCache(string identifier)
    {
        // Adding by identifier is not supported for this list and always yields null.
        return Task.FromResult<clsConfigUDPCMI?>(null);
    }
    protected override async Task SaveCurrentItem(clsConfigUDPCMI item)
    {
        // Both save paths only send the CMIUDP saved notification, whether for one item or all of
        // them.
        await _MessageService.SendItemsHaveBeenSavedMessage(GetContentType());
    }
    protected override async Task SaveAllItems()
    {
        await _MessageService.SendItemsHaveBeenSavedMessage(GetContentType());
    }
    protected override bool CanAddNewItemExecute()
    {
        return true;
    }
    protected override bool CanRemoveItemExecute(clsConfigUDPCMI item)
    {
        return true;
    }
    protected override IEnumerable<clsConfigUDPCMI> GetCollection()
    {
        return _Cache.ConfigUDPCMIRead_Collect;
    }
    protected override SavableContent GetContentType()
    {
        return SavableContent.CMIUDP;
    }
    protected override void RemoveItemFromCache(clsConfigUDPCMI item)
    {
        // Removing from the observable collection triggers CollectionChanged, which refreshes
        // UdpReadItems.
        _Cache.ConfigUDPCMIRead_Collect.Remove(item);
    }

    #endregion CollectionMethodImplementations
    #endregion Functions
}
