/*
 * View model that lists the API methods in the cache and edits the body of one method at a time.
 * ItemView is built in the constructor from the cache collection. SetItemValues loads a method's
 * text into CurrentEditorText, and unsaved text from the content storage takes priority over
 * MethodBody. Edits made through CurrentEditorText are kept in that storage under the key "Text".
 * The save command writes only the API method data, and adding or removing methods is refused.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;
using RenreNo.WPF.Services;
using SiMon_Common.Models;

namespace RenreNo.WPF.ViewModels
{
    public partial class ApiMethodsViewModel: DevOpsCollectionViewModel<clsConfigApiMethod>
    {
        /// <summary>
        /// Writes cached data to its target; used only by SaveAPIMethods here.
        /// </summary>
        private readonly DevOpsSaveDataService _SaveDataService;

        private string _CurrentEditorText = "";

        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        // CONSTRUCTORS
        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        #region CONSTRUCTORS

        public ApiMethodsViewModel(DevOpsCache cache, 
                                    IMessageService messageService, 
                                    ILogger logger,
                                    IUnsavedContentStorage contentStorage,
                                    DevOpsSaveDataService saveDataService
            ): base(cache, messageService, logger, contentStorage, true)
        {
            _SaveDataService = saveDataService;
            TypeDescription = "api method";

            // Binds the list to the cache's API method collection and passes MethodName as the
            // property name to CreateViewSource.
            ItemView = CreateViewSource(GetCollection(), "MethodName");
        }

        #endregion


        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        // COMMANDS
        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        #region COMMANDS
        [RelayCommand]
        async Task SaveAPIMethods()
        {
            // Exposed by the CommunityToolkit generator as SaveAPIMethodsCommand. The single save
            // type limits the save to REST API methods.
            List<DevOpsSaveType> saveTypes = new()
            {
                DevOpsSaveType.REST_API_Methods
            };

            // No save options are set; the default arguments are used.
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
                // Edits count as unsaved only while an item is current and _CurrentlyChangingItem
                // is false. In any other case the text is just kept in the field.
                if (!_CurrentlyChangingItem && CurrentItem is not null)
                {
                    _ContentStorage.StoreUnsavedContent(value, CurrentItem, "Text");
                }

                // Called after storing, so the storage receives the text even if it has not
                // changed.
                SetProperty(ref _CurrentEditorText, value);
            }
        }


        #endregion

        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        // METHODS
        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        #region Overrides
        #region DevOpsCollectionViewModel impl

        protected override IEnumerable<clsConfigApiMethod> GetCollection()
        {
            // Items shown by this view model; also the source of ItemView.
            return _Cache.ConfigApiMethod_Collect;
        }

        protected override SavableContent GetContentType()
        {
            return SavableContent.IO_APIMethods;
        }
        #endregion
        #region ModelHelperBase impl
        /// <summary>
        /// Every API method can be reverted.
        /// </summary>
        protected override bool CanRevertChangesExecute(clsConfigApiMethod item) => true;
        protected override async Task SetItemValues(clsConfigApiMethod item)
        {
            SetMethodBodyContent(item);

            // Nothing here is asynchronous; the await satisfies the override's Task return type.
            await Task.CompletedTask;
        }

        void SetMethodBodyContent(clsConfigApiMethod item)
        {
            // Begins with the saved MethodBody and replaces it when non-null unsaved text exists
            // under "Text". Example: MethodBody "x" with stored text "y" shows "y".
            string temp = item.MethodBody;

            if (_ContentStorage.TryGetUnsavedContent(item, "Text", out string? storedText) &&
                storedText is not null)
            {
                temp = storedText;
            }

            // Passes through the setter, which stores the text as unsaved unless
            // _CurrentlyChangingItem is set or no item is current.
            CurrentEditorText = temp;
        }
        #endregion
        #region ModelCRUDBase
        /// <summary>
        /// New API methods cannot be added from this view.
        /// </summary>
        protected override bool CanAddNewItemExecute() => false;
        /// <summary>
        /// No API method can be removed from this view.
        /// </summary>
        protected override bool CanRemoveItemExecute(clsConfigApiMethod item) => false;

        protected override Task<clsConfigApiMethod> AddNewItemToCache(string identifier)
        {
            throw new NotImplementedException();
        }

        protected override void RemoveItemFromCache(clsConfigApiMethod item)
        {
            throw new NotImplementedException();
        }

        protected override Task<bool> AddNewItemToCache(clsConfigApiMethod item)
        {
            throw new NotImplementedException();
        }
        #endregion

        #endregion

    }
}
