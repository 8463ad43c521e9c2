/*
 * Fills in the UI reactions for the package workflow of the PackageLoader base class by overriding
 * its hooks. Loading and update failures become toast notifications, while installs and uninstalls
 * become messenger messages. Missing dependencies are sent as a message that is awaited. After a
 * successful cache update it asks whether added or updated macros should be activated, marks them
 * active and reports them saved. It then sends one refresh message for each resource kind the
 * report touched.
 */
using CommunityToolkit.Mvvm.Messaging;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.Extensions;
using SiMon_Common.Messages.Async;
using SiMon_Common.Models;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Models;
using SiMon_Common.Packages.Orchestrators;
using SiMon_Common.ReturnValues;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;

namespace RenreNo.WPF.Services;

public class DevOpsPackageLoader : PackageLoader
{
  private readonly IMessageService _MessageService;

  public DevOpsPackageLoader(IPackageFileContentLoader contentLoader, ICacheUpdateService cacheUpdateService,
    IPackageDependencyChecker dependencyChecker, IPackageStorageProvider packageStorage,
    IMessageService messageService)
    : base(contentLoader, cacheUpdateService, dependencyChecker, packageStorage)
  {
    _MessageService = messageService;
  }

  /// <summary>
  /// Awaiting Task.CompletedTask finishes synchronously, so this hook returns as soon as the toast
  /// is sent; the other toast-only hooks below work the same way.
  /// </summary>
  protected override async Task HandleErrorWhenLoadingPackageContent(Error<ErrorData> errorData, IProgress<clsDateString> progress)
  {
    SendToast("Error when trying to load package file");
    await Task.CompletedTask;
  }

  protected override async Task HandleErrorsDuringUpdate(Error<ErrorData> error, IProgress<clsDateString> progress)
  {
    SendToast("Error when trying to update cache");
    await Task.CompletedTask;
  }
  

  protected override async Task HandleErrorWhenLoadingInstalledPackages(Error<ErrorData> errorData, IProgress<clsDateString> progress)
  {
    SendToast("Stopped loading, errors during content loading");
    await Task.CompletedTask;
  }

  /// <summary>
  /// Unlike the toast hooks, this one waits for the missing-dependency message to complete before
  /// it returns to the base class.
  /// </summary>
  protected override async Task HandleMissingDependencies(List<MissingDependency> missingDependencies, IProgress<clsDateString> progress)
  {
    await SendMissingPackagesMessage(missingDependencies);
  }

  protected override async Task HandlePackageDowngrade(PackageImportContainer importContainer, IProgress<clsDateString> progress)
  {
    SendToast("Stopped loading: Package is downgrade");
    await Task.CompletedTask;
  }

  protected override async Task HandleErrorsWhenAddingPackage(Error<ErrorData> error, IProgress<clsDateString> progress)
  {
    SendToast("Errors when trying to add package");
    await Task.CompletedTask;
  }

  protected override async Task HandleSuccessfulPackageInstall(InstalledPackage installedPackage, IProgress<clsDateString> progress)
  {
    var messenger = _MessageService.GetMessenger();
    messenger.SendAndDontCareForExceptions(new PackageHasBeenInstalledMessage(installedPackage));
    await Task.CompletedTask;
  }

  protected override async Task HandlePackageHasBeenUninstalled(InstalledPackage uninstalledPackage, IProgress<clsDateString> progress)
  {
    var messenger = _MessageService.GetMessenger();
    messenger.SendAndDontCareForExceptions(new PackageHasBeenUninstalledMessage(uninstalledPackage));
    await Task.CompletedTask;
  }

  /// <summary>
  /// When the report added or updated macros, the user is asked first. Declining returns at once,
  /// so neither activation nor the update messages for this report are sent. With no macros, the
  /// messages go out directly.
  /// </summary>
  protected override async Task HandleSuccessfulUpdate(CacheUpdateReport report, IProgress<clsDateString> progress)
  {
    SendToast("Finished updating cache");

    var macros = report.Macros.AddedOrUpdated;

    if (macros.Any())
    {
      var activateMacros = await AskUserIfMacroShouldBeActivated();
      if (!activateMacros)
        return;

      ActivateMacros(macros);
    }

    await SendUpdateMessages(report);
  }

  protected override async Task HandleSuccessfulUpdates(IEnumerable<CacheUpdateReport> reports, IProgress<clsDateString> progress)
  {
    SendToast("Finished updating cache");

    // A single question covers the macros from every report, and a No or Cancel skips the update
    // messages for all reports.
    var macros = reports.SelectMany(x => x.Macros.AddedOrUpdated);

    if (macros.Any())
    {
      var activateMacros = await AskUserIfMacroShouldBeActivated();
      if (!activateMacros)
        return;

      ActivateMacros(macros);
    }

    foreach (var report in reports)
      await SendUpdateMessages(report);
  }

  private void ActivateMacros(IEnumerable<clsMacro> macros)
  {
    // Sets istAktiv on the macro objects taken from the report, then sends one saved message so
    // listeners know macros changed.
    foreach (var macro in macros)
      macro.istAktiv = 1;

    _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.Macro);
  }

  /// <summary>
  /// Removal reports never ask about macros; they only show a toast and send refresh messages.
  /// </summary>
  protected override async Task HandleSuccessfulUpdate(CacheRemoveReport report, IProgress<clsDateString> progress)
  {
    SendToast("Finished updating cache");
    await SendUpdateMessages(report);
  }

  /// <summary>
  /// Only the common macro code message goes through the awaited async send, so the later messages
  /// wait for it. Each kind with at least one added or updated entry gets exactly one message, and
  /// WpfResources maps to the XAML message.
  /// </summary>
  private async Task SendUpdateMessages(CacheUpdateReport report)
  {
    var messenger = _MessageService.GetMessenger();
    if (report.CommonMacroCode.AddedOrUpdated.Any())
      await messenger.SendAsyncAndDontCareForExceptions<CommonMacroCodeHasBeenUpdatedMessage, bool>(CommonMacroCodeHasBeenUpdatedMessage.Default);
    if (report.WpfResources.AddedOrUpdated.Any())
      messenger.SendAndDontCareForExceptions(XamlResourcesHaveBeenUpdatedMessage.Default);
    if (report.AvaloniaResources.AddedOrUpdated.Any())
      messenger.SendAndDontCareForExceptions(AvaloniaResourcesHaveBeenUpdatedMessage.Default);
    if (report.AvaloniaStyles.AddedOrUpdated.Any())
      messenger.SendAndDontCareForExceptions(AvaloniaStylesHaveBeenUpdatedMessage.Default);
    if (report.XamarinResources.AddedOrUpdated.Any())
      messenger.SendAndDontCareForExceptions(XamarinResourcesHaveBeenUpdatedMessage.Default);
  }

  /// <summary>
  /// Uses the same kind-to-message mapping as the update overload, but keys on Removed counts
  /// instead of AddedOrUpdated.
  /// </summary>
  private async Task SendUpdateMessages(CacheRemoveReport report)
  {
    var messenger = _MessageService.GetMessenger();
    if (report.CommonMacroCode.Removed.Count != 0)
      await messenger.SendAsyncAndDontCareForExceptions<CommonMacroCodeHasBeenUpdatedMessage, bool>(CommonMacroCodeHasBeenUpdatedMessage.Default);
    if (report.WpfResources.Removed.Count != 0)
      messenger.SendAndDontCareForExceptions(XamlResourcesHaveBeenUpdatedMessage.Default);
    if (report.AvaloniaResources.Removed.Count != 0)
      messenger.SendAndDontCareForExceptions(AvaloniaResourcesHaveBeenUpdatedMessage.Default);
    if (report.AvaloniaStyles.Removed.Count != 0)
      messenger.SendAndDontCareForExceptions(AvaloniaStylesHaveBeenUpdatedMessage.Default);
    if (report.XamarinResources.Removed.Count != 0)
      messenger.SendAndDontCareForExceptions(XamarinResourcesHaveBeenUpdatedMessage.Default);
  }

  #region Ask User

  private async Task<bool> AskUserIfMacroShouldBeActivated()
  {
    var answer = await _MessageService.SendYesNoCancelRequest("Activate macros?", "Should the contained macros be activated?", "activate_macros_when_installing_package",
      YesNoCancelDialogButtonFocus.Negative, false, YesNoCancelDialogResult.Cancel);

    // Only Yes activates the macros; No and Cancel both give false.
    var activateMacros = answer.Result == YesNoCancelDialogResult.Yes;

    return activateMacros;
  }

  #endregion

  #region Send Messages

  /// <summary>
  /// Send the missing packages back to the UI and ask the user to fix it.
  /// </summary>
  private async Task SendMissingPackagesMessage(List<MissingDependency> missingPackages)
  {
    var message = new MissingPackageMessageAsync(missingPackages);

    var messenger = _MessageService.GetMessenger();
    // Send returns the message itself, and awaiting it means this method finishes only when that
    // message's awaiter completes.
    await messenger.Send(message);
  }
  
  private void SendToast(string message)
  {
    _MessageService.SendToastMessage(message);
  }

  #endregion
}
