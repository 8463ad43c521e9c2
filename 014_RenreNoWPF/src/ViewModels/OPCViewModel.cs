/*
 * Edits the OPC client configurations held in the shared cache, together with the read and write
 * address lists of the selected client. The first navigation builds a sorted item view. After
 * that, each selection change clears the address selection and recomputes the two has-addresses
 * flags. New clients and new addresses come from request messages sent through the messenger. A
 * handler must fill in the response before Send returns, and only successful, non-cancelled
 * responses change the cache or the lists. Every command that alters an address list then calls
 * UpdatePropertiesForCurrentItem, so the flags stay in step with the lists.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using SiMon_Common.Enums;
using SiMon_Common.Extensions;
using RenreNo.WPF.Enums;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.ViewModels
{
    public partial class OPCViewModel : DevOpsCollectionViewModel<clsConfigOPCClient>
    {
        /// <summary>
        /// Set once the item view has been built, so later navigations reuse the existing view
        /// instead of recreating it.
        /// </summary>
        private bool _Initialised;

        public OPCViewModel(                
                DevOpsCache cache,
                IMessageService messageService,
                ILogger logger,
                IUnsavedContentStorage contentStorage
            ) : base(cache, messageService, logger, contentStorage, true)
        {
            TypeDescription = "opc";
        }

        public override void OnNavigation(object payload)
        {
            // The base handling runs on every navigation; only the view setup below is limited to
            // the first one.
            base.OnNavigation(payload);

            if (_Initialised)
                return;

            InitialiseViewModel();
        }

        private void InitialiseViewModel()
        {
            var items = GetCollection();

            // The view is sorted by client name and wraps the live cache collection, so clients
            // added to the cache appear after a refresh.
            ItemView = CreateViewSource(items, nameof(clsConfigOPCClient.SName));

            _Initialised = true;
        }

        [ObservableProperty]
        private bool _CurrentItemHasReadAddresses;

        [ObservableProperty]
        private bool _CurrentItemHasWriteAddresses;

        [ObservableProperty]
        private clsConfigOPCClientItem? _CurrentReadAddress;

        [ObservableProperty]
        private clsConfigOPCClientItem? _CurrentWriteAddress;

        protected override async Task CurrentItemChanged(clsConfigOPCClient value)
        {
            await base.CurrentItemChanged(value);

            // The selected addresses belong to the previous client, so they are cleared even when
            // the new selection is null.
            CurrentReadAddress = null;
            CurrentWriteAddress = null;

            if (value == null)
                return;

            UpdatePropertiesForCurrentItem(value);
        }

        private void UpdatePropertiesForCurrentItem(clsConfigOPCClient item)
        {
            // These flags must be recomputed after any change to ReadAddrs or WriteAddrs; for
            // example, a client with 0 read and 2 write addresses gives false and true.
            CurrentItemHasReadAddresses = item.ReadAddrs.Count > 0;
            CurrentItemHasWriteAddresses = item.WriteAddrs.Count > 0;
        }

        protected override async Task AddItem()
        {
            try
            {
                // A second add request that arrives while the first is still running returns at
                // once, and the finally block clears the flag even if the add throws.
                if (_CurrentlyAddingItem)
                    return;
                else
                    _CurrentlyAddingItem = true;

                await AddNewOPCClientConfiguration();
            }
            finally
            {
                _CurrentlyAddingItem = false;
            }
        }

        private async Task AddNewOPCClientConfiguration()
        {
            var message = new AddOPCClientItemMessage();
            // Send is synchronous, so the recipient must set the response during this call;
            // otherwise HasReceivedResponse is still false below.
            _Messenger.Send(message);

            if (!message.HasReceivedResponse || message.Response == null)
            {
                await ShowToast("Received no response for message");

                return;
            }    

            var response = message.Response;
            // A failed or cancelled response, or one without an item, ends here without any toast.
            if (!response.Success || response.WasCancelled || response.AddedItem == null)
                return;

            var addedItem = response.AddedItem;

            await AddNewItemToCache(addedItem);

            // The view is refreshed so that the newly cached client appears in the sorted list.
            RefreshItemView(true);
        }

        protected override async  Task<bool> AddNewItemToCache(clsConfigOPCClient item)
        {
            _Cache.ConfigOPCClient_Collect.Add(item);

            // Adding to the list cannot report failure here, so the result is always true.
            return await Task.FromResult(true);
        }

        [RelayCommand]
        private async Task AddNewReadAddress()
        {
            var item = CurrentItem;
            if (item == null)
                return;

            // The request carries the current client and says whether read or write addresses are
            // wanted; an empty result means there is nothing to add.
            var addresses = await AddNewAddresses<clsConfigOPCClientItem>(OPCAddressType.Read);
           
            if (!addresses.Any())
                return;

            item.ReadAddrs.AddRange(addresses);
            UpdatePropertiesForCurrentItem(item);

            await Task.CompletedTask;
        }

        [RelayCommand]
        private async Task AddNewWriteAddress()
        {
            var item = CurrentItem;
            if (item == null)
                return;

            var addresses = await AddNewAddresses<clsConfigOPCClientItem>(OPCAddressType.Write);

            if (!addresses.Any())
                return;

            item.WriteAddrs.AddRange(addresses);
            UpdatePropertiesForCurrentItem(item);

            await Task.CompletedTask;
        }

        private async Task<IEnumerable<T>> AddNewAddresses<T>(OPCAddressType addressType)
        {
            var item = CurrentItem;
            // Every early exit returns an empty sequence rather than null, so callers can call
            // Any() on the result directly.
            if (item == null)
                return [];

            var requestMessage 
                = new AddOPCClientAddressItemMessage(item, addressType);

            _Messenger.Send(requestMessage);

            if (!requestMessage.HasReceivedResponse || requestMessage.Response == null)
            {
                await _MessageService.SendToastMessage("Did not receive a valid response");

                return [];
            }

            var response = requestMessage.Response;
            if (!response.Success || response.WasCancelled)
                return [];

            // OfType drops any returned items that are not of type T, so mismatched entries are
            // skipped instead of throwing.
            return response.AddedItems.OfType<T>();
        }

        [RelayCommand]
        private async Task DuplicateReadAddress()
        {
            var item = CurrentItem;
            if (item == null)
                return;

            var selectedAddress = CurrentReadAddress;
            if (selectedAddress == null)
                return;

            // Only these four properties are copied, and every other property of the copy keeps
            // its constructor default. The name prefix marks the copy; for example, "Temp" becomes
            // "(Copy) Temp".
            var address = new clsConfigOPCClientItem()
            {
                Faktor = selectedAddress.Faktor,
                RefSName = selectedAddress.RefSName,
                DKName = "(Copy) " + selectedAddress.DKName,
                NodeID = selectedAddress.NodeID,
            };

            item.ReadAddrs.Add(address);

            UpdatePropertiesForCurrentItem(item);

            await Task.CompletedTask;
        }

        [RelayCommand]
        private async Task DuplicateWriteAddress()
        {
            var item = CurrentItem;
            if (item == null)
                return;

            var selectedAddress = CurrentWriteAddress;
            if (selectedAddress == null)
                return;

            // This makes the same four-property copy as for read addresses, but adds it to the
            // write list.
            var address = new clsConfigOPCClientItem()
            {
                Faktor = selectedAddress.Faktor,
                RefSName = selectedAddress.RefSName,
                DKName = "(Copy) " + selectedAddress.DKName,
                NodeID = selectedAddress.NodeID,
            };

            item.WriteAddrs.Add(address);

            UpdatePropertiesForCurrentItem(item);

            await Task.CompletedTask;
        }

        [RelayCommand]
        private async Task RemoveSelectedReadAddresses(object itemCollection)
        {
            if (itemCollection == null)
                return;

            // The parameter arrives untyped from the view, and anything that is not enumerable is
            // ignored.
            var collection = itemCollection as System.Collections.IEnumerable;
            if (collection == null)
                return;

            // ToList takes a snapshot before anything is removed, so removing from ReadAddrs does
            // not change the sequence being iterated if the passed collection reflects that list.
            // Entries that are not addresses are filtered out.
            var addresses = collection.OfType<clsConfigOPCClientItem>().ToList();
            
            var item = CurrentItem;
            if (item == null)
                return;

            foreach (var address in addresses)
            {
                // Remove ignores addresses that are not in the list, so a stale selection leaves
                // the list unchanged.
                item.ReadAddrs.Remove(address);
            }

            UpdatePropertiesForCurrentItem(item);

            await Task.CompletedTask;
        }

        [RelayCommand]
        private async Task RemoveSelectedWriteAddresses(object itemCollection)
        {
            if (itemCollection == null)
                return;

            var collection = itemCollection as System.Collections.IEnumerable;
            if (collection == null)
                return;

            // The selection is snapshotted and filtered as in the read case, and the write list is
            // changed instead.
            var addresses = collection.OfType<clsConfigOPCClientItem>().ToList();

            var item = CurrentItem;
            if (item == null)
                return;

            foreach (var address in addresses)
            {
                item.WriteAddrs.Remove(address);
            }

            UpdatePropertiesForCurrentItem(item);

            await Task.CompletedTask;
        }

        protected override async Task SaveCurrentItem(clsConfigOPCClient item)
        {
            // Both save paths only announce, through the message service, that OPC client content
            // has been saved.
            await _MessageService.SendItemsHaveBeenSavedMessage(GetContentType());
        }

        protected override async Task SaveAllItems()
        {
            await _MessageService.SendItemsHaveBeenSavedMessage(GetContentType());
        }

        /// <summary>
        /// Adding and removing clients are always allowed in this view model.
        /// </summary>
        protected override bool CanAddNewItemExecute()
        {
            return true;
        }

        protected override bool CanRemoveItemExecute(clsConfigOPCClient item)
        {
            return true;
        }

        protected override IEnumerable<clsConfigOPCClient> GetCollection()
        {
            return _Cache.ConfigOPCClient_Collect;
        }

        protected override SavableContent GetContentType()
        {
            return SavableContent.OPCClients;
        }

        protected override void RemoveItemFromCache(clsConfigOPCClient item)
        {
            _Cache.ConfigOPCClient_Collect.Remove(item);
        }

        protected override async Task<clsConfigOPCClient> AddNewItemToCache(string identifier)
        {
            // This builds a blank client with the given identifier and returns it only if the
            // cache add reports success; otherwise it returns null.
            var item = new clsConfigOPCClient();
            item.SetIdentifier(identifier);
            return await AddNewItemToCache(item) ? item : null;
        }
    }
}
