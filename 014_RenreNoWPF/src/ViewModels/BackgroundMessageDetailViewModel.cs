using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using RenreNo.WPF.Websocket;

namespace RenreNo.WPF.ViewModels;

/// <summary>
/// Shows the background log of a host connection (e.g. data points the host pushed).
/// </summary>
public partial class BackgroundMessageDetailViewModel : DevOpsViewModelCacheBase
{
    public BackgroundMessageDetailViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger) : base(cache, messageService, logger)
    {
        _Messenger.Register<BackgroundInformationMessage>(this, (_, message) =>
            AddToActivityLog(new clsDateString(message.Message, message.Timestamp == DateTime.MinValue ? null : message.Timestamp)));
    }
}
