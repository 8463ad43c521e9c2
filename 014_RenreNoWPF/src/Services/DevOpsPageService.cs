/*
 * Adapts the macro editor's shared page service to the configuration tool by overriding four of
 * its operations. A new data point is handed to the DevOps cache, while save notices, value pushes
 * and toast texts are forwarded as messages through the tool's message service. The other
 * constructor arguments are passed only to the base class.
 */
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using SiMon_Common.Interfaces;
using SiMon_Common.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Services;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.Services;

/// <summary>
/// The macro editor's page service inside the configuration tool: new data points go into the
/// cache (to be created with the next transfer), saves, pushes and toasts go through the tool's
/// message service.
/// </summary>
public class DevOpsPageService(DevOpsCache cache,
                               IActivityLogService activityLogService,
                               IDataKonfigNameService dataKonfigNameService,
                               ISimonDialogService dialogService,
                               IMessenger messenger,
                               ILogger logger,
                               IEditorMacroSNameGenerator sNameGenerator,
                               IEditorItemCacheLoadingService cacheLoadingService,
                               IMessageService messageService)
    : PageService(cache, activityLogService, dataKonfigNameService, dialogService, messenger, logger, sNameGenerator, cacheLoadingService)
{
    /// <summary>
    /// Kept as the concrete DevOpsCache type because AddNewDataKonfig is called on it here.
    /// </summary>
    private readonly DevOpsCache _DevOpsCache = cache;
    private readonly IMessageService _MessageService = messageService;

    public override async Task AddDataKonfig(clsDataKonfig dk)
    {
        _DevOpsCache.AddNewDataKonfig(dk);
        // The method has no awaited work of its own, so awaiting a completed task only satisfies
        // the async signature.
        await Task.CompletedTask;
    }

    public override async Task NotifyDataKonfigsHaveBeenSaved()
    {
        // SavableContent.DK marks data points as the content that was saved.
        await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.DK);
    }

    public override async Task PushDataKonfigs(List<clsDataKonfig> dks, object value, bool pushImmediately = false)
    {
        // The pushImmediately flag is passed through unchanged, so whoever handles the message
        // decides when the push happens.
        await _MessageService.SendPushDataKonfigValueMessage(dks, value, pushImmediately);
    }

    public override async Task ShowToastMessage(string message)
    {
        await _MessageService.SendToastMessage(message);
    }
}
