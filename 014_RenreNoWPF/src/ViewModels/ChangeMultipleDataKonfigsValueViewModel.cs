/*
 * Backs a dialog that assigns one new value to several data configuration entries at once. The
 * entries are shown through a view sorted by sName in ascending order. The generated save command
 * pushes the value for the whole list and then publishes, on the internal messenger, the same
 * result message the single-entry dialog uses.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using SiMon_Common.Messages;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using System.ComponentModel;

namespace RenreNo.WPF.ViewModels
{
    public partial class ChangeMultipleDataKonfigsValueViewModel : DevOpsViewModelCacheBase
    {
        private readonly List<clsDataKonfig> _DataKonfigs;
        private readonly IMessenger _InternalMessenger;

        [ObservableProperty]
        private ICollectionView _DataKonfigsView;

        [ObservableProperty]
        private string _NewValue = "";

        [ObservableProperty]
        private bool _PushImmediately = true;


        public ChangeMultipleDataKonfigsValueViewModel(DevOpsCache cache, List<clsDataKonfig> datakonfigs, IMessageService messageService, ILogger logger, IMessenger internalMessenger) : base(cache, messageService, logger)
        {
            _InternalMessenger = internalMessenger;
            _DataKonfigs = datakonfigs;
            DataKonfigsView = CreateViewSource<clsDataKonfig>(datakonfigs, "sName", ListSortDirection.Ascending);
        }

        /// <summary>
        /// [RelayCommand] generates SaveChangesCommand from this method. A null value returns
        /// before anything is sent, and the push is awaited before the result is published, so a
        /// failed push announces nothing.
        /// </summary>
        [RelayCommand]
        private async Task SaveChanges()
        {
            var dks = _DataKonfigs;
            var value = NewValue;
            var pushImmediately = PushImmediately;

            if (value == null) return;

            await MessageService.SendPushDataKonfigValueMessage(dks, value, pushImmediately);
            var result = new OpenChangeDataKonfigValueWindowMessageResult(dks, value, pushImmediately);
            var message = new OpenChangeDataKonfigValueWindowResultReadyMessage(result);
            _InternalMessenger.Send(message);
        }
    }
}
