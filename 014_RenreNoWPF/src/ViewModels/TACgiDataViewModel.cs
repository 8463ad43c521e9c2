/*
 * Holds the list of CMI CGI data configurations kept in the shared DevOpsCache and adds new
 * entries to it through a messenger request. Two views sit over the same cache collection:
 * CGIDataItems, the default collection view refreshed by the CollectionChanged handler, and
 * ItemView, built by the base class on the first navigation. Adding runs AddItem, then a request
 * message, then AddNewItemToCache and RefreshItemView. Removing only takes the entry out of the
 * cache. Saving writes nothing itself and only sends a saved notification for CMICGIDATA.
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
    public partial class TACgiDataViewModel : DevOpsCollectionViewModel<clsConfigCMICGIDATA>
    {
        /// <summary>
        /// Set by InitialiseViewModel so that later navigations skip building ItemView again.
        /// </summary>
        private bool _Initialised;

        /// <summary>
        /// Default view over the cache's data collection; CollectionChanged refreshes it after each
        /// change to that collection.
        /// </summary>
        [ObservableProperty]
        private ICollectionView? _CGIDataItems;

        /// <summary>
        /// Only ever set to true here, the first time the handler finds the collection non-empty.
        /// </summary>
        [ObservableProperty]
        private bool _HasContentToDisplay = false;

        /// <summary>
        ///  Constructor
        /// </summary>
        public TACgiDataViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger, IUnsavedContentStorage contentStorage) : base(cache, messageService, logger, contentStorage, true)
        {
            CGIDataItems = CollectionViewSource.GetDefaultView(_Cache.ConfigCGIRead_Collect_Data);
            TypeDescription = "cmi cgi data";

            // Subscribing to the cache collection means any add or remove, from this class or
            // elsewhere, updates the flag and the view.
            _Cache.ConfigCGIRead_Collect_Data.CollectionChanged += CollectionChanged;

            // Runs the handler once by hand with a Reset so that items already in the cache set
            // HasContentToDisplay before any real change event arrives.
            CollectionChanged(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
        }

        private void CollectionChanged(object? sender, NotifyCollectionChangedEventArgs e)
        {
            // For example, a count of 3 sets the flag to true, while a count of 0 leaves it as it
            // was.
            if (_Cache.ConfigCGIRead_Collect_Data.Count != 0)
                HasContentToDisplay = true;

            CGIDataItems?.Refresh();
        }

        /// <summary>
        /// The view model is being navigated to. Initialises it on the first navigation
        /// </summary>
        /// <param name="payload"></param>
        public override void OnNavigation(object? payload)
        {
            // The base handling runs on every navigation; the one-time setup below runs only on
            // the first.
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
            IEnumerable<clsConfigCMICGIDATA> items = GetCollection();

            // Set up view source 
            ItemView = CreateViewSource(items, "ID");

            _Initialised = true;
        }



        /// <summary>
        /// Prompt to add a new item
        /// </summary>
        protected override async Task AddItem()
        {
            // The finally block clears the flag whether the add finishes, returns early or throws.
            try
            {
                // A second add request that arrives while a prompt is still open is ignored.
                if (!_CurrentlyAddingItem)
                {
                    _CurrentlyAddingItem = true;

                    await AddNewCgiDataConfiguration();
                }
            }
            finally
            {
                _CurrentlyAddingItem = false;
            }
        }

        private async Task AddNewCgiDataConfiguration()
        {
            AddCmiCgiDataItemMessage message = new();
            // The response is read right after Send returns, so a recipient has to fill it in
            // synchronously.
            _ = _Messenger.Send(message);

            // No recipient answered, so the user is told with a toast instead of the add failing
            // silently.
            if (!message.HasReceivedResponse || message.Response is null)
            {
                await ShowToast("Received no response for message");
                return;
            }

            AddCmiCgiDataItemMessageResult response = message.Response;

            // A failure, a cancel or a missing item all end the add with no message.
            if (!response.Success || response.WasCancelled || response.AddedItem is null)
                return;

            clsConfigCMICGIDATA addedItem = response.AddedItem;

            // Adding to the cache raises CollectionChanged, which refreshes CGIDataItems; ItemView
            // is refreshed separately on the next line.
            await AddNewItemToCache(addedItem);

            RefreshItemView(true);
        }

        protected override async Task<bool> AddNewItemToCache(clsConfigCMICGIDATA item)
        {
            _Cache.ConfigCGIRead_Collect_Data.Add(item);

            // The add is synchronous, so the result is wrapped in a completed task and is always
            // true.
            return await Task.FromResult(true);
        }

        protected override Task<clsConfigCMICGIDATA> AddNewItemToCache(string identifier)
        {
            // Items can't be created from an identifier here; they come only from the add dialog's
            // response.
            throw new NotSupportedException();
        }

        protected override async Task SaveCurrentItem(clsConfigCMICGIDATA item)
        {
            // No item is written here; only a saved notification for CMICGIDATA is sent.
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

        protected override bool CanRemoveItemExecute(clsConfigCMICGIDATA item)
        {
            return true;
        }

        protected override IEnumerable<clsConfigCMICGIDATA> GetCollection()
        {
            // Returns the live cache collection rather than a copy, so ItemView follows later adds
            // and removes.
            return _Cache.ConfigCGIRead_Collect_Data;
        }

        protected override SavableContent GetContentType()
        {
            return SavableContent.CMICGIDATA;
        }

        protected override void RemoveItemFromCache(clsConfigCMICGIDATA item)
        {
            // Removing from the cache raises CollectionChanged, which refreshes CGIDataItems.
            _Cache.ConfigCGIRead_Collect_Data.Remove(item);
        }
    }
}
