/*
 * Edits the cached Beckhoff network configurations. The item list is built from the cache on the
 * first navigation only. Whenever the selected network changes, its read and write blocks are
 * copied into two plain lists that are shown through collection views. New networks and new
 * addresses come from request messages, and their replies are read straight after Send. The
 * duplicate and remove commands change the selected network's block lists directly. Every change
 * is followed by UpdatePropertiesForCurrentItem, which copies the blocks again, refreshes the
 * views and recomputes the has-block flags.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using RenreNo.WPF.Enums;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;
using SiMon_Classes;
using System.Collections;
using System.ComponentModel;
using System.Windows.Data;

namespace RenreNo.WPF.ViewModels
{
    public partial class BeckhoffViewModel : DevOpsCollectionViewModel<clsConfigBeckhoffNet>
    {
        /// <summary>
        /// Every value of the device enum, exposed through the DeviceTypes view.
        /// </summary>
        private readonly List<clsConfigBeckhoffBlock.eBeckhoffDevices> _DeviceTypes = [.. Enum.GetValues<clsConfigBeckhoffBlock.eBeckhoffDevices>()];
        /// <summary>
        /// These lists back CurrentReadBlocks and CurrentWriteBlocks. A List raises no change
        /// notifications, so every change must be followed by a Refresh of the matching view, or
        /// the UI keeps showing the old rows.
        /// </summary>
        private readonly List<clsConfigBeckhoffReadBlock> _CurrentReadBlocks = [];
        private readonly List<clsConfigBeckhoffWriteBlock> _CurrentWriteBlocks = [];
        /// <summary>
        /// Set by InitialiseViewModel so the item view is built on the first navigation only and
        /// reused on later ones.
        /// </summary>
        private bool _Initialised = false;


        /// <summary>
        /// Set from the selected network's block counts: for example, 3 read blocks and 0 write
        /// blocks give true and false.
        /// </summary>
        [ObservableProperty]
        private bool _CurrentItemHasReadBlock;
        [ObservableProperty]
        private bool _CurrentItemHasWriteBlock;
        [ObservableProperty]
        private clsConfigBeckhoffReadBlock? _CurrentReadBlock;
        [ObservableProperty]
        private clsConfigBeckhoffWriteBlock? _CurrentWriteBlock;

        /// <summary>
        /// The views are created once, over the fields above, so those lists must only ever be
        /// cleared and refilled, never replaced, or the views would keep showing the old instances.
        /// </summary>
        public ICollectionView DeviceTypes { get; }
        public ICollectionView CurrentReadBlocks { get; }
        public ICollectionView CurrentWriteBlocks { get; }



        public BeckhoffViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger, IUnsavedContentStorage contentStorage) : base(cache, messageService, logger,contentStorage, true)
        {
            TypeDescription = "beckhoff";
            DeviceTypes = CollectionViewSource.GetDefaultView(_DeviceTypes);
            CurrentReadBlocks = CollectionViewSource.GetDefaultView(_CurrentReadBlocks);
            CurrentWriteBlocks = CollectionViewSource.GetDefaultView(_CurrentWriteBlocks);
        }

        public override void OnNavigation(object? payload)
        {
            base.OnNavigation(payload);
            // The base navigation handling runs on every call, while the item view is set up only
            // on the first.
            if (_Initialised) return;
            InitialiseViewModel();
        }


        private void InitialiseViewModel()
        {
            var items = GetCollection();
            ItemView = CreateViewSource(items, nameof(clsConfigBeckhoffNet.sName));
            _Initialised = true;
        }


        protected override async Task CurrentItemChanged(clsConfigBeckhoffNet? value)
        {
            await base.CurrentItemChanged(value);
            // Selections are cleared before the lists, so no selected block is left pointing at a
            // row that is no longer shown; with a null item, the views stay empty.
            CurrentReadBlock = null;
            CurrentWriteBlock = null;
            _CurrentReadBlocks.Clear();
            _CurrentWriteBlocks.Clear();           
            CurrentReadBlocks.Refresh();
            CurrentWriteBlocks.Refresh();
            if (value is null) return;
            UpdatePropertiesForCurrentItem(value);
        }

        /// <summary>
        /// The network's own ReadBlock and WriteBlock lists stay the source of truth; the copies
        /// made here are only for display.
        /// </summary>
        private void UpdatePropertiesForCurrentItem(clsConfigBeckhoffNet item)
        {
            _CurrentReadBlocks.Clear();
            _CurrentWriteBlocks.Clear();
            _CurrentReadBlocks.AddRange(item.ReadBlock);
            _CurrentWriteBlocks.AddRange(item.WriteBlock);
            CurrentReadBlocks.Refresh();
            CurrentWriteBlocks.Refresh();
            CurrentItemHasReadBlock = item.ReadBlock.Count > 0;
            CurrentItemHasWriteBlock = item.WriteBlock.Count > 0;
        }


        protected override async Task AddItem()
        {
            try
            {
                // Blocks a second add while one is running; the finally block resets the flag even
                // when AddNewConfiguration throws.
                if (_CurrentlyAddingItem) return;
                _CurrentlyAddingItem = true;
                await AddNewConfiguration();
            }
            finally
            {
                _CurrentlyAddingItem = false;
            }
        }

        private async Task AddNewConfiguration()
        {
            //send message to add new item
            var message = new AddBeckhoffInstanceMessage();
            _Messenger.Send(message);
            // The reply is checked right after Send, so only a recipient that answers during the
            // Send call counts. Otherwise a toast is shown and nothing is added; a failed or
            // cancelled reply also adds nothing.
            if(!message.HasReceivedResponse || message.Response is not AddBeckhoffInstanceMessageResult response)
            {
                await ShowToast("Received no response for message");
                return;
            }

            //check if something has been added
            if(!response.Success || response.WasCancelled || response.AddedItem is not clsConfigBeckhoffNet addedItem) return;

            //add new item
            await AddNewItemToCache(addedItem);

            //use new item
            RefreshItemView(true);
        }





        /// <summary>
        /// Adds straight to the cache collection and reports true in every case.
        /// </summary>
        protected override async Task<bool> AddNewItemToCache(clsConfigBeckhoffNet item)
        {
            _Cache.ConfigBeckhoff_Collect.Add(item);
            return await Task.FromResult(true);
        }

        [RelayCommand]
        private async Task AddNewReadAddress()
        {
            if (CurrentItem is not clsConfigBeckhoffNet item) return;
            var addresses = await AddNewAddresses<clsConfigBeckhoffReadBlock>(BeckhoffAddressType.Read);           
            // Nothing changes on the network unless the reply produced at least one block of the
            // requested type.
            if (!addresses.Any()) return;
            item.ReadBlock.AddRange(addresses);
            UpdatePropertiesForCurrentItem(item);
        }
        [RelayCommand]
        private async Task AddNewWriteAddress()
        {
            if (CurrentItem is not clsConfigBeckhoffNet item) return;
            var addresses = await AddNewAddresses<clsConfigBeckhoffWriteBlock>(BeckhoffAddressType.Write);     
            if (!addresses.Any()) return;
            item.WriteBlock.AddRange(addresses);
            UpdatePropertiesForCurrentItem(item);
        }


        /// <summary>
        /// Shared by both add-address commands: it sends the current network and the address type.
        /// It returns an empty sequence when there is no current network, when no valid reply
        /// arrives (after a toast), or when the request failed or was cancelled. OfType&lt;T&gt;
        /// keeps only blocks of the requested type, so any of the other type in the reply are
        /// dropped.
        /// </summary>
        private async Task<IEnumerable<T>> AddNewAddresses<T>(BeckhoffAddressType addressType)
        {          
            if (CurrentItem is not clsConfigBeckhoffNet item) return [];
            var requestMessage = new AddBeckhoffInstanceAddressItemMessage(item,addressType);
            _Messenger.Send(requestMessage);
            if (!requestMessage.HasReceivedResponse
                || requestMessage.Response is not AddBeckhoffInstanceAddressItemMessageResult response)
            {
                await _MessageService.SendToastMessage("Did not receive a valid response");
                return [];
            }
            if (!response.Success || response.WasCancelled) return [];
            return response.AddedItems.OfType<T>();         
        }


        [RelayCommand]
        private async Task DuplicateReadAddress()
        {
            if (CurrentItem is not clsConfigBeckhoffNet item) return;
            if (CurrentReadBlock is not clsConfigBeckhoffReadBlock selectedAddress) return;
            // Copies the five listed fields into a new block and prefixes RefDK, so "Temp1"
            // becomes "(Copy) Temp1". The copy goes to the end of the list, not next to the
            // original.
            var newReadBlock = new clsConfigBeckhoffReadBlock
            {
                BeckhoffDevice = selectedAddress.BeckhoffDevice,
                BType = selectedAddress.BType,
                Offset = selectedAddress.Offset,
                RefDK = $"(Copy) {selectedAddress.RefDK}",
                RefBeckhoffNet = selectedAddress.RefBeckhoffNet,
            };
            item.ReadBlock.Add(newReadBlock);
            UpdatePropertiesForCurrentItem(item);
            await Task.CompletedTask;
        }
        [RelayCommand]
        private async Task DuplicateWriteAddress()
        {
            if (CurrentItem is not clsConfigBeckhoffNet item) return;
            if (CurrentWriteBlock is not clsConfigBeckhoffWriteBlock selectedAddress) return;
            // Builds the same field-by-field copy as DuplicateReadAddress, but for the write list.
            var newWriteBlock = new clsConfigBeckhoffWriteBlock
            {
                BeckhoffDevice = selectedAddress.BeckhoffDevice,
                BType = selectedAddress.BType,
                Offset = selectedAddress.Offset,
                RefDK = $"(Copy) {selectedAddress.RefDK}",
                RefBeckhoffNet = selectedAddress.RefBeckhoffNet,
            };
            item.WriteBlock.Add(newWriteBlock);
            UpdatePropertiesForCurrentItem(item);
            await Task.CompletedTask;
        }


        [RelayCommand]
        private async Task RemoveSelectedReadAddresses(object? itemCollection)
        {
            // A parameter that isn't enumerable is ignored, and entries that aren't read blocks
            // are filtered out.
            if (itemCollection is not IEnumerable enumerable) return;
            // The entries are copied into a list before any removal, so the loop runs over a fixed
            // set.
            var addresses = enumerable.OfType<clsConfigBeckhoffReadBlock>().ToList();
            if (CurrentItem is not clsConfigBeckhoffNet item) return;
            foreach (var address in addresses)
            {
                item.ReadBlock.Remove(address);
            }
            UpdatePropertiesForCurrentItem(item);
            await Task.CompletedTask;
        }
        [RelayCommand]
        private async Task RemoveSelectedWriteAddresses(object? itemCollection)
        {
            if (itemCollection is not IEnumerable enumerable) return;
            // Same filtering and snapshot as in RemoveSelectedReadAddresses, applied to write
            // blocks.
            var addresses = enumerable.OfType<clsConfigBeckhoffWriteBlock>().ToList();
            if (CurrentItem is not clsConfigBeckhoffNet item) return;
            foreach (var address in addresses)
            {
                item.WriteBlock.Remove(address);
            }
            UpdatePropertiesForCurrentItem(item);
            await Task.CompletedTask;
        }


        protected override async Task SaveCurrentItem(clsConfigBeckhoffNet item)
        {
            // Both save paths send the same saved notification for the Beckhoff content type,
            // whichever item is passed.
            await _MessageService.SendItemsHaveBeenSavedMessage(GetContentType());
        }

        protected override async Task SaveAllItems()
        {
            await _MessageService.SendItemsHaveBeenSavedMessage(GetContentType());
        }

        protected override bool CanAddNewItemExecute()
        {
            // Adding and removing networks are allowed in every state.
            return true;
        }

        protected override bool CanRemoveItemExecute(clsConfigBeckhoffNet? item)
        {
            return true;
        }


        protected override IEnumerable<clsConfigBeckhoffNet> GetCollection()
        {
            return _Cache.ConfigBeckhoff_Collect;
        }


        protected override SavableContent GetContentType()
        {
            return SavableContent.Beckhoff;
        }

        protected override void RemoveItemFromCache(clsConfigBeckhoffNet item)
        {
            _Cache.ConfigBeckhoff_Collect.Remove(item);
        }

        protected override async Task<clsConfigBeckhoffNet> AddNewItemToCache(string identifier)
        {
            // Creates a network carrying the identifier and adds it through the overload above;
            // because that overload returns true, the new item is returned.
            var item = new clsConfigBeckhoffNet();
            item.SetIdentifier(identifier);
            return await AddNewItemToCache(item) ? item : null;
        }
    }
}
