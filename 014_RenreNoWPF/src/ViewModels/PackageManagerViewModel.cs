/*
 * View model for a package manager screen: it keeps a sorted view over a list of installed
 * packages and offers commands to install, reload and uninstall them. Files chosen in a dialog or
 * dropped on the screen end up in Install or InstallMultiple, and Install picks the path by file
 * extension. A single package file is loaded directly, while a multi-package settings file is
 * first resolved into many package paths. Every install that the user accepts runs the same
 * follow-up: announce saved items, remember the path, check duplicate resource keys, refresh the
 * activity log and reload the list. The list is also reloaded whenever the storage provider raises
 * its changed event, which the constructor subscribes to.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using OneOf.Types;
using SiMon_Common;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages.Async;
using SiMon_Common.Models;
using SiMon_Common.Packages;
using SiMon_Common.Packages.ContentLoader;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.MultiplePackages;
using SiMon_Common.Packages.Models;
using SiMon_Common.Packages.PackageStorage;
using SiMon_Common.ReturnValues;
using SiMon_Classes;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.ViewModels;

public partial class PackageManagerViewModel : DevOpsViewModelCacheBase
{
    private readonly IDispatcherService _DispatcherService;
    private readonly IPackageStorageProvider _PackageStorageProvider;
    private readonly IPackageManagerService _PackageManagerService;
    private readonly IMultiPackageResolver _MultiPackageResolver;
    private readonly IPackageFileContentLoader _PackageFileContentLoader;
    private readonly IPackageDependencyChecker _PackageDependencyChecker;
    private readonly IConfigIssuesService _ConfigIssuesService;
    /// <summary>
    /// Backing list for the view built in the constructor; ReloadInstalledPackages clears and
    /// refills this same instance, so the view never needs to be recreated.
    /// </summary>
    private readonly List<InstalledPackage> _InstalledPackages = [];
    /// <summary>
    /// Passed to GetFilePathInput as its third argument by both dialog commands; it stays empty
    /// until an install is accepted and carried out.
    /// </summary>
    private string _LastInstalledPackage = "";

    [ObservableProperty]
    private ICollectionView? _InstalledPackagesView;

    [ObservableProperty]
    private bool _HasInstalledPackages;

    [ObservableProperty]
    private InstalledPackage? _CurrentItem;

    [ObservableProperty]
    private bool _IsDragOver;

    [ObservableProperty] 
    private string _FilterText = "";

    public PackageManagerViewModel(DevOpsCache cache,
        IPackageManagerService packageManagerService,
        IMultiPackageResolver multiPackageResolver,
        IPackageFileContentLoader packageFileContentLoader,
        IConfigIssuesService configIssuesService,
        IDispatcherService dispatcherService,
        IMessageService messageService,
        ILogger logger,
        IPackageStorageProvider packageStorageProvider,
        IPackageDependencyChecker packageDependencyChecker)
        : base(cache, messageService, logger)
    {
        _PackageManagerService = packageManagerService;
        _MultiPackageResolver = multiPackageResolver;
        _PackageFileContentLoader = packageFileContentLoader;
        _DispatcherService = dispatcherService;
        _ConfigIssuesService = configIssuesService;
        _PackageStorageProvider = packageStorageProvider;
        // The view wraps the same list instance, sorted ascending by PackageName, so refilling the
        // list and calling Refresh is enough to update what the screen shows.
        InstalledPackagesView = CreateViewSource(_InstalledPackages, nameof(InstalledPackage.PackageName), ListSortDirection.Ascending);
        // Any change reported by the storage provider triggers a reload, including changes not
        // started from this view model.
        packageStorageProvider.InstalledPackagesChanged += PackageManagerService_InstalledPackagesChanged;
        _PackageDependencyChecker = packageDependencyChecker;
    }

    /// <summary>
    /// async void matches the event handler signature, so the code that raises the event does not
    /// wait for the reload to finish.
    /// </summary>
    private async void PackageManagerService_InstalledPackagesChanged(object? sender, EventArgs e)
    {
        await ReloadInstalledPackages();
    }

    public IAsyncRelayCommand InstallPackageCommand => new AsyncRelayCommand(InstallPackage, () => true);
    public IAsyncRelayCommand InstallMultiplePackagesCommand => new AsyncRelayCommand(InstallMultiplePackages, () => true);
    public IAsyncRelayCommand InstallPackageByDraggingCommand => new AsyncRelayCommand<string>(InstallPackageByDragging, _=> true);
    public IAsyncRelayCommand InstallPackagesByDraggingCommand => new AsyncRelayCommand<IEnumerable<string>>(InstallPackagesByDragging, _=> true);
    public IAsyncRelayCommand ReloadInstalledPackagesCommand => new AsyncRelayCommand(ReloadInstalledPackages, () => true);
    public IAsyncRelayCommand UninstallPackageCommand => new AsyncRelayCommand<InstalledPackage?>(UninstallPackage, _ => true);

    private async Task ReloadInstalledPackages()
    {
        // The list is cleared before the fetch, so on failure it stays empty and the method
        // returns before the view is refreshed.
        _InstalledPackages.Clear();
        InstalledPackagesResult installedPackagesResult = await _PackageStorageProvider.GetInstalledPackages();
        if (!installedPackagesResult.TryPickT0(out List<InstalledPackage> installedPackages, out Error<ErrorData> error))
        {
            await ShowToast("Error while trying to get installed packages");
            AddToActivityLog($"Error while trying to get installed packages: {error.ToDialogString()}", MessagePriority.Error);
            return;
        }
        _InstalledPackages.AddRange(installedPackages);

        // Refresh goes through the dispatcher service, while the list itself is filled on whatever
        // thread the await resumes on.
        await _DispatcherService.InvokeAsync(() =>
        {
            InstalledPackagesView?.Refresh();
        });
    }

    private async Task InstallPackage()
    {
        // The dialog is opened in single-select mode, and only the first returned path is used.
        List<string>? filePaths = await GetFilePathInput("All files (*.*) | *.*", false, _LastInstalledPackage);
        if (filePaths == null || filePaths.Count == 0) return;
        string packagePath = filePaths[0];
        await Install(packagePath);
    }

    private async Task InstallMultiplePackages()
    {
        List<string>? filePaths = await GetFilePathInput("All files (*.*) | *.*", true, _LastInstalledPackage);
        if (filePaths == null || filePaths.Count == 0) return;  
        // A single selection goes through Install, so its extension decides the route, including
        // .simonmultipackage files. Two or more selections go straight to InstallMultiple, which
        // loads each path as a package with no extension check.
        Task installTask = filePaths.Count == 1 ? Install(filePaths[0]) : InstallMultiple(filePaths);
        await installTask;
    }

    private async Task InstallPackageByDragging(string packagePath)
    {
        if (string.IsNullOrWhiteSpace(packagePath) || !File.Exists(packagePath)) return;
        await Install(packagePath);
    }

    private async Task InstallPackagesByDragging(IEnumerable<string> packagePaths)
    {
        // There is no guard here because InstallMultiple itself rejects an empty sequence and any
        // path that does not exist.
        await InstallMultiple(packagePaths);
    }

    private async Task Install(string path)
    {
        if (string.IsNullOrWhiteSpace(path) || !File.Exists(path)) return;
        // Any other extension falls through both checks, so a file such as "a.zip" is silently
        // ignored.
        string extension = Path.GetExtension(path);
        if (extension.EqualsInvariant(".simonpackage")) await InstallSinglePackage(path);
        if (extension.EqualsInvariant(".simonmultipackage")) await InstallMultipleFromMultiPackageFile(path);
    }

    private async Task InstallSinglePackage(string packagePath)
    {
        // One progress instance feeds the activity log during both content loading and
        // installation.
        IProgress<clsDateString> progress = GetActivityLogProgress();
        PackageContentLoaderResult contentLoaderResult = await _PackageFileContentLoader.LoadContent(packagePath, progress);

        if (!contentLoaderResult.TryPickT0(out PackageImportContainer importContainer, out Error<ErrorData> error))
        {
            await _MessageService.SendNotification("Failed to load content", $"Failure details: {error.Value.ToDialogString(false)}. See log for more information.");
            AddToActivityLog($"Failed to log package content: {error.Value.ToDialogString()}", MessagePriority.Trace);
            return;
        }
        // The acceptance dialog is reached by a message; No and Cancel both stop here before
        // anything is installed.
        YesNoCancelDialogResult result = await _MessageService.GetMessenger().Send(new AcceptImportContainerMessageAsync(importContainer));
        if(result != YesNoCancelDialogResult.Yes) return;
        
        // After installation the order is fixed: saved notice, last path, duplicate-key analysis,
        // log view update, then list reload so the view shows the new package.
        await _PackageManagerService.InstallPackage(importContainer, progress);
        await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.Unspecified);
        SetLastPackagePath(packagePath);
        await CheckDuplicateResourceKeys();
        UpdateActivityLogView();
        await ReloadInstalledPackages();
    }

    private async Task InstallMultipleFromMultiPackageFile(string path)
    {
        // If the settings file cannot be loaded, the user is notified and nothing further runs.
        if(!MultiplePackagesSettingsFileHandler.TryLoad(path, out LoadMultiplePackagesSettings? loadMultiplePackagesSettings))
        {
            await _MessageService.SendNotification("Loading failure", $"Failed to load settings file for multiple packages from '{path}'");
            return;
        }
        // The resolver turns the settings into FileInfo entries, whose full paths then pass
        // through the same checks as dragged or selected files.
        var multiPackageFilesResult = _MultiPackageResolver.Resolve(loadMultiplePackagesSettings);
        if (!multiPackageFilesResult.TryPickT0(out List<FileInfo> packageFiles, out Error<ErrorData> error))
        {
            await _MessageService.SendNotification("Resolving failure", $"Failed to resolve package files: {error.ToDialogString()}");
            return;
        }

        await InstallMultiple(packageFiles.Select(x => x.FullName));
    }

    private async Task InstallMultiple(IEnumerable<string> packagePaths)
    {
        // The sequence is materialised once, so the count check, the existence check, the loading
        // and the final Last call all see the same paths.
        List<string> paths = packagePaths.ToList();
        if(paths.Count == 0)
        {
            await ShowToast("No packages selected");
            return;
        }
        // Only the first missing file is named. For example, with [a, b, c] where b is missing,
        // the message names b and nothing is installed.
        string? missingFile = paths.FirstOrDefault(packagePath => !File.Exists(packagePath));
        if (missingFile is not null)
        {
            await _MessageService.SendNotification("Loading issue", $"At least one file (e.g. '{missingFile}') does not exist");
            return;
        }
        IProgress<clsDateString> progress = GetActivityLogProgress();
        OneOf.OneOf<List<PackageImportContainer>, Error<ErrorData>> contentLoaderResult = await LoadMultiplePackageContents(paths, progress);
        // The error is discarded because LoadMultiplePackageContents has already notified the user
        // and logged it.
        if(!contentLoaderResult.TryPickT0(out List<PackageImportContainer> importContainers, out _)) return;
        YesNoCancelDialogResult result = await _MessageService.GetMessenger().Send(new AcceptImportContainerMessageAsync(importContainers));
        if(result != YesNoCancelDialogResult.Yes) return;
        await _PackageManagerService.InstallPackages(importContainers, progress);
        await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.Unspecified);
        // The last path in input order is remembered; for [a, b] that is b.
        SetLastPackagePath(paths.Last());
        await CheckDuplicateResourceKeys();
        UpdateActivityLogView();
        await ReloadInstalledPackages();
    }

    /// <summary>
    /// Packages are loaded one after another, and the first failure returns its error straight
    /// away. Containers already loaded are dropped, so a batch installs either all of its packages
    /// or none of them.
    /// </summary>
    private async Task<OneOf.OneOf<List<PackageImportContainer>, Error<ErrorData>>> LoadMultiplePackageContents(List<string> paths, IProgress<clsDateString> progress)
    {
        List<PackageImportContainer> importContainers = [];
        foreach (string packagePath in paths)
        {
            PackageContentLoaderResult contentLoaderResult = await _PackageFileContentLoader.LoadContent(packagePath, progress);

            if (!contentLoaderResult.TryPickT0(out PackageImportContainer? importContainer, out Error<ErrorData> error))
            {
                await _MessageService.SendNotification("Failed to load content", $"Failure details: {error.Value.ToDialogString(false)}. See log for more information.");
                AddToActivityLog($"Failed to log package content: {error.Value.ToDialogString()}", MessagePriority.Trace);
                return error;
            }
            importContainers.Add(importContainer);
        }
        return importContainers;
    }

    private void SetLastPackagePath(string lastPackageFilePath)
    {
        _LastInstalledPackage = lastPackageFilePath;
    }

    private async Task CheckDuplicateResourceKeys()
    {
        await _ConfigIssuesService.AnalyseConfigIssues(true);
        bool hasIssues = _ConfigIssuesService.HasResourceIssues;
        if (!hasIssues) return;

        // Only Xaml and Xamarin duplicates are logged key by key; duplicates of any other type get
        // no log line of their own.
        var duplicateXamlKeys = _ConfigIssuesService.ResourceDuplicates.Where(x => x.ItemType == Enums.ResourceType.Xaml);
        var duplicateXamarinKeys = _ConfigIssuesService.ResourceDuplicates.Where(x => x.ItemType == Enums.ResourceType.Xamarin);

        foreach (string key in duplicateXamlKeys.SelectMany(x => x.DuplicateKeys))
        {
            AddToActivityLog($"Duplicate xaml resource key: {key}");
        }

        foreach (string key in duplicateXamarinKeys.SelectMany(x => x.DuplicateKeys))
        {
            AddToActivityLog($"Duplicate xamarin resource key: {key}");
        }

        // The notification depends only on HasResourceIssues, so it is sent even when neither
        // filter above matched any entry.
        await _MessageService.SendNotification("Duplicate resource keys",
            $"By installing the package, some duplicate resource keys could be found. See config issues or package manager log for more details");
    }

    private async Task UninstallPackage(InstalledPackage? package)
    {
        if(package is null) return;
        // Focus starts on the negative button, and only a Yes result continues to the removal.
        YesNoCancelMessageResults result = await _MessageService.SendYesNoCancelRequest("Are you sure?",
            $"Are you sure you want to remove the selected package {package.PackageName}?", "uninstall_package", YesNoCancelDialogButtonFocus.Negative,true, YesNoCancelDialogResult.Yes);
        if (result.Result != YesNoCancelDialogResult.Yes) return;
        IProgress<clsDateString> progress = GetActivityLogProgress();
        // A false result means some items could not be removed; the toast warns about this, but
        // the remaining steps still run.
        bool allItemsRemoved = await _PackageManagerService.UninstallPackage(package, progress);
        // The saved notice is sent whether or not every item was removed.
        await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.Unspecified, null, true);
        if (!allItemsRemoved)
        {
            await ShowToast("Not all items for given package could be removed. See info messages for more detail.");
        }
        UpdateActivityLogView();
        // The selection is cleared locally and a ResetCurrentItemMessage is sent with this view
        // model as sender.
        CurrentItem = null;
        _Messenger.Send(new ResetCurrentItemMessage(this));
    }
}
