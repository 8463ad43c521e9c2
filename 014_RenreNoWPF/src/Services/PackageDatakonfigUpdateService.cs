/*
 * Pushes an updated data-configuration value through the message service, then records it as the
 * item's LastValue.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Contracts;
using RenreNo.WPF.Interfaces.Services;

namespace RenreNo.WPF.Services;

public class PackageDatakonfigUpdateService : IDatakonfigUpdateService
{
    private readonly IMessageService _MessageService;

    public PackageDatakonfigUpdateService(IMessageService messageService)
    {
        _MessageService = messageService;
    }
    public async Task CreateDataKonfig(clsDataKonfig datakonfig)
    {
        await Task.CompletedTask;
    }

    public async Task UpdateDataKonfigProperties(clsDataKonfig datakonfig)
    {
        await Task.CompletedTask;
    }

    public async Task UpdateDatakonfigValue(clsDataKonfig datakonfig, string updatedValue, DateTime? timestamp = null)
    {
        // The item is wrapped in a one-element list and pushImmediately stays false; LastValue
        // changes only if the send completes without throwing.
        await _MessageService.SendPushDataKonfigValueMessage([datakonfig], updatedValue);

        datakonfig.LastValue = updatedValue;
    }
}
