/*
 * Shows the cached UDP input entries and saves them through the save-data service. The item view
 * is built once, in the constructor, over the cached list. Both the add guard and the remove guard
 * return false.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using SiMon_Common.Models;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using RenreNo.WPF.Services;

namespace RenreNo.WPF.ViewModels
{
    public partial class UDPInputViewModel : DevOpsCollectionViewModel<clsBasicUDP>
    {
        private DevOpsSaveDataService _SaveDataService;

        public UDPInputViewModel(
                DevOpsCache cache,
                IMessageService messageService,
                ILogger logger,
                IUnsavedContentStorage contentStorage,
                DevOpsSaveDataService saveDataService
            ) : base(cache, messageService, logger, contentStorage, true)
        {
            _SaveDataService = saveDataService;

            TypeDescription = "udp input";

            // The view wraps the live cache list and is created here instead of on navigation;
            // null is passed where the OPC view passes a sort property.
            ItemView = CreateViewSource(GetCollection(), null);
        }


        [RelayCommand]
        private async Task SaveUDPInput()
        {
            // Only the basic UDP data type is put in the save selection.
            var saveTypes = new List<SiMon_Classes.DevOpsSaveType>
            {
                SiMon_Classes.DevOpsSaveType.BasicUDP
            };

            // These arguments request a ping after the save and turn off purging on the first
            // save.
            var args = new SaveHostDataArguments() { PingAfterSave = true, PurgeOnFirstSave = false };

            await _SaveDataService.SaveSelection(saveTypes, args);
        }

        protected override bool CanAddNewItemExecute()
        {
            return false;
        }

        protected override bool CanRemoveItemExecute(clsBasicUDP item)
        {
            return false;
        }

        protected override IEnumerable<clsBasicUDP> GetCollection()
        {
            return _Cache.CachedBasicUDP;
        }

        protected override SavableContent GetContentType()
        {
            return SavableContent.UDP_Input;
        }

        protected override async Task<clsBasicUDP> AddNewItemToCache(string identifier)
        {
            var item = new clsBasicUDP();
            item.SetIdentifier(identifier);
            // The new item is returned when the list add reports true, which the overload below
            // always does.
            return await AddNewItemToCache(item) ? item : null;
        }

        protected override Task<bool> AddNewItemToCache(clsBasicUDP item)
        {
            _Cache.CachedBasicUDP.Add(item);
            return Task.FromResult(true);
        }

        protected override void RemoveItemFromCache(clsBasicUDP item) => _Cache.CachedBasicUDP.Remove(item);
    }
}
