/*
 * Edits one shared macro code text, read from the cache entry named "macrocode", either whole or
 * one package region at a time. The full text lives in _FullCodeContainer. Each installed package
 * whose name appears in a #Region "name" ... #End Region '"name"" block gets its own container
 * holding just that block's body, and the editor shows whichever container is selected. Typing
 * flags the selected container as changed. Leaving or saving a changed package region can merge it
 * back into the full text, and Save writes the full text into the entry's WERTTEXT. Package
 * regions are rebuilt from the full text whenever installed packages reload or a message announces
 * that the macro code was updated.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using RenreNo.WPF.Business;
using RenreNo.WPF.Business.Helpers;
using RenreNo.WPF.Enums;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;
using RenreNo.WPF.ReturnValues;
using RenreNo.WPF.Settings;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using SiMon_Common;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using SiMon_Common.Models;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.PackageStorage;
using SiMon_Common.ReturnValues;
using SiMon_Compilation;
using System.ComponentModel;
using System.Diagnostics;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Data;
using SiMon_Common.Messages.Async;
using OneOf;

namespace RenreNo.WPF.ViewModels
{
    /// <summary>
    /// View Model for the macro code editor tab
    /// </summary>
    public partial class CommonMacroCodeViewModel : DevOpsViewModelCacheBase, ICanSave, ICanSaveCurrent, ICanSaveAll, ICleanUp
    {
        /// <summary>
        /// Private backing variables
        /// </summary>
        private bool _CurrentlyInitialising = true;

        /// <summary>
        /// Raised around programmatic assignments to CurrentEditorText so the setter does not treat
        /// them as user edits and does not flag or overwrite the selected container.
        /// </summary>
        private bool _CurrentlyChangingEditorText = false;

        /// <summary>
        /// False when the cache has no "macrocode" entry; SaveMacroCode and Revert then leave the
        /// entry alone.
        /// </summary>
        private bool _HasValidXNSystem = false;

        private clsXNSystem? _XNSystemEntry = null;

        /// <summary>
        /// The container whose code the editor shows and whose HasUnsavedChanges flag typing sets;
        /// Save, FindCodeElements and ApplyPackageChangesToFullCode all act on it.
        /// </summary>
        private CommonMacroCodeContainer _CurrentCodeContainer;

        /// <summary>
        /// Holds the complete macro code; package containers only hold copies of region bodies cut
        /// from it, and ApplyPackageChangesToFullCode merges them back in.
        /// </summary>
        private readonly CommonMacroCodeContainer _FullCodeContainer;

        private readonly List<InstalledPackage> _InstalledPackages = [];

        /// <summary>
        /// List behind PackageCommonMacroCodeRegionsView; SplitFullCodeIntoPackageRegions rebuilds
        /// it from the dictionary values plus the full-code container, and HasUnsavedCode scans it.
        /// </summary>
        private readonly List<CommonMacroCodeContainer> _PackageCommonMacroCodeRegions = [];

        /// <summary>
        /// Keyed by package name so containers survive a reload and are updated in place rather
        /// than recreated.
        /// </summary>
        private readonly Dictionary<string, CommonMacroCodeContainer> _PackageCommonMacroCodeRegionsDict = [];

        private readonly IPackageManagerService _PackageManagerService;

        private readonly IPackageStorageProvider _PackageStorageProvider;

        private readonly IDispatcherService _DispatcherService;

        private readonly List<FoundCodeElement> _FoundCodeElements = [];

        /// <summary>
        /// Set when an external update replaced the code while edits were pending;
        /// UnsavedCodeBackup then holds the full text as it was before the replacement.
        /// </summary>
        [ObservableProperty]
        private bool _HasUnsavedCodeBackup;

        [ObservableProperty]
        private string _UnsavedCodeBackup = "";

        [ObservableProperty]
        private bool _IsToolboxVisible;

        [ObservableProperty]
        private bool _HasCompileErrors;

        /// <summary>
        /// Last compile error from TestCode, reset to null after a successful compile.
        /// </summary>
        [ObservableProperty]
        private clsCodeCompileError? _CurrentCompileErrors = null;

        [ObservableProperty]
        private ICollectionView _InstalledPackagesView;

        [ObservableProperty]
        private ICollectionView _PackageCommonMacroCodeRegionsView;

        [ObservableProperty]
        private bool _IsFoundCodeElementsFlyoutOpen;

        [ObservableProperty]
        private ICollectionView _FoundCodeElementsView;

        /// <summary>
        /// Reads the macro code once from the cache entry, wraps it in the full-code container and
        /// sets up sorted views; the package region list stays empty until ReloadInstalledPackages
        /// runs from its command or from the InstalledPackagesChanged event.
        /// </summary>
        public CommonMacroCodeViewModel(DevOpsCache cache, IPackageManagerService packageManagerService, IDispatcherService dispatcherService, Interfaces.Services.IMessageService messageService, ILogger logger, IPackageStorageProvider packageStorageProvider)
            : base(cache, messageService, logger)
        {
            // Keeps the CurrentEditorText setter from flagging a container during setup, which
            // also matters because _CurrentCodeContainer is still unassigned when the editor text
            // is first set below.
            _CurrentlyInitialising = true;

            _PackageManagerService = packageManagerService;
            _PackageStorageProvider = packageStorageProvider;
            _DispatcherService = dispatcherService;

            PropertyChanged += CommonMacroCodeViewModel_PropertyChanged;

            packageStorageProvider.InstalledPackagesChanged += PackageStorageProvider_InstalledPackagesChanged;

            string codeText = "";

            // When the entry is missing, the editor starts with an empty string and saving later
            // only shows a toast.
            clsXNSystem? xnSystem = _Cache.GetXNSystemEntry("macrocode");

            if (xnSystem == null)
            {
                _HasValidXNSystem = false;
            }
            else
            {
                _HasValidXNSystem = true;
                _XNSystemEntry = xnSystem;

                codeText = xnSystem.WERTTEXT ?? "";
            }

            CurrentEditorText = codeText;

            // Flagged as selected here because it is not yet in the region list, so
            // SelectContainer cannot reach it before the first split.
            _FullCodeContainer = new CommonMacroCodeContainer(CommonMacroCodeType.AllCode)
            {
                Code = codeText,

                IsCurrentlySelected = true
            };

            _CurrentCodeContainer = _FullCodeContainer;

            #region CollectionViews

            InstalledPackagesView = CollectionViewSource.GetDefaultView(_InstalledPackages);

            InstalledPackagesView.SortDescriptions.Add(new SortDescription(nameof(InstalledPackage.PackageName), ListSortDirection.Ascending));

            PackageCommonMacroCodeRegionsView = CollectionViewSource.GetDefaultView(_PackageCommonMacroCodeRegions);

            // Sorting by container type first keeps the full-code container apart from the package
            // regions no matter where it sits in the list.
            PackageCommonMacroCodeRegionsView.SortDescriptions.Add(new SortDescription(nameof(CommonMacroCodeContainer.CommonMacroCodeType), ListSortDirection.Ascending));

            PackageCommonMacroCodeRegionsView.SortDescriptions.Add(new SortDescription(nameof(CommonMacroCodeContainer.PackageName), ListSortDirection.Ascending));

            FoundCodeElementsView = CollectionViewSource.GetDefaultView(_FoundCodeElements);

            FoundCodeElementsView.SortDescriptions.Add(new SortDescription(nameof(FoundCodeElement.Name), ListSortDirection.Ascending));

            #endregion

            // Subscribes to CommonMacroCodeHasBeenUpdatedMessage; CleanUp removes this
            // registration.
            RegisterMessageHandler();

            _CurrentlyInitialising = false;
        }

        #region Command accessors

        /// <summary>
        /// Every command getter builds a new command on each read, and each can-execute check
        /// returns true, so no command is ever disabled.
        /// </summary>
        public IAsyncRelayCommand SaveCommand
        {
            get
            {
                return new AsyncRelayCommand(Save, () => true);
            }
        }

        public IAsyncRelayCommand RevertCommand
        {
            get
            {
                return new AsyncRelayCommand(Revert, () => true);
            }
        }

        public IAsyncRelayCommand TestCodeCommand
        {
            get
            {
                return new AsyncRelayCommand(TestCode, () => true);
            }
        }

        public IAsyncRelayCommand ReloadInstalledPackagesCommand
        {
            get
            {
                return new AsyncRelayCommand(ReloadInstalledPackages, () => true);
            }
        }

        public IAsyncRelayCommand ChangeEditorCodeCommand
        {
            get
            {
                // The parameter is the container to show and goes straight to ChangeEditorCode,
                // which ignores null.
                return new AsyncRelayCommand<CommonMacroCodeContainer>(ChangeEditorCode, (CommonMacroCodeContainer _) => true);
            }
        }

        public IAsyncRelayCommand ApplyPackageChangesToFullCodeCommand
        {
            get
            {
                return new AsyncRelayCommand(ApplyPackageChangesToFullCode, () => true);
            }
        }

        public IAsyncRelayCommand FindCodeElementsCommand
        {
            get
            {
                return new AsyncRelayCommand(FindCodeElements, () => true);
            }
        }

        #endregion

        /// <summary>
        /// Bound by the editor to bind the code to.
        /// The actual xn_system entry is updated when the view is unloaded or saved
        /// </summary>
        public string CurrentEditorText
        {
            get => _CurrentEditorText;
            set
            {
                // Prevent events being triggered while the view is initialising
                if (!_CurrentlyInitialising && !_CurrentlyChangingEditorText)
                {
                    // Copying the text into the selected container keeps the edit when the editor
                    // later switches away; the flag feeds HasUnsavedCode and the merge prompt in
                    // ChangeEditorCode.
                    _CurrentCodeContainer.HasUnsavedChanges = true;

                    _CurrentCodeContainer.Code = value;

                    OnPropertyChanged(nameof(HasUnsavedCode));
                }

                // The backing field is updated in every case, so programmatic changes still reach
                // the bound editor.
                SetProperty(ref _CurrentEditorText, value);
            }
        }
        private string _CurrentEditorText = "";

        /// <summary>
        /// Setting for binding
        /// </summary>
        public bool HasUnsavedCode
        {
            get
            {
                // True when any container in the region list is flagged; the full-code container
                // only counts once SplitFullCodeIntoPackageRegions has added it to that list.
                return _PackageCommonMacroCodeRegions.Exists(x => x.HasUnsavedChanges);
            }
        }

        /// <summary>
        /// Refetches installed packages, then on the dispatcher refreshes the view, rebuilds the
        /// package regions from the full code and switches the editor back to the full code.
        /// </summary>
        private async Task ReloadInstalledPackages()
        {
            // Cleared before the fetch, so on failure the list stays empty and the method stops
            // after the toast and log entry.
            _InstalledPackages.Clear();

            InstalledPackagesResult installedPackagesResult = await _PackageStorageProvider.GetInstalledPackages();

            if (!installedPackagesResult.TryPickT0(out List<InstalledPackage> installedPackages, out OneOf.Types.Error<ErrorData> error))
            {
                await ShowToast("Error while trying to get installed packages");

                AddToActivityLog("Error while trying to get installed packages: " + error.ToDialogString(), MessagePriority.Error);

                return;
            }

            _InstalledPackages.AddRange(installedPackages);

            // The collection views are bound to the UI, so their refresh and the region rebuild
            // run through the dispatcher service.
            await _DispatcherService.InvokeAsync(async () =>
            {
                InstalledPackagesView?.Refresh();

                await SplitFullCodeIntoPackageRegions();

                await ChangeEditorCode(_FullCodeContainer);
            });
        }

        /// <summary>
        /// Goes through the full code string and updates existing code regions, creates new code regions for new packages, removes code regions for removed packages
        /// </summary>
        /// <returns></returns>
        private async Task SplitFullCodeIntoPackageRegions()
        {
            List<InstalledPackage> existingPackages = _InstalledPackages;

            string codeString = _FullCodeContainer.Code;

            List<CommonMacroCodeContainer> packages = [];

            // Kept for the stale-key check after the loop.
            var installedPackageNames = existingPackages.Select(x => x.PackageName).ToList();

            foreach (InstalledPackage package in existingPackages.ToList())
            {
                string? packageIdentifier = package.PackageName;

                // A package without a name cannot be matched to a region and is skipped.
                if (packageIdentifier == null)
                {
                    continue;
                }

                // Existing containers are refreshed in place; UpdatePackageCode also clears their
                // unsaved flag, so unmerged edits in them are replaced by the full code's version.
                if (_PackageCommonMacroCodeRegionsDict.TryGetValue(packageIdentifier, out CommonMacroCodeContainer? packageCodeContainer))
                {
                    // This package already exists in the dictionary, we need to just update the code
                    if (!UpdatePackageCode(codeString, packageCodeContainer))
                    {
                        // The region can no longer be read from the full code, so the package's
                        // container is dropped from both collections.
                        _PackageCommonMacroCodeRegionsDict.Remove(packageIdentifier);

                        if (packageCodeContainer != null)
                            _PackageCommonMacroCodeRegions.Remove(packageCodeContainer);

                        return;
                    }
                }
                else
                {
                    // This is a new package, extract the code and build the package item
                    string? packageCode = GetPackageRegionCode(codeString, packageIdentifier);

                    // A package with no region in the full code gets no container and does not
                    // appear in the list.
                    if (packageCode == null)
                    {
                        continue;
                    }

                    CommonMacroCodeContainer packageItem = new(CommonMacroCodeType.PackageCode, package)
                    {
                        Code = packageCode
                    };

                    _PackageCommonMacroCodeRegionsDict.Add(packageIdentifier, packageItem);

                    _PackageCommonMacroCodeRegions.Add(packageItem);
                }
            }

            // Check if there are any dictionary keys that do not exist anymore. We need to remove those
            HashSet<string> keyValsToRemove = [];
            // Keys of packages no longer installed are collected first and removed in a second
            // pass.
            foreach (var (key, _) in _PackageCommonMacroCodeRegionsDict)
            {
                if (!installedPackageNames.Contains(key))
                    keyValsToRemove.Add(key);
            }
            foreach (var key in keyValsToRemove)
            {
                _PackageCommonMacroCodeRegionsDict.Remove(key);
            }

            // The list is rebuilt wholesale from the dictionary with the full-code container added
            // last; the view's sort descriptions decide the displayed order.
            _PackageCommonMacroCodeRegions.Clear();

            _PackageCommonMacroCodeRegions.AddRange(_PackageCommonMacroCodeRegionsDict.Values);

            _PackageCommonMacroCodeRegions.Add(_FullCodeContainer);

            PackageCommonMacroCodeRegionsView?.Refresh();

            await Task.CompletedTask;
        }

        /// <summary>
        /// Copies the named region's body from fullCode into the container and clears its flag;
        /// returns false, leaving the container untouched, when the container or its name is null
        /// or the region is missing.
        /// </summary>
        private bool UpdatePackageCode(string fullCode, CommonMacroCodeContainer packageContainer)
        {
            if (packageContainer == null) return false;

            string? packageIdentifier = packageContainer.PackageName;

            if (packageIdentifier == null) return false;

            string? regionCode = GetPackageRegionCode(fullCode, packageIdentifier);

            if (regionCode == null) return false;

            packageContainer.Code = regionCode;

            // Since we are updating the package Code from the parent, there could not have been changes made on the custom code
            packageContainer.HasUnsavedChanges = false;

            return true;
        }

        private static string? GetPackageRegionCode(string codeString, string packageIdentifier)
        {
            // Identify packages using custom regions
            string regionRegexString = @$"[\s]*#Region ""{packageIdentifier}""([\s\S]*)#End Region '""{packageIdentifier}""[\s]*";

            // The capture group is greedy, so it runs to the last matching end marker; whitespace
            // around the markers is part of the match but not of the group, and the markers must
            // match case exactly.
            Regex regionRegex = new(regionRegexString);

            Match regionMatch = regionRegex.Match(codeString);

            if (regionMatch.Success)
            {
                // Example: for package Foo and the lines A, #Region "Foo", X, #End Region '"Foo"",
                // B, the result is the line break after the start marker, X, and the line break
                // before the end marker.
                return regionMatch.Groups[1]?.Value;
            }
            else
            {
                return null;
            }
        }

        private void Package_PropertyChanged(object? sender, PropertyChangedEventArgs e)
        {
            if (sender is not CommonMacroCodeContainer packageVm)
            {
                return;
            }

            if (string.Equals(e.PropertyName, nameof(CommonMacroCodeContainer.Code)))
            {
                Debug.WriteLine("Package code for package " + packageVm.PackageName + " changed");
            }
        }

        private void RegisterMessageHandler()
        {
            _Messenger.Register<CommonMacroCodeHasBeenUpdatedMessage>(this, HandleCommonMacroCodeHasBeenUpdatedMessage);
        }

        private void UnregisterMessageHandler()
        {
            _Messenger.Unregister<CommonMacroCodeHasBeenUpdatedMessage>(this);
        }

        /// <summary>
        /// Replies with the unfinished task so the sender can await the reload and read its boolean
        /// result.
        /// </summary>
        private void HandleCommonMacroCodeHasBeenUpdatedMessage(object recipient, CommonMacroCodeHasBeenUpdatedMessage message)
        {
            message.Reply(HandleCommonMacroCodeHasBeenUpdated(message));
        }

        /// <summary>
        /// Reloads the full code from the entry's WERTTEXT, first backing up the old full text when
        /// anything is flagged, then rebuilds the regions and selects the full-code container.
        /// </summary>
        private async Task<bool> HandleCommonMacroCodeHasBeenUpdated(CommonMacroCodeHasBeenUpdatedMessage message)
        {
            System.Diagnostics.Trace.TraceInformation("Updating current macro code.");

            if (HasUnsavedCode)
            {
                // The backup takes the full-code text only, so edits held in a package container
                // that were never merged are not part of it.
                UnsavedCodeBackup = _FullCodeContainer.Code;

                HasUnsavedCodeBackup = true;

                System.Diagnostics.Trace.TraceInformation("Creating a backup of the current editor text, since there have been unsaved changes.");
            }

            // Unlike Revert, this does not check _HasValidXNSystem; a missing entry yields an
            // empty string.
            _FullCodeContainer.Code = _XNSystemEntry?.WERTTEXT ?? "";

            _FullCodeContainer.HasUnsavedChanges = false;

            CurrentEditorText = _FullCodeContainer.Code;

            await SplitFullCodeIntoPackageRegions();

            SelectContainer(_FullCodeContainer);

            // Keeps the found-elements list in line with the reloaded code while the flyout is
            // open.
            if (IsFoundCodeElementsFlyoutOpen)
                await FindCodeElements();

            return true;
        }

        /// <summary>
        /// Switches the editor to another container; when leaving a changed package region, the
        /// user chooses to merge it, keep it unmerged, or stay.
        /// </summary>
        private async Task ChangeEditorCode(CommonMacroCodeContainer? containerToSwitchTo)
        {
            if (containerToSwitchTo == null)
            {
                return;
            }

            // Re-selecting the shown container would otherwise raise the merge prompt and reset
            // the editor text for nothing.
            if (containerToSwitchTo == _CurrentCodeContainer)
            {
                return;
            }

            // Update the custom code section, if this wasn't the full code block
            var currentPackage = _CurrentCodeContainer;

            var currentType = currentPackage.CommonMacroCodeType;

            var anyChanges = currentPackage.HasUnsavedChanges;

            // If this is a package-block and there have been unsaved changes, we need to ask the user if he wants to save them to the full code
            if (currentType == CommonMacroCodeType.PackageCode)
            {
                if (anyChanges)
                {
                    YesNoCancelDialogResult result = await AskUserIfHeWantsToApplyPartialChangesToFullCode();

                    // Cancel returns before anything switches, so the editor stays on the changed
                    // region; No moves on while the region keeps its edits and its unsaved flag.
                    switch (result)
                    {
                        case YesNoCancelDialogResult.Cancel:
                            await ShowToast("Cancelled");
                            return;
                        case YesNoCancelDialogResult.Yes:
                            await ApplyPackageChangesToFullCode();
                            break;
                        case YesNoCancelDialogResult.No:
                            await ShowToast("Changes have not been saved");
                            break;
                    }
                }

                // The target region is refreshed from the full code, which may have changed since it was last shown
                if (containerToSwitchTo.CommonMacroCodeType == CommonMacroCodeType.PackageCode)
                    UpdatePackageCode(_FullCodeContainer.Code, containerToSwitchTo);
            }
            else
            {
                // If the full code container is selected, we need to update the contained code (they are bound)
                var fullCode = _FullCodeContainer.Code;

                // The target is a package region; its body is re-read from the full code, which
                // may have been edited while the full code was shown.
                UpdatePackageCode(fullCode, containerToSwitchTo);
            }

            // Update the editor text
            _CurrentlyChangingEditorText = true;

            // The guard stops the setter from copying this text into a container or flagging it
            // merely because it is now displayed.
            CurrentEditorText = containerToSwitchTo.Code;

            _CurrentlyChangingEditorText = false;

            NotifyTabSwitch();

            // SelectContainer runs after the editor text is set, so during that assignment
            // _CurrentCodeContainer still names the old container; only the guard keeps it from
            // receiving the new text.
            SelectContainer(containerToSwitchTo);

            Trace.TraceInformation("Current package is: " + containerToSwitchTo.PackageName);

            if (IsFoundCodeElementsFlyoutOpen)
                await FindCodeElements();

            OnPropertyChanged(nameof(HasUnsavedCode));

            await Task.CompletedTask;
        }

        private async Task<YesNoCancelDialogResult> AskUserIfHeWantsToApplyPartialChangesToFullCode()
        {
            YesNoCancelMessageResults messageResult = await _MessageService.SendYesNoCancelRequest("Apply changes to full code?", "Do you want to apply changes to the full code?", "apply_package_changes_to_full_code", YesNoCancelDialogButtonFocus.Positive, defaultAnswer: YesNoCancelDialogResult.Yes);

            // A null result from the message service counts as Cancel.
            if (messageResult == null)
                return YesNoCancelDialogResult.Cancel;

            return messageResult.Result;
        }

        /// <summary>
        /// Only containers in the region list get their IsCurrentlySelected flag updated; the
        /// argument becomes the container the editor and Save act on.
        /// </summary>
        private void SelectContainer(CommonMacroCodeContainer? item)
        {
            foreach (var container in _PackageCommonMacroCodeRegions)
            {
                container.IsCurrentlySelected = container == item;
            }

            _CurrentCodeContainer = item;
        }

        /// <summary>
        /// Merges a changed package region into the full code first so the written text includes
        /// it, then writes the full text when anything is flagged and announces the save.
        /// </summary>
        private async Task Save()
        {
            // Apply package changes to the full code, if there are any package-block changes
            var containerType = _CurrentCodeContainer.CommonMacroCodeType;

            var anyChanges = _CurrentCodeContainer.HasUnsavedChanges;

            if (containerType == CommonMacroCodeType.PackageCode && anyChanges)
            {
                await ApplyPackageChangesToFullCode();
            }

            if (HasUnsavedCode)
            {
                string currentCode = _FullCodeContainer.Code;

                await SaveMacroCode(currentCode);

                // Only the full-code flag is cleared here; a merged package had its flag cleared
                // in ApplyPackageChangesToFullCode.
                _FullCodeContainer.HasUnsavedChanges = false;

                await _MessageService.SendToastMessage("Common macro code has been saved");

                // Other listeners learn that common macro code was saved through
                // SavableContent.CommonMacroCode.
                await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.CommonMacroCode);
            }

            OnPropertyChanged(nameof(HasUnsavedCode));

            // Check for code elements anew
            if (IsFoundCodeElementsFlyoutOpen)
            {
                await FindCodeElements();
            }

            await Task.CompletedTask;
        }

        /// <summary>
        /// Writes the text into the cached entry's WERTTEXT; without an entry it only shows a
        /// toast.
        /// </summary>
        private async Task SaveMacroCode(string code)
        {
            if (!_HasValidXNSystem || _XNSystemEntry == null)
            {
                await _MessageService.SendToastMessage("Host does not support saving common macro code");

                return;
            }

            _XNSystemEntry.WERTTEXT = code;
        }

        /// <summary>
        /// Discards edits by reloading the full code from the entry's WERTTEXT and clearing every
        /// listed container's flag; nothing happens unless something is flagged and the entry
        /// exists.
        /// </summary>
        private async Task Revert()
        {
            if (HasUnsavedCode)
            {
                if (_HasValidXNSystem && _XNSystemEntry != null)
                {
                    _FullCodeContainer.Code = _XNSystemEntry.WERTTEXT ?? "";

                    // Raised so the reloaded text is not copied into the selected container, which
                    // may still be a package region at this point.
                    _CurrentlyChangingEditorText = true;

                    CurrentEditorText = _FullCodeContainer.Code;

                    _CurrentlyChangingEditorText = false;

                    _FullCodeContainer.HasUnsavedChanges = false;

                    foreach (var container in _PackageCommonMacroCodeRegions)
                        container.HasUnsavedChanges = false;

                    // The editor now shows the full code, so the full-code container is selected
                    // to match; package containers keep their old code until a switch re-reads it
                    // from the full code.
                    SelectContainer(_FullCodeContainer);
                }
            }

            OnPropertyChanged(nameof(HasUnsavedCode));

            await Task.CompletedTask;
        }

        private async Task TestCode()
        {
            try
            {
                _MessageService.SendBusyMessage(true, "Testing macro code, please wait", false, _Cache.Identifier);

                MacroCodeCompileHelper compiler = new(_Cache);

                OneOf<OneOf.Types.True, clsCodeCompileError, ConfigurationIssue> testResult = await compiler.TestCommonMacroCode();

                // Success clears the error state, a compile error is stored for the error tab, and
                // a configuration issue is only shown as a toast.
                await testResult.Match(
                    _ => HandleSuccessfulMacroCodeCompilation(),
                    error => HandleUnsuccessfulMacroCodeCompilation(error),
                    configIssue => _MessageService.SendToastMessage(configIssue.Message));
            }
            catch (Exception ex)
            {
                await _MessageService.SendToastMessage("Exception during code compilation");

                _Logger.LogError(ex);
            }
            finally
            {
                // Runs in every case, so the busy indicator is cleared after an exception as well.
                _MessageService.SendBusyMessage(false, "", false, "");
            }
        }

        private async Task HandleSuccessfulMacroCodeCompilation()
        {
            HasCompileErrors = false;

            CurrentCompileErrors = null;

            await _MessageService.SendToastMessage("Successfully compiled macro code");
        }

        private async Task HandleUnsuccessfulMacroCodeCompilation(clsCodeCompileError errorItem)
        {
            HasCompileErrors = true;

            CurrentCompileErrors = errorItem;

            await _MessageService.SendToastMessage("Error while trying to compile common macro code, see compile error tab");
        }

        /// <summary>
        /// Searches the selected container's code, which is not always the full code, and opens the
        /// flyout only when something is found; with no results the flyout closes and a toast says
        /// so.
        /// </summary>
        private async Task FindCodeElements()
        {
            _FoundCodeElements.Clear();

            try
            {
                var code = _CurrentCodeContainer.Code;

                List<FoundCodeElement> results = CodeElementFinder.TryFindCodeElements(code);

                _FoundCodeElements.AddRange(results);

                bool foundItems = _FoundCodeElements.Count > 0;

                IsFoundCodeElementsFlyoutOpen = foundItems;

                if (!foundItems)
                {
                    await ShowToast("No code elements found");
                }
            }
            finally
            {
                // Refreshed in finally so the cleared list is shown even when the finder throws.
                FoundCodeElementsView?.Refresh();
            }

            await Task.CompletedTask;
        }

        /// <summary>
        /// Writes the selected package region back into the full code by replacing the whole region
        /// match, markers and surrounding whitespace included, with a freshly built block; does
        /// nothing when the full code is selected.
        /// </summary>
        private async Task ApplyPackageChangesToFullCode()
        {
            CommonMacroCodeContainer fullCode = _FullCodeContainer;

            CommonMacroCodeContainer? currentEditedControl = _CurrentCodeContainer;

            if (currentEditedControl == null)
                return;

            if (currentEditedControl.CommonMacroCodeType == CommonMacroCodeType.AllCode)
                return;

            string? packageIdentifier = currentEditedControl.PackageName;

            string fullCodeString = fullCode.Code;

            // First we remove the current regions content, if it is contained in the full code
            string regionRegexString = @$"[\s]*#Region ""{packageIdentifier}""([\s\S]*)#End Region '""{packageIdentifier}""[\s]*";

            // Same pattern as GetPackageRegionCode, so any region that could be extracted can also
            // be found and replaced here.
            Regex regionRegex = new(regionRegexString);

            // Check if the current file still contains the package region
            Match regionMatch = regionRegex.Match(fullCodeString);

            // When the region is gone from the full code, nothing is merged and the package keeps
            // its unsaved edits.
            if (regionMatch.Success)
            {
                string updatedPackageContent = BuildNewPackageContent(currentEditedControl);

                // Example: for package Foo with code "  X  ", the match becomes two line breaks,
                // the start marker, a blank line, X, a blank line, the end marker and three line
                // breaks.
                fullCodeString = regionRegex.Replace(fullCodeString, updatedPackageContent);
            }
            else
            {
                await ShowToast("Package region not found in full code, changes have not been applied");

                return;
            }

            // The region counts as merged once its content is written into the full code.
            currentEditedControl.HasUnsavedChanges = false;

            // Only the container's code changes, so the editor keeps showing the package region;
            // the full-code flag is what makes Save write this text.
            fullCode.Code = fullCodeString;

            fullCode.HasUnsavedChanges = true;

            await Task.CompletedTask;
        }

        /// <summary>
        /// Rebuilds a region block around the package's trimmed code, with markers in the form the
        /// region pattern expects; trimming keeps a region from gaining blank lines when it is
        /// extracted and rewritten repeatedly.
        /// </summary>
        private string BuildNewPackageContent(CommonMacroCodeContainer package)
        {
            string? packageIdentifier = package.PackageName;

            StringBuilder stringBuilder = new();

            stringBuilder.AppendLine();

            stringBuilder.AppendLine();

            stringBuilder.AppendFormat(@"#Region ""{0}""", packageIdentifier).AppendLine();

            stringBuilder.AppendLine();

            stringBuilder.AppendLine(package.Code.Trim());

            stringBuilder.AppendLine();

            stringBuilder.AppendFormat(@"#End Region '""{0}""", packageIdentifier).AppendLine();

            stringBuilder.AppendLine();

            stringBuilder.AppendLine();

            return stringBuilder.ToString();
        }

        #region ICanSave

        /// <summary>
        /// Reports the same flag-based state that Save checks.
        /// </summary>
        public bool HasUnsavedContent() => HasUnsavedCode;

        /// <summary>
        /// SaveAll and SaveCurrent both run Save, since this tab holds a single macro code text.
        /// </summary>
        public async Task SaveAll()
        {
            await Save();
        }

        public async Task SaveCurrent()
        {
            await Save();
        }

        #region ICleanUp

        /// <summary>
        /// Only the messenger registration is removed here.
        /// </summary>
        public void CleanUp()
        {
            UnregisterMessageHandler();
        }

        #endregion

        #endregion

        private void CommonMacroCodeViewModel_PropertyChanged(object? sender, PropertyChangedEventArgs e)
        {
            if (string.Equals(e.PropertyName, nameof(CurrentEditorText)))
            {
            }
        }

        /// <summary>
        /// Every change to installed packages reloads them, rebuilds the regions and switches the
        /// editor back to the full code.
        /// </summary>
        private async void PackageStorageProvider_InstalledPackagesChanged(object? sender, EventArgs e)
        {
            await ReloadInstalledPackages();
        }

        /// <summary>
        /// Helpers
        /// </summary>
        private void NotifyTabSwitch()
        {
            // Sent after every container switch in ChangeEditorCode.
            TabHasBeenSwitchedMessage tabHasBeenSwitchedMessage = new();

            _Messenger.Send(tabHasBeenSwitchedMessage);
        }
    }
}
