/*
 * Groups the three input lists (CGI data, CGI net and UDP read) under one parent view model. It
 * builds each child itself, passing on the same cache, message service, logger and unsaved-content
 * storage, so all three work on one shared cache.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.ViewModels
{
    public partial class TAInputViewModel : DevOpsViewModelCacheBase
    {
        [ObservableProperty]
        private TACgiDataViewModel _CgiDataViewModel;

        [ObservableProperty]
        private TACgiNetViewModel _CgiNetViewModel;

        [ObservableProperty]
        private TAUdpReadViewModel _UdpReadViewModel;

        /// <summary>
        ///  Constructor
        /// </summary>
        public TAInputViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger, IUnsavedContentStorage contentStorage) : base (cache, messageService, logger)
        {
            // Each child subscribes to its own cache collection in its constructor, so the
            // children are live as soon as this parent is built.
            CgiDataViewModel = new TACgiDataViewModel(cache, messageService, logger, contentStorage);
            CgiNetViewModel = new TACgiNetViewModel(cache, messageService, logger, contentStorage);
            UdpReadViewModel = new TAUdpReadViewModel(cache, messageService, logger, contentStorage);
        }
    }
}
