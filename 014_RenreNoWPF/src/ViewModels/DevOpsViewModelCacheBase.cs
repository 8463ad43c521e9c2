/*
 * View model layer built on a DevOpsCache, adding commands to save, navigate, and copy
 * identifiers, strings or JSON to the clipboard. It also provides helpers to pick a directory and
 * export every item type into it. Navigation and busy messages carry the cache's Identifier, and
 * SaveEverything broadcasts a request for unsaved changes and awaits the replies.
 */
using System.Diagnostics;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging.Messages;
using CommunityToolkit.Mvvm.Messaging;
using Newtonsoft.Json;
using SiMon_Classes;
using SiMon_Common.Messages.Async;
using SiMon_Common.Messages;
using PelroVan.WPF.Extensions;
using RenreNo.WPF.Business;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using Resources = SiMon_Languages.Resources;

namespace RenreNo.WPF.ViewModels;

public class DevOpsViewModelCacheBase : DevOpsViewModelBase
{
    /// <summary>
    /// Set once in the constructor. Its Identifier tags switch-content and busy messages, and
    /// export also receives its xNetAES value.
    /// </summary>
    protected readonly DevOpsCache _Cache;

    public DevOpsViewModelCacheBase(DevOpsCache cache, IMessageService messageService, ILogger logger) : base(messageService, logger)
    {
        _Cache = cache;
    }

    /// <summary>
    /// Can-execute is delegated to the virtual CanSaveAllItemsExecute, so subclasses can disable
    /// saving.
    /// </summary>
    public IAsyncRelayCommand SaveAllItemsCommand => new AsyncRelayCommand(SaveAllItems, CanSaveAllItemsExecute);

    public IAsyncRelayCommand SaveEverythingCommand => new AsyncRelayCommand(SaveEverything, () => true);

    public IAsyncRelayCommand SwitchToViewCommand => new AsyncRelayCommand<Type>(SwitchToView, x => true);

    public IAsyncRelayCommand CopyIdentifierToClipboardCommand => new AsyncRelayCommand<IDevOpsChangeable>(CopyIdentifierToClipboard, CanCopyIdentifierToClipboardExecute);

    public IAsyncRelayCommand CopyValueToClipboardCommand => new AsyncRelayCommand<string>(CopyValueToClipboard, CanCopyValueToClipboardExecute);

    /// <summary>
    /// No can-execute predicate is given, so this command is always enabled.
    /// </summary>
    public IAsyncRelayCommand CopySerialisedObjectToClipboardCommand => new AsyncRelayCommand<object>(CopySerialisedObjectToClipboard);

    public DevOpsCache Cache => _Cache;

    protected virtual bool CanSaveAllItemsExecute()
    {
        return true;
    }

    /// <summary>
    /// Default does nothing. Subclasses override it to save their items.
    /// </summary>
    protected virtual async Task SaveAllItems()
    {
        await Task.CompletedTask;
    }

    protected async Task SaveEverything()
    {
        Trace.TraceInformation("Attempt to check for unsaved changes");

        TrySavingUnsavedChangesMessageAsync message = new();
        IMessenger messenger = _MessageService.GetMessenger();
        // Send returns the message itself, and awaiting it waits for whatever replies recipients
        // attached.
        await messenger.Send(message);
    }

    protected virtual bool CanCopyIdentifierToClipboardExecute(IDevOpsChangeable item)
    {
        return true;
    }

    /// <summary>
    /// Does nothing when the item or its identifier is null. The toast appears only if ToClipboard
    /// reports success.
    /// </summary>
    private async Task CopyIdentifierToClipboard(IDevOpsChangeable item)
    {
        string itemID = item?.GetIdentifier();
        if (itemID == null) return;

        bool copySuccessful = itemID.ToClipboard();
        if (!copySuccessful) return;

        await _MessageService.SendToastMessage(Resources.identifier_copied_clipboard);
    }

    protected virtual bool CanCopyValueToClipboardExecute(string value)
    {
        return true;
    }

    /// <summary>
    /// Empty strings are still copied; only null is skipped.
    /// </summary>
    private async Task CopyValueToClipboard(string value)
    {
        if (value == null) return;

        bool copySuccessful = value.ToClipboard();
        if (!copySuccessful) return;

        await _MessageService.SendToastMessage("Copied value to clipboard");
    }

    private async Task CopySerialisedObjectToClipboard(object item)
    {
        if (item == null) return;

        try
        {
            // Serialised as indented Newtonsoft JSON. If the clipboard copy reports failure, the
            // method returns without a toast.
            string serialisedItem = JsonConvert.SerializeObject(item, Formatting.Indented);
            bool copySuccessful = serialisedItem.ToClipboard();
            if (!copySuccessful) return;
        }
        catch (Exception ex)
        {
            Trace.TraceInformation($"Exception while trying to serialise object {item}: {ex}");
        }

        await _MessageService.SendToastMessage("Copied serialised item to clipboard");
    }

    /// <summary>
    /// Asks for a single folder and returns its path, or null if the user cancels or the path is
    /// blank. With create set, it also returns null, with a toast, when
    /// ExportHelper.CheckIfDirectoryExists reports false.
    /// </summary>
    protected async Task<string> OpenDirectorySelector(bool create = true)
    {
        List<string> selectedDirectories = await GetDirectoryPathInput();
        if (selectedDirectories == null) return null;
        if (selectedDirectories.Count == 0) return null;

        string resultPath = selectedDirectories[0];
        if (string.IsNullOrWhiteSpace(resultPath))
        {
            await _MessageService.SendToastMessage(Resources.path_invalid);
            return null;
        }

        if (create)
        {
            bool directoryExists = await ExportHelper.CheckIfDirectoryExists(resultPath);
            if (!directoryExists)
            {
                await _MessageService.SendToastMessage(Resources.could_not_create_directory);
                return null;
            }
        }

        return resultPath;
    }

    /// <summary>
    /// Exports every distinct DevOpsExportType from ExportHelper's list into an existing directory.
    /// The export loop runs on a worker thread via Task.Run.
    /// </summary>
    protected async Task ExportAllItems(string exportPath, bool sendBusyMessage = true)
    {
        if (string.IsNullOrWhiteSpace(exportPath) || !Directory.Exists(exportPath))
        {
            await _MessageService.SendToastMessage(Resources.select_valid_export_path_first);
            return;
        }

        List<ExportTypeHelperItem> allExportHelper = ExportHelper.GetExportHelperItems();
        // Several helper items can share a type. Distinct keeps each type once so each is exported
        // once.
        List<DevOpsExportType> itemsToExport = allExportHelper.Select(x => x.ItemType).Distinct().ToList();
        if (itemsToExport.Count == 0)
        {
            await _MessageService.SendToastMessage(Resources.nothing_to_export);
            return;
        }

        try
        {
            if (sendBusyMessage) _MessageService.SendBusyMessage(true, Resources.exporting_items, false, _Cache.Identifier);
            await Task.Run(() =>
            {
                foreach (DevOpsExportType item in itemsToExport)
                {
                    ExportHelper.Export(_Cache, exportPath, item, _Cache.xNetAES);
                }
            });
        }
        finally
        {
            // Runs even if an export throws, so the busy indicator is cleared. The exception still
            // propagates to the caller.
            if (sendBusyMessage) _MessageService.SendBusyMessage(false, "", false, "");
        }

        await Task.CompletedTask;
    }

    protected virtual bool CanSwitchToViewExecute(Type viewType)
    {
        return true;
    }

    private async Task SwitchToView(Type viewType)
    {
        if (viewType == null) return;
        await SendSwitchContentMessage(viewType);
    }

    /// <summary>
    /// Generic convenience overload. It and the Type overload both target the cache's Identifier.
    /// </summary>
    protected async Task SendSwitchContentMessage<TView>(object additionalParameter = null, bool showAsWindow = false, string windowTitle = "")
    {
        await _MessageService.SendSwitchContentMessage(_Cache.Identifier, typeof(TView), additionalParameter, showAsWindow, windowTitle);
    }

    protected async Task SendSwitchContentMessage(Type itemType, object additionalParameter = null, bool showAsWindow = false, string windowTitle = "")
    {
        await _MessageService.SendSwitchContentMessage(_Cache.Identifier, itemType, additionalParameter, showAsWindow, windowTitle);
    }
}
