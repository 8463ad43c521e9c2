/*
 * View model for editing Modbus master configurations held in the shared cache, together with each
 * master's read and write address lists. New masters and new addresses come from a request message
 * sent through the messenger, whose response is read straight after sending. The returned objects
 * are then put into the cache collection or into the current master's address lists. After every
 * change to a master's address lists, two flags saying whether read or write addresses exist are
 * recomputed so the view can react. The item view is built on first navigation, and saving only
 * sends a saved notification for this content type.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Data;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using SiMon_Common.Extensions;
using RenreNo.WPF.Enums;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;
#nullable disable

namespace RenreNo.WPF.ViewModels;

public partial class ModBusMasterViewModel : DevOpsCollectionViewModel<clsConfigNModBusMaster>
{
    #region private properties

    /// <summary>
    /// Backing lists for the combo-box views, each holding every value of its enum; they are never
    /// changed after construction.
    /// </summary>
    private readonly List<ModbusDataFormat> _DataFormats = Enum.GetValues<ModbusDataFormat>().ToList();
    private readonly List<ModbusDataType> _DataTypes = Enum.GetValues<ModbusDataType>().ToList();
    private readonly List<ModbusFunctionType> _FunctionTypes = Enum.GetValues<ModbusFunctionType>().ToList();
    /// <summary>
    /// Set once InitialiseViewModel has run, so later navigations do not rebuild the item view.
    /// </summary>
    private bool _Initialised;
    #endregion

    public ModBusMasterViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger, IUnsavedContentStorage contentStorage) : base(cache, messageService, logger, contentStorage, true)
    {
        TypeDescription = "modbus master";
        ModBusDataFormats = CollectionViewSource.GetDefaultView(_DataFormats);
        ModBusDataTypes = CollectionViewSource.GetDefaultView(_DataTypes);
        ModBusFunctionTypes = CollectionViewSource.GetDefaultView(_FunctionTypes);
    }

    #region observable properties

    /// <summary>
    /// Recomputed by UpdatePropertiesForCurrentItem after selection changes and after every add,
    /// duplicate or remove of addresses.
    /// </summary>
    [ObservableProperty]
    private bool _CurrentItemHasReadAddresses = false;

    [ObservableProperty]
    private bool _CurrentItemHasWriteAddresses = false;

    /// <summary>
    /// Selected read address; DuplicateReadAddress copies it, and CurrentItemChanged resets it to
    /// null whenever the selected master changes.
    /// </summary>
    [ObservableProperty]
    private clsConfigNModBusReadAddr _CurrentReadAddress = null;

    [ObservableProperty]
    private clsConfigNModBusWriteAddr _CurrentWriteAddress = null;

    #endregion

    #region public properties

    public ICollectionView ModBusDataFormats { get; }

    public ICollectionView ModBusDataTypes { get; }

    public ICollectionView ModBusFunctionTypes { get; }

    #endregion


    #region commands

    /// <summary>
    /// Asks a message recipient to let the user pick read addresses for the current master. The
    /// response is checked right after Send, so it must be supplied while Send runs. Only a missing
    /// response shows a toast; failure, cancellation or an empty result return silently, and only
    /// read-address objects in AddedItems are appended.
    /// </summary>
    [RelayCommand]
    private async Task AddNewReadAddress()
    {
        clsConfigNModBusMaster item = CurrentItem;
        if (item == null) return;

        AddModBusMasterAddressItemMessage requestMessage = new(item, ModbusAddressType.Read);
        _Messenger.Send(requestMessage);

        AddModBusMasterAddressItemMessageResult response = null;
        if (requestMessage.HasReceivedResponse) response = requestMessage.Response;
        if (response == null)
        {
            await _MessageService.SendToastMessage("Did not receive a valid response");
            return;
        }

        if (!response.Success) return;
        if (response.WasCancelled) return;

        IEnumerable<clsConfigNModBusReadAddr> readAddresses = response.AddedItems.OfType<clsConfigNModBusReadAddr>();
        if (!readAddresses.Any()) return;

        item.ReadAddrs.AddRange(readAddresses);
        UpdatePropertiesForCurrentItem(item);

        await Task.CompletedTask;
    }

    /// <summary>
    /// Same request flow as AddNewReadAddress, but asks for write addresses and keeps only
    /// write-address objects from AddedItems.
    /// </summary>
    [RelayCommand]
    private async Task AddNewWriteAddress()
    {
        clsConfigNModBusMaster item = CurrentItem;
        if (item == null) return;

        AddModBusMasterAddressItemMessage requestMessage = new(item, ModbusAddressType.Write);
        _Messenger.Send(requestMessage);

        AddModBusMasterAddressItemMessageResult response = null;
        if (requestMessage.HasReceivedResponse) response = requestMessage.Response;
        if (response == null)
        {
            await _MessageService.SendToastMessage("Did not receive a valid response");
            return;
        }

        if (!response.Success) return;
        if (response.WasCancelled) return;

        IEnumerable<clsConfigNModBusWriteAddr> readAddresses = response.AddedItems.OfType<clsConfigNModBusWriteAddr>();
        if (!readAddresses.Any()) return;

        item.WriteAddrs.AddRange(readAddresses);
        UpdatePropertiesForCurrentItem(item);

        await Task.CompletedTask;
    }

    /// <summary>
    /// Appends a new read address copied field by field from the selected one, prefixing "(Copy) "
    /// to DKNames; fields not listed in the initializer, such as DK, are not copied. Nothing
    /// happens without both a current master and a selected read address.
    /// </summary>
    [RelayCommand]
    private async Task DuplicateReadAddress()
    {
        clsConfigNModBusMaster item = CurrentItem;
        if (item == null) return;

        clsConfigNModBusReadAddr selectedAddress = CurrentReadAddress;
        if (selectedAddress == null) return;

        clsConfigNModBusReadAddr address = new()
        {
            CrossRegDataFormat = selectedAddress.CrossRegDataFormat,
            Cyclesinterval = selectedAddress.Cyclesinterval,
            DataType = selectedAddress.DataType,
            DKNames = "(Copy) " + selectedAddress.DKNames,
            Faktor = selectedAddress.Faktor,
            FuncType = selectedAddress.FuncType,
            NumberOfPoints = selectedAddress.NumberOfPoints,
            RefSName = selectedAddress.RefSName,
            RegDataFormat = selectedAddress.RegDataFormat,
            SlaveId = selectedAddress.SlaveId,
            StartAddress = selectedAddress.StartAddress,
        };

        item.ReadAddrs.Add(address);
        UpdatePropertiesForCurrentItem(item);

        await Task.CompletedTask;
    }

    /// <summary>
    /// Write-address counterpart of DuplicateReadAddress; it copies the listed fields and prefixes
    /// DKNames with "(Copy) ".
    /// </summary>
    [RelayCommand]
    private async Task DuplicateWriteAddress()
    {
        clsConfigNModBusMaster item = CurrentItem;
        if (item == null) return;

        clsConfigNModBusWriteAddr selectedAddress = CurrentWriteAddress;
        if (selectedAddress == null) return;

        clsConfigNModBusWriteAddr address = new()
        {
            CrossRegDataFormat = selectedAddress.CrossRegDataFormat,
            DataType = selectedAddress.DataType,
            DKNames = "(Copy) " + selectedAddress.DKNames,
            Faktor = selectedAddress.Faktor,
            FuncType = selectedAddress.FuncType,
            NumberOfPoints = selectedAddress.NumberOfPoints,
            RefSName = selectedAddress.RefSName,
            RegDataFormat = selectedAddress.RegDataFormat,
            SlaveId = selectedAddress.SlaveId,
            StartAddress = selectedAddress.StartAddress,
        };

        item.WriteAddrs.Add(address);
        UpdatePropertiesForCurrentItem(item);

        await Task.CompletedTask;
    }

    /// <summary>
    /// Takes the view's selected items as an untyped collection; null or non-enumerable input does
    /// nothing and entries of other types are ignored.
    /// </summary>
    [RelayCommand]
    private async Task RemoveSelectedReadAddresses(object itemCollection)
    {
        if (itemCollection == null) return;

        if (itemCollection is not IEnumerable enumerable) return;
        // ToList snapshots the selection, so the loop does not iterate the passed collection while
        // removals may change it.
        List<clsConfigNModBusReadAddr> addresses = enumerable.OfType<clsConfigNModBusReadAddr>().ToList();
        clsConfigNModBusMaster item = CurrentItem;

        if (item == null) return;

        foreach (clsConfigNModBusReadAddr address in addresses)
        {
            item.ReadAddrs.Remove(address);
        }

        UpdatePropertiesForCurrentItem(item);

        await Task.CompletedTask;
    }

    /// <summary>
    /// Write-address counterpart of RemoveSelectedReadAddresses, with the same handling of null,
    /// non-enumerable and mixed-type input.
    /// </summary>
    [RelayCommand]
    private async Task RemoveSelectedWriteAddresses(object itemCollection)
    {
        if (itemCollection == null) return;

        if (itemCollection is not IEnumerable enumerable) return;
        List<clsConfigNModBusWriteAddr> addresses = enumerable.OfType<clsConfigNModBusWriteAddr>().ToList();
        clsConfigNModBusMaster item = CurrentItem;

        if (item == null) return;

        foreach (clsConfigNModBusWriteAddr address in addresses)
        {
            item.WriteAddrs.Remove(address);
        }

        UpdatePropertiesForCurrentItem(item);

        await Task.CompletedTask;
    }
    #endregion



    /// <summary>
    /// The base handling runs on every navigation; only the first one builds the item view.
    /// </summary>
    public override void OnNavigation(object payload)
    {
        base.OnNavigation(payload);
        if (_Initialised) return;

        InitialiseViewModel();
    }

    /// <summary>
    /// The view wraps the same collection that AddNewItemToCache and RemoveItemFromCache change,
    /// passing "SName" as the property name.
    /// </summary>
    private void InitialiseViewModel()
    {
        IEnumerable<clsConfigNModBusMaster> itemCollection = GetCollection();

        ItemView = CreateViewSource(itemCollection, "SName");
        _Initialised = true;
    }

    /// <summary>
    /// Both address selections are cleared before the null check, so deselecting a master leaves no
    /// stale address selected; on null the two flags keep their previous values.
    /// </summary>
    protected override async Task CurrentItemChanged(clsConfigNModBusMaster value)
    {
        await base.CurrentItemChanged(value);
        CurrentReadAddress = null;
        CurrentWriteAddress = null;

        if (value == null) return;
        UpdatePropertiesForCurrentItem(value);
        SetDKObjForCurrentItem(value);
    }

    /// <summary>
    /// For example, a master with three read addresses and none to write gives
    /// CurrentItemHasReadAddresses true and CurrentItemHasWriteAddresses false.
    /// </summary>
    private void UpdatePropertiesForCurrentItem(clsConfigNModBusMaster item)
    {
        CurrentItemHasReadAddresses = item.ReadAddrs.Count > 0;
        CurrentItemHasWriteAddresses = item.WriteAddrs.Count > 0;
    }

    /// <summary>
    /// Links only read addresses whose DK is still unset, using DKNames as the key into
    /// Cache.NewDKCacheDictionary; when no entry matches, DK stays null.
    /// </summary>
    private void SetDKObjForCurrentItem(clsConfigNModBusMaster item)
    {
        foreach (clsConfigNModBusReadAddr addr in item.ReadAddrs)
        {
            if (addr.DK != null) continue;

            string dkName = addr.DKNames;
            if (!Cache.NewDKCacheDictionary.TryGetValue(dkName, out clsDataKonfig nObj)) continue;
            addr.DK = nObj;
        }
    }

    /// <summary>
    /// A call arriving while _CurrentlyAddingItem is set returns without adding anything; the
    /// finally block clears the flag even if adding throws.
    /// </summary>
    protected override async Task AddItem()
    {
        try
        {
            if (_CurrentlyAddingItem) return;
            _CurrentlyAddingItem = true;

            await AddNewModBusConfiguration();

        }
        finally
        {
            _CurrentlyAddingItem = false;
        }
    }

    /// <summary>
    /// Same request-response pattern as the address commands. A missing response shows a toast,
    /// while failure, cancellation or a null AddedItem end silently; otherwise the master goes into
    /// the cache and the view is refreshed.
    /// </summary>
    private async Task AddNewModBusConfiguration()
    {
        AddModBusMasterItemMessage message = new();
        _Messenger.Send(message);

        AddModBusMasterItemMessageResult response = null;

        if (message.HasReceivedResponse) response = message.Response;
        if (response == null)
        {
            await ShowToast("Received no response for message");
            return;
        }

        if (!response.Success || response.WasCancelled) return;

        clsConfigNModBusMaster addedItem = response.AddedItem;
        if (addedItem == null) return;

        await AddNewItemToCache(addedItem);
        RefreshItemView(true);
    }

    #region overriden methods

    /// <summary>
    /// Adds straight to the cache collection and always reports success.
    /// </summary>
    protected override async Task<bool> AddNewItemToCache(clsConfigNModBusMaster item)
    {
        _Cache.ConfigNModBusMaster_Collect.Add(item);
        return await Task.FromResult(true);
    }

    /// <summary>
    /// The identifier overload never creates anything and always yields null.
    /// </summary>
    protected override Task<clsConfigNModBusMaster> AddNewItemToCache(string identifier)
    {
        return Task.FromResult<clsConfigNModBusMaster>(null);
    }

    /// <summary>
    /// Writes nothing itself; it only announces that IO_ModBusMaster content was saved, ignoring
    /// the item. SaveAllItems sends the same notification.
    /// </summary>
    protected override async Task SaveCurrentItem(clsConfigNModBusMaster item)
    {
        await _MessageService.SendItemsHaveBeenSavedMessage(GetContentType(), null, false);
    }

    protected override async Task SaveAllItems()
    {
        await _MessageService.SendItemsHaveBeenSavedMessage(GetContentType(), null, false);
    }


    /// <summary>
    /// Adding and removing masters are always enabled, whatever the item.
    /// </summary>
    protected override bool CanAddNewItemExecute() => true;
    protected override bool CanRemoveItemExecute(clsConfigNModBusMaster item) => true;

    protected override IEnumerable<clsConfigNModBusMaster> GetCollection()
    {
        return _Cache.ConfigNModBusMaster_Collect;
    }

    protected override SavableContent GetContentType()
    {
        return SavableContent.IO_ModBusMaster;
    }

    /// <summary>
    /// Removes from the same collection the item view wraps, so the removed master leaves the view
    /// too.
    /// </summary>
    protected override void RemoveItemFromCache(clsConfigNModBusMaster item)
    {
        _Cache.ConfigNModBusMaster_Collect.Remove(item);
    }
    #endregion
}
