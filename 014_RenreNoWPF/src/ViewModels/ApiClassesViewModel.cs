/*
 * View model that lists the API classes held in the cache and edits the body text of one class at
 * a time. The constructor builds ItemView over the cache collection. SetItemValues fills
 * CurrentEditorText for an item, and it prefers unsaved text kept in the content storage over the
 * stored ClassBody. Each edit made through CurrentEditorText is written back to that storage under
 * the key "Text". RevertItemChanges works on that same key, and the save command persists the API
 * class data through the save data service.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;
using RenreNo.WPF.Services;
using SiMon_Common.Models;

namespace RenreNo.WPF.ViewModels
{
    public partial class ApiClassesViewModel: DevOpsCollectionViewModel<clsConfigApiClass>
    {
        /// <summary>
        /// Service that writes cached data; SaveAPIClasses asks it to save only the API class data.
        /// </summary>
        private DevOpsSaveDataService _SaveDataService;
        private IDevOpsWebsocketSender _WebsocketSender;

        private string _CurrentEditorText = "";

        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        // CONSTRUCTORS
        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        #region CONSTRUCTORS

        public ApiClassesViewModel(DevOpsCache cache, 
                                   IMessageService messageService, 
                                   ILogger logger,
                                   IUnsavedContentStorage contentStorage,
                                   DevOpsSaveDataService saveDataService,
                                   IDevOpsWebsocketSender websocketSender
            ): base(cache, messageService, logger, contentStorage, true)
        {
            _SaveDataService = saveDataService;
            _WebsocketSender = websocketSender;
            TypeDescription = "api class";

            // Builds the bound list over the cache's API class collection and passes ClassName as
            // the property name to CreateViewSource.
            ItemView = CreateViewSource(GetCollection(), "ClassName");
            _WebsocketSender = websocketSender;
        }

        #endregion


        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        // COMMANDS
        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        #region COMMANDS
        [RelayCommand]
        async Task SaveAPIClasses()
        {
            // The [RelayCommand] attribute makes the CommunityToolkit generator expose this method
            // as SaveAPIClassesCommand. The list holds one save type, so only API classes are
            // written, not the other kinds of host data.
            List<DevOpsSaveType> saveTypes = new()
            {
                DevOpsSaveType.REST_API_Classes
            };

            // Default arguments; no save option is set for this call.
            SaveHostDataArguments args = new();
            await _SaveDataService.SaveSelection(saveTypes, args);
        }
        #endregion


        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        // PROPERTIES
        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        #region PROPERTIES

        public string CurrentEditorText
        {
            get => _CurrentEditorText;
            set
            {
                // The value is recorded as unsaved content only when an item is current and
                // _CurrentlyChangingItem is false. Otherwise the assignment just updates the field
                // and notifies bindings.
                if (!_CurrentlyChangingItem && CurrentItem is not null)
                {
                    _ContentStorage.StoreUnsavedContent(value, CurrentItem, "Text");
                }

                // Runs after the store, so the storage is updated even when the new text equals
                // the old one.
                SetProperty(ref _CurrentEditorText, value);
            }
        }
        #endregion

        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        // METHODS
        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        #region Overrides
        #region DevOpsCollectionViewModel impl

        protected override IEnumerable<clsConfigApiClass> GetCollection()
        {
            // Source of the items listed here; the constructor also passes it to CreateViewSource.
            return _Cache.ConfigApiClass_Collect;
        }

        protected override SavableContent GetContentType()
        {
            // Names the content kind of this view model as IO_APIClasses.
            return SavableContent.IO_APIClasses;
        }

        #endregion
        #region ModelHelperBase impl
        /// <summary>
        /// Reverting is offered for every API class, whether or not any unsaved text exists for it.
        /// </summary>
        protected override bool CanRevertChangesExecute(clsConfigApiClass item) => true;

        protected override async Task SetItemValues(clsConfigApiClass item)
        {
            SetClassBodyContent(item);

            // The work above is synchronous; awaiting a completed task only fits the async
            // override signature.
            await Task.CompletedTask;
        }

        void SetClassBodyContent(clsConfigApiClass item)
        {
            // Starts from the stored ClassBody and replaces it when non-null unsaved text exists
            // under "Text". Example: ClassBody "A" with stored "B" puts "B" in the editor; with
            // nothing stored, the editor gets "A".
            string temp = item.ClassBody;

            if (_ContentStorage.TryGetUnsavedContent(item, "Text", out string? storedText) &&
                storedText is not null)
            {
                temp = storedText;
            }

            // This assignment goes through the property setter, so it is also stored as unsaved
            // content unless _CurrentlyChangingItem is set or no item is current.
            CurrentEditorText = temp;
        }

        protected override async Task RevertItemChanges(clsConfigApiClass item)
        {
            // Uses the same "Text" key that CurrentEditorText stores under and SetClassBodyContent
            // reads.
            _ContentStorage.RevertUnsavedContent<clsConfigApiClass, string>(item, "Text");

            await Task.CompletedTask;
        }

        #endregion
        #region ModelCRUDBase impl
        /// <summary>
        /// Returns false, so adding API classes from this view is refused.
        /// </summary>
        protected override bool CanAddNewItemExecute() => false;
        /// <summary>
        /// Removal is refused for every API class.
        /// </summary>
        protected override bool CanRemoveItemExecute(clsConfigApiClass item) => false;

        protected override Task<clsConfigApiClass> AddNewItemToCache(string identifier)
        {
            throw new NotImplementedException();
        }

        protected override void RemoveItemFromCache(clsConfigApiClass item)
        {
            throw new NotImplementedException();
        }

        protected override Task<bool> AddNewItemToCache(clsConfigApiClass item)
        {
            throw new NotImplementedException();
        }

        #endregion

        #endregion
    }
}
