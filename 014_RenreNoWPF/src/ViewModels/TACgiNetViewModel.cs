/*
 * Holds the list of CMI CGI net configurations in the shared DevOpsCache and follows the same
 * pattern as the CGI data list. CGINetItems is the default view over the cache collection and is
 * refreshed on every change. ItemView is built once, on the first navigation. New entries come
 * from an add-item request sent over the messenger, whose response carries the entry built in the
 * add dialog. Removing only changes the cache, and saving only sends a saved notification for
 * CMICGINET.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows.Data;

namespace RenreNo.WPF.ViewModels
{
    public partial class TACgiNetViewModel : DevOpsCollectionViewModel<clsConfigCMICGINET>
    {
        /// <summary>
        /// Becomes true after the first navigation builds ItemView, so later navigations reuse that
        /// view.
        /// </summary>
        private bool _Initialised;

        /// <summary>
        /// Default collection view over the net collection; the change handler refreshes it.
        /// </summary>
        [ObservableProperty]
        private ICollectionView? _CGINetItems;

        /// <summary>
        /// Turns true the first time the net collection is seen with items and is never cleared in
        /// this class.
        /// </summary>
        [ObservableProperty]
        private bool _HasContentToDisplay = false;

        /// <summary>
        ///  Constructor
        /// </summary>
        public TACgiNetViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger, IUnsavedContentStorage contentStorage) : base(cache, messageService, logger, contentStorage, true)
        {
            CGINetItems = CollectionViewSource.GetDefaultView(_Cache.ConfigCGIRead_Collect_Net);
            TypeDescription = "cmi cgi net";

            // Any later change to the cache collection, from here or from other code, goes through
            // the handler.
            _Cache.ConfigCGIRead_Collect_Net.CollectionChanged += CollectionChanged;

            // A synthetic Reset runs the handler once so that entries already loaded set the flag
            // at construction.
            CollectionChanged(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
        }

        private void CollectionChanged(object? sender, NotifyCollectionChangedEventArgs e)
        {
            // For example, two entries set the flag to true, while an empty collection leaves it
            // unchanged.
            if (_Cache.ConfigCGIRead_Collect_Net.Count != 0)
                HasContentToDisplay = true;

            CGINetItems?.Refresh();
        }

        /// <summary>
        /// The view model is being navigated to. Initialises it on the first navigation
        /// </summary>
        /// <param name="payload"></param>
        public override void OnNavigation(object? payload)
        {
            // Base navigation handling always runs first; the early return only skips the one-time
            // setup.
            base.OnNavigation(payload);

            if (_Initialised)
                return;

            InitialiseViewModel();
        }

        /// <summary>
        /// Initialise the view model
        /// </summary>
        private void InitialiseViewModel()
        {
            // Object array of items 
            IEnumerable<clsConfigCMICGINET> items = GetCollection();

            // Set up view source 
            ItemView = CreateViewSource(items, "ID");

            _Initialised = true;
        }



        /// <summary>
        /// Prompt to add a new item
        /// </summary>
        protected override async Task AddItem()
        {
            // The finally block releases the guard even if the dialog request throws.
            try
            {
                // Prevents a second add prompt from opening while one is still pending.
                if (!_CurrentlyAddingItem)
                {
                    _CurrentlyAddingItem = true;

                    await AddNewCgiNetConfiguration();
                }
            }
            finally
            {
                _CurrentlyAddingItem = false;
            }
        }

        private async Task AddNewCgiNetConfiguration()
        {
            AddCmiCgiNetItemMessage message = new();
            // Send returns the message itself; the response is checked straight afterwards, so it
            // must be set during Send.
            _ = _Messenger.Send(message);

            // If no recipient filled in a response, the user gets a toast.
            if (!message.HasReceivedResponse || message.Response is null)
            {
                await ShowToast("Received no response for message");
                return;
            }

            AddCmiCgiNetItemMessageResult response = message.Response;

            // A cancelled, failed or empty result ends here without adding anything.
            if (!response.Success || response.WasCancelled || response.AddedItem is null)
                return;

            clsConfigCMICGINET addedItem = response.AddedItem;

            await AddNewItemToCache(addedItem);

            // Adding to the cache already refreshed CGINetItems through the change handler; this
            // refreshes ItemView as well.
            RefreshItemView(true);
        }

        protected override async Task<bool> AddNewItemToCache(clsConfigCMICGINET item)
        {
            _Cache.ConfigCGIRead_Collect_Net.Add(item);

            // Completes synchronously and always reports success.
            return await Task.FromResult(true);
        }

        protected override Task<clsConfigCMICGINET> AddNewItemToCache(string identifier)
        {
            // Net entries can only be added as complete objects, so the identifier overload always
            // throws.
            throw new NotSupportedException();
        }

        protected override async Task SaveCurrentItem(clsConfigCMICGINET item)
        {
            // Nothing is persisted here; only a saved notification for CMICGINET is sent.
            await _MessageService.SendItemsHaveBeenSavedMessage(GetContentType(), null, false);
        }

        protected override async Task SaveAllItems()
        {
            await _MessageService.SendItemsHaveBeenSavedMessage(GetContentType(), null, false);
        }

        protected override bool CanAddNewItemExecute()
        {
            return true;
        }

        protected override bool CanRemoveItemExecute(clsConfigCMICGINET item)
        {
            return true;
        }

        protected override IEnumerable<clsConfigCMICGINET> GetCollection()
        {
            // Hands out the cache's own collection, so ItemView stays bound to live data.
            return _Cache.ConfigCGIRead_Collect_Net;
        }

        protected override SavableContent GetContentType()
        {
            return SavableContent.CMICGINET;
        }

        protected override void RemoveItemFromCache(clsConfigCMICGINET item)
        {
            // The removal raises CollectionChanged, which refreshes CGINetItems.
            _Cache.ConfigCGIRead_Collect_Net.Remove(item);
        }
    }
}
