/*
 * Acts as the host view model for a macro editor: it loads datakonfigs, macro templates and pages
 * into observable collections, opens either the global configuration or a page as the editor
 * workspace, and tracks which parts hold unsaved changes. The editor control calls back through
 * the IMacroEditorCommandReceiver members, and each one forwards to a private method here.
 * ApplyChanges is the central save path. It checks every workspace for issues, turns each item
 * cache into datakonfigs and macros in the shared cache, writes each serialised item cache into
 * its configuration datakonfig, and then clears the unsaved state. Messenger registrations connect
 * this class to macro triggering, macro toggling and save notifications, and CleanUp removes them.
 * Page import and export go through file and dialog prompts before the page service is changed.
 */
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using Newtonsoft.Json;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2;
using PelroVan.WPF.MacroEditorV2.Business;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Services;
using PelroVan.WPF.MacroEditorV2.Windows;
using SiMon_Common;
using SiMon_Common.Enums;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.MacroEditor.Interfaces.Services;
using SiMon_Common.MacroEditor.Utility;
using SiMon_Common.Messages.Async;
using SiMon_Common.Models;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;
using RenreNo.WPF.Services;
using Simon_MobileAppWebsocketVBHandler;
using MacroEditorSettings = PelroVan.WPF.MacroEditorV2.Models.MacroEditorSettings;

namespace RenreNo.WPF.ViewModels;

public partial class MacroEditorViewModel : DevOpsViewModelCacheBase,
    ICanSaveCurrent, ICanSaveAll,
    IMacroEditorCommandReceiver
{
    #region Fields

    /// <summary>
    /// Created lazily by CreateDKsForNewTemplate and reused for every later datakonfig save, so all
    /// those saves share one cancellation token.
    /// </summary>
    private CancellationTokenSource? _TokenSource;
    /// <summary>
    /// Set in the constructor only when the cache already holds the global editor configuration
    /// datakonfig, and stays null otherwise. ResetConfigBasedOnConfigDK reads it for the global
    /// workspace and does nothing when it is null.
    /// </summary>
    private readonly clsDataKonfig? _EditorConfigDK;
    private readonly InstanceSettings _InstanceSettings;

    private readonly DevOpsSaveDataService _SaveDataService;
    private readonly IPackageManagerService _PackageManagerService;
    private readonly IWebsocketSender _WebsocketSender;
    private readonly IPageService _PageService;

    private readonly IExecuteMacroService _ExecuteMacroService;
    private readonly IMacroTriggerParserService _MacroTriggerParserService;

    private readonly IEditorItemFinderService _EditorItemFinderService;
    private readonly IEditorMacroSNameGenerator _SNameGenerator;
    private readonly IMacroEditorCacheService _MacroEditorCacheService;
    private readonly IEditorWorkspaceService _EditorWorkspaceService;
    private readonly IUserCreatedDatakonfigService _UserCreatedDatakonfigService;
    private readonly IEditorWindowHostService _EditorWindowHostService;
    private readonly IEditorItemCacheLoadingService _CacheLoadingService;

    /// <summary>
    /// Save types that make HandleItemsHaveBeenSavedMessage reload collections. A save of any other
    /// type, such as SavableContent.Macro, is ignored by that handler.
    /// </summary>
    private static readonly List<SavableContent> _RelevantSaveTypesForRefresh =
    [
        SavableContent.MacroTemplate,
        SavableContent.DK,
        SavableContent.Unspecified
    ];

    #endregion

    #region Observable Properties
    /// <summary>
    /// Rebuilt by LoadDataKonfigs. On a basic instance it holds only trigger and user-created
    /// datakonfigs, and otherwise it holds every cached datakonfig.
    /// </summary>
    [ObservableProperty] private ObservableCollection<clsDataKonfig> _AvailableDataKonfigs = [];
    /// <summary>
    /// Rebuilt by LoadTemplates, which keeps only the templates whose metadata parses as valid.
    /// </summary>
    [ObservableProperty] private ObservableCollection<clsMacroVorlage> _AvailableTemplates = [];
    [ObservableProperty] private bool _EditorHasUnsavedContent;
    [ObservableProperty] private WorkspaceType _CurrentWorkspaceContext;
    [ObservableProperty] private string _ReadableWorkspaceContext = "";
    [ObservableProperty] private EditorPage? _CurrentPage;
    [ObservableProperty] private bool _GlobalConfigIsUnsaved;
    [ObservableProperty] private bool _GlobalConfigHasIssues;
    [ObservableProperty] private bool _AnyConfigIssues;
    /// <summary>
    /// Chosen once in the constructor from the instance type: Basic for a basic instance and High
    /// for any other.
    /// </summary>
    [ObservableProperty] private static EditorPrivileges _Privileges;
    [ObservableProperty] private clsUserProfile _Profile;

    [ObservableProperty] private MacroEditorSettings _EditorSettings;
    #endregion

    /// <summary>
    /// Pages edited since the last successful ApplyChanges. Being a set, it holds each page once
    /// however many edits arrive. HasUnsavedContent counts it, RemovePage removes from it, and
    /// ApplyChanges empties it.
    /// </summary>
    private readonly HashSet<EditorPage> _UnsavedPages = [];

    #region Constructor

    /// <summary>
    /// Stores the injected services, then derives privileges and editor settings from the instance
    /// type. It also registers this instance as the command receiver of the control view model, so
    /// that control's commands arrive in the explicit interface members below.
    /// </summary>
    public MacroEditorViewModel(DevOpsCache cache, DevOpsSaveDataService saveDataService,
        IPackageManagerService packageManagerService,
        ILogger logger, IWebsocket socket, IWebsocketSender websocketSender,
        ISimonDialogService dialogService, IMessageService messageService, IPageService pageService,
        IExecuteMacroService executeMacroService, IMacroTriggerParserService macroTriggerParserService,
        IEditorItemFinderService editorItemFinderService, IEditorMacroSNameGenerator sNameGenerator,
        IMacroEditorViewModel macroEditorViewModel, IMacroEditorCacheService macroEditorCacheService,
        IEditorWorkspaceService editorWorkspaceService, IUserCreatedDatakonfigService userCreatedDatakonfigService,
        IEditorWindowHostService editorWindowHostService, IEditorItemCacheLoadingService cacheLoadingService,
        clsUserProfile profile, InstanceSettings instanceSettings) : base(cache, messageService, logger)
    {
        // A basic instance gets Basic privileges, and any other instance type gets High.
        Privileges = instanceSettings.DevOpsType.IsBasicDevOps() ? EditorPrivileges.Basic : EditorPrivileges.High;

        Socket = socket;
        _WebsocketSender = websocketSender;
        DialogService = dialogService;
        MacroEditorControlViewModel = macroEditorViewModel;
        _MacroEditorCacheService = macroEditorCacheService;
        _EditorWorkspaceService = editorWorkspaceService;
        // Registration happens in the constructor, so editor control commands can reach this
        // instance before any navigation has taken place.
        macroEditorViewModel.RegisterCommandReceiver(this);

        _PackageManagerService = packageManagerService;
        _PageService = pageService;

        _SaveDataService = saveDataService;
        _ExecuteMacroService = executeMacroService;
        _MacroTriggerParserService = macroTriggerParserService;

        _EditorItemFinderService = editorItemFinderService;
        _SNameGenerator = sNameGenerator;
        _UserCreatedDatakonfigService = userCreatedDatakonfigService;
        _EditorWindowHostService = editorWindowHostService;
        _CacheLoadingService = cacheLoadingService;

        _Profile = profile;

        _InstanceSettings = instanceSettings;

        // ControlMessenger is the same instance as the base messenger. Messages sent "to the
        // control" and the save notifications registered on _Messenger therefore travel over one
        // messenger.
        ControlMessenger = _Messenger;

        // The global configuration datakonfig is looked up only once. A datakonfig created later
        // is not picked up by _EditorConfigDK.
        var globalDK = TryFindGlobalConfigDK();
        if (globalDK != null) _EditorConfigDK = globalDK;

        // Eraser mode is enabled for every instance type except basic ones.
        EditorSettings = GenerateEditorSettings(instanceSettings);

        // Handlers are registered before the Cache change is raised, so any message sent while
        // bindings react is already received.
        RegisterMessageHandler();
        OnPropertyChanged(nameof(Cache));
    }

    #endregion

    #region Public Properties

    /// <summary>
    /// Each read of this property builds a new command. The command runs the full reload of
    /// datakonfigs, templates and pages.
    /// </summary>
    public IAsyncRelayCommand UpdateEditorItemCollectionCommand => new AsyncRelayCommand(UpdateEditorItemCollection);
    public ISimonDialogService DialogService { get; }
    public IMacroEditorViewModel MacroEditorControlViewModel { get; }
    public IMessenger ControlMessenger { get; }
    public IWebsocket Socket { get; }
    /// <summary>
    /// Both page collections belong to the page service, which can replace their contents. This
    /// view model only exposes them for binding and hooks their change events.
    /// </summary>
    public ObservableCollection<EditorPage> AvailablePages => _PageService.AvailablePages;
    public ObservableCollection<EditorPage> UnlistedPages => _PageService.UnlistedPages;

    #endregion

    #region Events

    /// <summary>
    /// First refreshes every collection and only then opens the global configuration. The landing
    /// workspace therefore sees the freshly loaded datakonfigs, templates and pages.
    /// </summary>
    public override async void OnNavigation(object? payload)
    {
        base.OnNavigation(payload);
        await UpdateEditorItemCollection();
        InitialiseEditorLandingPage();
    }

    #endregion

    #region Public Functions

    /// <summary>
    /// Counts the global configuration flag and the tracked unsaved pages. EditorHasUnsavedContent
    /// is not part of this check.
    /// </summary>
    public bool HasUnsavedContent() => GlobalConfigIsUnsaved || _UnsavedPages.Count > 0;

    /// <summary>
    /// Saving the current workspace and saving everything follow the same path, because both send
    /// the same save message.
    /// </summary>
    public async Task SaveCurrent()
    {
        await SaveEditor();
    }

    public async Task SaveAll()
    {
        await SaveEditor();
    }

    /// <summary>
    /// Asks for the save by message rather than by a direct call. Whatever receives
    /// SaveCurrentConfigurationMessage on ControlMessenger performs the work, and this method
    /// returns as soon as Send has returned.
    /// </summary>
    private async Task SaveEditor()
    {
        var message = new SaveCurrentConfigurationMessage();
        ControlMessenger.Send(message);
        await Task.CompletedTask;
    }

    /// <summary>
    /// Opens the requested workspace and, only if the load reports success, updates the title and
    /// logs the switch. A null instruction, a page change with no page, or a workspace type other
    /// than the two handled ones leaves everything unchanged.
    /// </summary>
    private async Task ChangeWorkspace(ChangeEditorWorkspaceData? instruction)
    {
        if (instruction == null) return;

        var changeType = instruction.WorkspaceType;
        var page = instruction.Page;
        var manager = instruction.WorkspaceManager;

        switch (changeType)
        {
            case WorkspaceType.GlobalConfiguration:
            {
                // LoadGlobalConfiguration as shown always returns true, so the title update is
                // reached after every global configuration request.
                var loadResult = LoadGlobalConfiguration();
                if (!loadResult) return;

                UpdateWorkspaceTitle(changeType);
                AddToActivityLog("Workspace context is now the global configuration");
                break;
            }
            case WorkspaceType.Page:
            {
                // A page request without a page is ignored before any message is sent.
                if (page == null) return;

                var loadResult = LoadPage(page, false, manager);
                if (!loadResult) return;

                UpdateWorkspaceTitle(WorkspaceType.Page, page);
                AddToActivityLog($"Workspace context is now page {page.PageHeader}");
                break;
            }
        }

        await Task.CompletedTask;
    }

    /// <summary>
    /// Runs after a workspace switch has already happened, and only refreshes the title. An
    /// instruction whose Page is null is ignored, and that includes a global configuration
    /// notification that carries no page.
    /// </summary>
    private async Task WorkspaceChanged(ChangeEditorWorkspaceData? instruction)
    {
        if (instruction == null) return;
        var page = instruction.Page;
        if (page == null) return;
        UpdateWorkspaceTitle(instruction.WorkspaceType, page);
        await Task.CompletedTask;
    }

    /// <summary>
    /// Produces the readable title: "Global configuration" for the global workspace and "Page: "
    /// followed by the header for a page. A page request with a null page keeps the previous title.
    /// </summary>
    private void UpdateWorkspaceTitle(WorkspaceType type, EditorPage? page = null)
    {
        switch (type)
        {
            case WorkspaceType.GlobalConfiguration:
                ReadableWorkspaceContext = "Global configuration";
                break;
            case WorkspaceType.Page:
            {
                if (page == null) return;
                ReadableWorkspaceContext = page != null ? $"Page: {page.PageHeader}" : "Page?";
                break;
            }
        }
    }

    /// <summary>
    /// Called when the editor reports an item cache change. It always sets the editor-wide flag,
    /// then marks whichever workspace CurrentWorkspaceContext names. For a page this is
    /// CurrentPage, which is flagged and added to _UnsavedPages. When the context is Page but
    /// CurrentPage is null, only the editor-wide flag is set.
    /// </summary>
    private async Task SetCurrentWorkspaceToUnsaved()
    {
        EditorHasUnsavedContent = true;
        switch (CurrentWorkspaceContext)
        {
            case WorkspaceType.GlobalConfiguration:
                GlobalConfigIsUnsaved = true;
                break;
            case WorkspaceType.Page:
            {
                var currentPage = CurrentPage;
                if (currentPage == null) return;
                currentPage.HasUnsavedChanges = true;
                // The set already holds the page, so only its flag needed setting. Returning here
                // skips nothing else, because no step follows the switch apart from the completed
                // task.
                if (_UnsavedPages.Contains(currentPage)) return;
                _UnsavedPages.Add(currentPage);
                break;
            }
        }

        await Task.CompletedTask;
    }

    /// <summary>
    /// Derives the editor control settings from the instance type. Eraser mode is on for every
    /// non-basic instance.
    /// </summary>
    private MacroEditorSettings GenerateEditorSettings(InstanceSettings instanceSettings)
    {
        var isBasicDevOps = instanceSettings.DevOpsType.IsBasicDevOps();

        return new MacroEditorSettings
        {
            EnableEraserMode = isBasicDevOps == false
        };
    }

    /// <summary>
    /// Both lookups go through the workspace service. Either can return null, for example when a
    /// page's cache is not loaded, and every caller checks for that.
    /// </summary>
    private EditorItemCache? GetGlobalItemCache() => _EditorWorkspaceService.GetGlobalItemCache();
    private EditorItemCache? GetItemCache(EditorPage page) => _EditorWorkspaceService.GetItemCache(WorkspaceType.Page, page);

    /// <summary>
    /// Removes the message registrations, so this instance no longer reacts to trigger, toggle,
    /// occurrence or save messages.
    /// </summary>
    public void CleanUp()
    {
        UnregisterMessageHandler();
    }
    #endregion

    #region Implementation Of IMacroEditorCommandReceiver

    /// <summary>
    /// The control's save command runs the full ApplyChanges path, which includes the issue check
    /// that can block saving.
    /// </summary>
    async Task IMacroEditorCommandReceiver.Save()
    {
        await ApplyChanges();
    }

    async Task IMacroEditorCommandReceiver.AddPage(EditorPage page)
    {
        await AddNewPage(page);
    }

    async Task IMacroEditorCommandReceiver.RemovePage(EditorPage page)
    {
        await RemovePage(page);
    }

    async Task IMacroEditorCommandReceiver.UpdatePageProperties(EditorPage page)
    {
        await UpdatePageProperties(page);
    }

    /// <summary>
    /// Activate and deactivate differ only in the flag passed on. Both operate on the page's loaded
    /// cache.
    /// </summary>
    async Task IMacroEditorCommandReceiver.ActivateAllPageMacros(EditorPage page)
    {
        await TogglePageMacros(page, true);
    }

    async Task IMacroEditorCommandReceiver.DeactivateAllPagesMacros(EditorPage page)
    {
        await TogglePageMacros(page, false);
    }

    async Task IMacroEditorCommandReceiver.ChangeWorkspace(ChangeEditorWorkspaceData instruction)
    {
        await ChangeWorkspace(instruction);
    }

    async Task IMacroEditorCommandReceiver.WorkspaceChanged(ChangeEditorWorkspaceData instruction)
    {
        await WorkspaceChanged(instruction);
    }

    /// <summary>
    /// An item cache change from the control marks the current workspace as unsaved.
    /// </summary>
    async Task IMacroEditorCommandReceiver.EditorItemCacheUpdated()
    {
        await SetCurrentWorkspaceToUnsaved();
    }

    async Task IMacroEditorCommandReceiver.CheckCachesInSync()
    {
        await CheckForSyncIssues();
    }

    async Task IMacroEditorCommandReceiver.CheckForIssues()
    {
        await CheckForIssuesAndSetStatus();
    }

    async Task IMacroEditorCommandReceiver.ShowIssuesForPage(EditorPage page)
    {
        await CheckIssuesForPage(page);
    }

    async Task IMacroEditorCommandReceiver.ClearPage(EditorPageWrapper wrapper)
    {
        await ClearPageContent(wrapper);
    }

    async Task IMacroEditorCommandReceiver.ExportPage(EditorPage page)
    {
        await ExportPageConfiguration(page);
    }

    async Task IMacroEditorCommandReceiver.ExportAllPages()
    {
        await ExportAllPageConfiguration();
    }

    async Task IMacroEditorCommandReceiver.ImportPage()
    {
        await ImportPageConfiguration();
    }

    async Task IMacroEditorCommandReceiver.ReloadPage(EditorPageWrapper wrapper)
    {
        await ReloadPageIfNecessary(wrapper);
    }

    async Task IMacroEditorCommandReceiver.RestoreHiddenPage(EditorPage page)
    {
        await RestoreHiddenPage(page);
    }

    async Task IMacroEditorCommandReceiver.PreviewHiddenPage(EditorPage page)
    {
        await PreviewHiddenPage(page);
    }

    /// <summary>
    /// Flushes pending edits, asks for an export file, and loads it. Missing data of any kind stops
    /// the import with a toast. After the user accepts the import overview, the method creates the
    /// needed datakonfigs, adapts the cache to this instance, adds the page and saves again.
    /// </summary>
    private async Task ImportPageConfiguration()
    {
        var usedCache = _Cache;
        var log = _Logger;

        // Saving first keeps unsaved edits from being mixed with the page that is about to be
        // imported.
        if (EditorHasUnsavedContent) await SaveAll();

        var receivedFilepath = await AskUserForExportPageFileLocation();
        if (receivedFilepath == null) return;
        var importSuccessFul = EditorPageExportLoader.TryLoadingPageExportFile(receivedFilepath, log,
            out var import);

        // The import is rejected when loading fails or when the export lacks its item cache or
        // page information. Both parts are needed further down.
        if (!importSuccessFul || import == null || import.ItemCache == null || import.PageInformation == null)
        {
            await ShowToast("Could not load export, see log files for more information");
            return;
        }

        var itemCache = import.ItemCache;
        var pageInformation = import.PageInformation;

        // The response is read right after Send returns, so the window's handler has to fill
        // Response during the send. The toolkit messenger invokes handlers synchronously.
        var importMessage = new OpenPageImportOverviewWindowMessage(usedCache, import);
        var messenger = DialogService.GetMessenger();
        messenger.Send(importMessage);
        var importResult = importMessage.Response;

        // A missing response counts as a rejection, just as ImportAccepted being false does.
        if (importResult is not { ImportAccepted: true })
        {
            return;
        }
        // The datakonfigs must exist in the cache before UpdateCacheForImport rewrites the item
        // cache against that same cache.
        CreateMissingDKsIfNecessary(import, importResult);

        itemCache.UpdateCacheForImport(usedCache, log, _SNameGenerator);

        // The new page takes its name and description from the export. Its content comes from the
        // imported item cache.
        var pageToAdd = EditorPage.Create(pageInformation.Name, pageInformation.Description);
        var pageWasAddedSuccessful = await AddNewPage(pageToAdd, itemCache);

        // Runs a second save once the page has been added, provided the add left unsaved content
        // behind.
        if (EditorHasUnsavedContent) await SaveAll();

        if (!pageWasAddedSuccessful) return;
        await ShowToast($"Import complete");
    }

    /// <summary>
    /// Adds to the cache only those exported datakonfigs whose names the user selected in the
    /// import window. A selected name that has no exported datakonfig is skipped. For example, an
    /// export with A, B and a second A, plus a selection of A and C, creates only the first A.
    /// </summary>
    private void CreateMissingDKsIfNecessary(EditorPageExport exportItem, PageImportResult resultItem)
    {
        var dks = exportItem.DataKonfigs;
        // Duplicate sNames are removed first because ToDictionary throws on a repeated key.
        var distinctDks = Distinct(dks);
        var datakonfigMap = distinctDks.ToDictionary(x => x.sName, x => x);

        var dkList = resultItem.DKsToCreate;
        foreach (var dkName in dkList)
        {
            if (!datakonfigMap.TryGetValue(dkName, out var dk)) continue;
            dk.ID = -42069;
            _Cache.AddNewDataKonfig(dk);
        }
    }

    /// <summary>
    /// Saves pending edits, then asks for a directory and a file name. Cancelling either prompt
    /// ends the export silently. An existing export file needs an explicit Yes before it is
    /// overwritten, and the result is reported as a toast.
    /// </summary>
    private async Task ExportPageConfiguration(EditorPage? item)
    {
        if (item == null) return;
        if (EditorHasUnsavedContent) await SaveAll();

        var directoryPath = await OpenDirectorySelector(true);
        if (directoryPath == null) return;

        var suggestion = EditorPageExporter.GeneratePageHeaderFileNameSuggestion(item);
        var filename = await GetUserInput("Please enter a file name for the export file", "Enter file name",
            suggestion);
        if (filename == null) return;

        var exporter = new EditorPageExporter(_Cache, _PackageManagerService, _Logger, Messenger);
        var shouldOverwrite = false;
        var doesAnyFileAlreadyExist = exporter.DoesPageExportAlreadyExist(item, directoryPath, filename);
        if (doesAnyFileAlreadyExist)
        {
            // The dialog focuses the negative button, so confirming with the keyboard does not
            // overwrite by accident. Both No and Cancel abort here.
            var userInput = await DialogService.SendYesNoCancelRequest("A file already exists",
                "Overwrite the already existing file ?", "", YesNoCancelDialogButtonFocus.Negative);
            if (userInput.Result == YesNoCancelDialogResult.No) return;
            if (userInput.Result == YesNoCancelDialogResult.Cancel) return;
            shouldOverwrite = userInput.Result == YesNoCancelDialogResult.Yes;
        }

        var result = await exporter.ExportPageConfiguration(item, directoryPath, filename, shouldOverwrite);
        if (result)
        {
            await ShowToast("Export complete");
        }
        else
        {
            await ShowToast("Could not export page, see log files for more information");
        }
    }

    /// <summary>
    /// Exports every listed page into one directory. With no pages it returns before any prompt.
    /// Pending edits are saved after the directory has been chosen and before the files are
    /// written.
    /// </summary>
    private async Task ExportAllPageConfiguration()
    {
        if (AvailablePages.Count == 0) return;

        var directoryPath = await OpenDirectorySelector(true);
        if (directoryPath == null) return;

        if (EditorHasUnsavedContent)
        {
            await SaveAll();
        }

        var exporter = new EditorPageExporter(_Cache, _PackageManagerService, _Logger, Messenger);
        var shouldOverwrite = false;
        // The check covers all listed pages at once. One existing file is enough to ask about
        // overwriting.
        var doesAnyFileAlreadyExist = exporter.DoesPageExportAlreadyExist(AvailablePages.ToList(), directoryPath);
        if (doesAnyFileAlreadyExist)
        {
            var userInput = await DialogService.SendYesNoCancelRequest("A file already exists",
                "Overwrite the already existing file ?", "", YesNoCancelDialogButtonFocus.Negative);
            // A No answer ends the export, and only a Yes answer sets overwriting.
            if (userInput.Result == YesNoCancelDialogResult.No) return;
            shouldOverwrite = userInput.Result == YesNoCancelDialogResult.Yes;
        }

        // A single false result covers all pages, so the toast cannot say which page failed.
        var success = await exporter.ExportPageConfiguration(AvailablePages.ToList(), directoryPath, shouldOverwrite);
        if (success)
        {
            await ShowToast("Export complete");
        }
        else
        {
            await ShowToast("Export of one or more pages failed, see log files for more information");
        }
    }

    /// <summary>
    /// Offers a single-file picker filtered to page exports and returns the first chosen path. It
    /// returns null when the picker is cancelled or returns no paths.
    /// </summary>
    private async Task<string?> AskUserForExportPageFileLocation()
    {
        var filepathList = await GetFilePathInput("SiMon page file (*.pageexport)||All files (*.*)|(*.*)", false);
        if (filepathList == null || filepathList.Count == 0) return null;
        var filepath = filepathList[0];
        return filepath;
    }

    /// <summary>
    /// DistinctBy keeps the first datakonfig for each sName. For example, [A(1), B, A(2)] becomes
    /// [A(1), B].
    /// </summary>
    private static List<clsDataKonfig> Distinct(List<clsDataKonfig> dks)
    {
        return dks
            .Select(x => new { SName = x.sName, DK = x })
            .DistinctBy(x => x.SName)
            .Select(x => x.DK)
            .ToList();
    }

    #endregion

    #region Command handling

    /// <summary>
    /// The landing workspace is always the global configuration.
    /// </summary>
    [RelayCommand]
    private void InitialiseEditorLandingPage()
    {
        LoadGlobalConfiguration();
    }

    /// <summary>
    /// Hands every listed page, as a snapshot list, to whoever handles PreloadPagesMessage. Pages
    /// added later are not part of that message.
    /// </summary>
    [RelayCommand]
    private void PreloadPages()
    {
        var pages = _PageService.AvailablePages.ToList();
        var preloadMessage = new PreloadPagesMessage(pages);
        Messenger.Send(preloadMessage);
    }

    #endregion

    #region Private Functions

    /// <summary>
    /// A null value stored under the key is treated the same as a missing key.
    /// </summary>
    private clsDataKonfig? TryFindGlobalConfigDK()
    {
        if (_Cache.NewDKCacheDictionary.TryGetValue("xNetMacroEditorConfig", out var editorConfigDK) &&
            editorConfigDK != null) return editorConfigDK;

        return null;
    }

    /// <summary>
    /// Always returns a datakonfig. If the pages datakonfig is missing or null, a new empty one is
    /// built, added to the cache and announced as a datakonfig save, so listeners reload.
    /// </summary>
    internal async Task<clsDataKonfig> TryFindPagesDK()
    {
        var dkname = "xNetMacroEditorPages";
        if (!_Cache.NewDKCacheDictionary.TryGetValue(dkname, out var pagesDK) || pagesDK == null)
        {
            AddToActivityLog("Pages datakonfig does not exist, trying to create it", MessagePriority.Warning);
            pagesDK = CreatePagesDK();
            _Cache.AddNewDataKonfig(pagesDK);
            await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.DK);
        }

        return pagesDK;
    }

    /// <summary>
    /// Builds a string-typed datakonfig whose sName and label are the same fixed name. Its value
    /// starts as an empty PageConfiguration serialised to JSON, so a reader can deserialise it
    /// before any page exists.
    /// </summary>
    internal static clsDataKonfig CreatePagesDK()
    {
        var pagesDKSName = "xNetMacroEditorPages";
        var emptyJSON = JsonConvert.SerializeObject(new PageConfiguration());
        var pagesDK = new clsDataKonfig
        {
            sName = pagesDKSName,
            bez = pagesDKSName,
            valuetyp = clsDataKonfig.DataKonfigTyp._String,
            LastValue = emptyJSON,
            history = 1,
            MaxHistoryCount = 0
        };

        return pagesDK;
    }

    /// <summary>
    /// Chooses what to reload from the saved type. A datakonfig save reloads datakonfigs and pages
    /// but not templates, a template save reloads only templates, and Unspecified reloads all
    /// three. Any other type does nothing.
    /// </summary>
    private async Task UpdateEditorCollectionsAfterItemsHaveBeenSaved(ItemsHaveBeenSavedMessage message)
    {
        var saveType = message.ItemType;
        switch (saveType)
        {
            case SavableContent.DK:
                await UpdateEditorItemCollection(true, false, true);
                break;
            case SavableContent.MacroTemplate:
                await UpdateEditorItemCollection(false, true, false);
                break;
            case SavableContent.Unspecified:
                await UpdateEditorItemCollection();
                break;
        }
    }

    /// <summary>
    /// The full reload used by navigation, the bound command and Unspecified saves.
    /// </summary>
    private async Task UpdateEditorItemCollection()
    {
        await UpdateEditorItemCollection(true, true, true);
    }

    /// <summary>
    /// Detaches the collection change handlers before reloading and re-attaches them afterwards.
    /// Without this, every Clear and Add during the rebuild would fire a notification to the cache
    /// service. Each stage is timed separately, so a skipped stage logs a near-zero time.
    /// </summary>
    private async Task UpdateEditorItemCollection(bool updateDKs, bool updateTemplates, bool updatePages)
    {
        RemoveUpdateCollectionHandler();

        var watch = new Stopwatch();
        watch.Start();
        if (updateDKs) await LoadDataKonfigs();
        watch.Stop();
        Trace.TraceInformation($"Listing datakonfigs took {watch.ElapsedMilliseconds} ms");

        watch.Restart();
        if (updateTemplates) await LoadTemplates();
        watch.Stop();
        Trace.TraceInformation($"Listing templates took {watch.ElapsedMilliseconds} ms");

        watch.Restart();
        if (updatePages) await LoadPages();
        watch.Stop();
        Trace.TraceInformation($"Listing pages took {watch.ElapsedMilliseconds} ms");

        AddUpdateCollectionHandler();
        await Task.CompletedTask;
    }

    /// <summary>
    /// Every handler forwards to the cache service with false. Attaching twice would send each
    /// notification twice, which is why the handlers are always removed first in
    /// UpdateEditorItemCollection.
    /// </summary>
    private void AddUpdateCollectionHandler()
    {

        AvailableDataKonfigs.CollectionChanged += AvailableDataKonfigs_CollectionChanged;
        AvailableTemplates.CollectionChanged += AvailableTemplates_CollectionChanged;
        AvailablePages.CollectionChanged += AvailablePages_CollectionChanged;
        UnlistedPages.CollectionChanged += UnlistedPages_CollectionChanged;

    }

    private void RemoveUpdateCollectionHandler()
    {
        AvailableDataKonfigs.CollectionChanged -= AvailableDataKonfigs_CollectionChanged;
        AvailableTemplates.CollectionChanged -= AvailableTemplates_CollectionChanged;
        AvailablePages.CollectionChanged -= AvailablePages_CollectionChanged;
        UnlistedPages.CollectionChanged -= UnlistedPages_CollectionChanged;
    }

    private void AvailableDataKonfigs_CollectionChanged(object? sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        => _MacroEditorCacheService.SendAvailableDataKonfigsUpdateNotification(false);

    private void AvailableTemplates_CollectionChanged(object? sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        => _MacroEditorCacheService.SendAvailableMacroTemplatesUpdateNotification(false);

    private void AvailablePages_CollectionChanged(object? sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        => _MacroEditorCacheService.SendAvailablePagesUpdateNotification(false);

    private void UnlistedPages_CollectionChanged(object? sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        => _MacroEditorCacheService.SendUnlistedPagesUpdateNotification(false);

    /// <summary>
    /// Rebuilds the list from the datakonfig dictionary, applying the instance-type filter. The
    /// filtered result is then pushed to the cache service in one update.
    /// </summary>
    private async Task LoadDataKonfigs()
    {
        if (AvailableDataKonfigs == null) return;
        AvailableDataKonfigs.Clear();

        var isBasicDevOps = _InstanceSettings.DevOpsType.IsBasicDevOps();

        foreach (var dk in _Cache.NewDKCacheDictionary.Values)
        {
            var shouldLoadDatakonfig = ShouldLoadDatakonfig(dk, isBasicDevOps);
            if (shouldLoadDatakonfig == false) continue;
            AvailableDataKonfigs.Add(dk);
        }

        _MacroEditorCacheService.UpdateAvailableDataKonfigs(AvailableDataKonfigs);
        await Task.CompletedTask;
    }

    /// <summary>
    /// A non-basic instance sees every datakonfig. A basic instance sees trigger datakonfigs plus
    /// those the user-created service recognises, so a basic user never sees system datakonfigs.
    /// </summary>
    private bool ShouldLoadDatakonfig(clsDataKonfig dk, bool isBasicDevOpsInstance)
    {
        if (isBasicDevOpsInstance == false) return true;
        if (dk.IsTriggerDK()) return true;
        return _UserCreatedDatakonfigService.IsUserCreatedDatakonfig(dk);
    }

    /// <summary>
    /// Builds a metadata parser for each cached template and keeps only the templates with valid
    /// metadata. The list is cleared just before refilling, so a failure while parsing leaves the
    /// old list in place.
    /// </summary>
    private async Task LoadTemplates()
    {
        if (AvailableTemplates == null) return;
        var allTemplates = _Cache.CachedMacroVorlagen;
        var templatesWithValidMetaData = allTemplates
            .ToDictionary(x => x, x => new clsMacroTemplateMetaDataParser(x))
            .Where(x => x.Value.HasValidMetaData()).Select(x => x.Key);

        AvailableTemplates.Clear();
        foreach (var template in templatesWithValidMetaData)
        {
            AvailableTemplates.Add(template);
        }

        _MacroEditorCacheService.UpdateAvailableMacroTemplates(AvailableTemplates);
        await Task.CompletedTask;
    }

    /// <summary>
    /// The page service refreshes its own collections. Both are then pushed to the cache service.
    /// </summary>
    private async Task LoadPages()
    {
        await _PageService.LoadPages();
        _MacroEditorCacheService.UpdateAvailablePages(AvailablePages);
        _MacroEditorCacheService.UpdateUnlistedPages(UnlistedPages);
    }

    /// <summary>
    /// Turns a datakonfig value into an item cache. Content that cannot be deserialised is traced
    /// and gives null rather than an exception.
    /// </summary>
    private async Task<EditorItemCache?> LoadEditorCache(clsDataKonfig dk)
    {

        EditorItemCache? itemCache = null;

        string content = dk.LastValue;

        try
        {
            itemCache = JsonConvert.DeserializeObject<EditorItemCache>(content);
        }
        catch (Exception)
        {
            Trace.TraceInformation("Could not deserialise dk content " + content + " into a editoritemcache");
        }

        await Task.CompletedTask;
        return itemCache;
    }

    /// <summary>
    /// Finds where editor items are located and opens the sync status window with the result. A
    /// null result produces a toast instead.
    /// </summary>
    private async Task CheckForSyncIssues()
    {
        var result = await _EditorItemFinderService.FindLocations();
        if (result == null)
        {
            await ShowToast("Issue while evaluating locations");
            return;
        }

        await _MessageService.SendOpenEditorCacheSyncStatusWindowMessage(Cache, result);
    }

    /// <summary>
    /// Stores the combined result in AnyConfigIssues, which ApplyChanges reads right after calling
    /// this method.
    /// </summary>
    private async Task CheckForIssuesAndSetStatus()
    {
        AnyConfigIssues = await CheckPageIssues();
        if (AnyConfigIssues)
        {
            await ShowToast("There are some issues with the configuration. Pages with issues are highlighted.");
        }
    }

    /// <summary>
    /// Checks the global cache and then each listed page without offering dialogs. A page whose
    /// cache is not loaded is loaded first, and it is skipped if it still has no cache. Results are
    /// OR-combined, so for example a clean global cache with one faulty page returns true and sets
    /// HasIssues on that page.
    /// </summary>
    private async Task<bool> CheckPageIssues()
    {
        var anyIssuesFound = false;

        var globalItemCache = GetGlobalItemCache();
        if (globalItemCache != null)
        {
            GlobalConfigHasIssues = await EditorContentHasIssues(globalItemCache, false);
            anyIssuesFound = GlobalConfigHasIssues;
        }

        if (AvailablePages != null)
        {
            foreach (var page in AvailablePages)
            {
                var pageItemCache = page.LoadedCache;
                if (pageItemCache == null)
                    await _CacheLoadingService.LoadPageContent(page, false, true);
                pageItemCache = page.LoadedCache;
                if (pageItemCache == null) continue;
                var pageHasIssues = await EditorContentHasIssues(pageItemCache, false);
                page.HasIssues = pageHasIssues;
                anyIssuesFound |= pageHasIssues;
            }
        }

        return anyIssuesFound;
    }

    /// <summary>
    /// Shows the analysis window straight away when the page has issues, with no yes/no prompt. A
    /// page without a loaded cache is ignored.
    /// </summary>
    private async Task CheckIssuesForPage(EditorPage? item)
    {
        if (item == null) return;
        var editorItemCache = item.LoadedCache;
        if (editorItemCache == null) return;
        var _ = await EditorContentHasIssues(editorItemCache, true, true);
    }

    /// <summary>
    /// A new evaluator is built for every check and must analyse the configuration before its
    /// issues can be read.
    /// </summary>
    private async Task<bool> EditorContentHasIssues(EditorItemCache itemCache, bool offerDetailDialog = true,
        bool skipOfferDialog = false)
    {
        var simonCache = _Cache;
        IEditorResultEvaluator evaluator = new EditorResultEvaluator(_Cache, itemCache, _SNameGenerator);
        evaluator.AnalyseCurrentConfig();
        return await TryToFindIssues(simonCache, itemCache, evaluator, offerDetailDialog, skipOfferDialog);
    }

    /// <summary>
    /// Returns true whenever any issue exists. The analysis window opens when skipOfferDialog is
    /// true, or when offerDetailDialog is true and the user answers Yes. With both flags false it
    /// only reports the result.
    /// </summary>
    private async Task<bool> TryToFindIssues(clsCacheBase simonCache, EditorItemCache itemCache,
        IEditorResultEvaluator evaluator,
        bool offerDetailDialog = true, bool skipOfferDialog = false)
    {
        var issues = evaluator.GetIssues();
        if (issues.Count != 0)
        {
            var showDialog = false;
            if (skipOfferDialog == false && offerDetailDialog)
            {
                var dialogResult = await DialogService.SendYesNoCancelRequest("Configuration issues",
                    "There have been some issues with the configuration. Do you want to see the issues in detail?",
                    "show_configissue_details");
                var result = dialogResult.Result;
                if (result is YesNoCancelDialogResult.Yes)
                {
                    showDialog = true;
                }
            }

            if (skipOfferDialog || showDialog)
            {
                var window = new EditorCacheAnalysisWindow(simonCache, itemCache, _SNameGenerator, evaluator);
                window.ShowDialog();
            }

            return true;
        }

        return false;
    }

    /// <summary>
    /// Every registration uses the same messenger instance, because ControlMessenger was assigned
    /// from _Messenger.
    /// </summary>
    private void RegisterMessageHandler()
    {
        ControlMessenger.Register<RequestMacroInstanceOccurencesMessage>(this,
            HandleRequestMacroInstanceOccurencesMessage);
        ControlMessenger.Register<TriggerMacroMessage>(this, HandleTriggerMacroMessage);
        ControlMessenger.Register<ToggleMacroIsActiveMessage>(this, HandleToggleMacroIsActiveMessage);
        _Messenger.Register<ItemsHaveBeenSavedMessage>(this, HandleItemsHaveBeenSavedMessage);
    }

    /// <summary>
    /// Removes exactly the four message types that RegisterMessageHandler registers.
    /// </summary>
    protected override void UnregisterCustomMessageHandler()
    {
        ControlMessenger.Unregister<RequestMacroInstanceOccurencesMessage>(this);
        ControlMessenger.Unregister<TriggerMacroMessage>(this);
        ControlMessenger.Unregister<ToggleMacroIsActiveMessage>(this);
        _Messenger.Unregister<ItemsHaveBeenSavedMessage>(this);
    }

    /// <summary>
    /// Works out the trigger string, either by letting the user pick from the macro's parsed
    /// triggers or by taking it from the message. It then runs a single macro or all macros of a
    /// template. Cancelling the picker stops execution with a "Cancelled" toast.
    /// </summary>
    private async void HandleTriggerMacroMessage(object sender, TriggerMacroMessage message)
    {
        if (message is null) return;
        string trigger = "";
        if (message.RequestTrigger)
        {
            var triggers = GetTriggers(message);
            var result = await AskForTrigger(triggers);
            if (result is null)
            {
                await ShowToast("Cancelled");
                return;
            }

            trigger = result;
        }
        else
        {
            trigger = message.Trigger;
        }

        // The object form is used when both names and objects are available, meaning
        // OnlyNamesAreSet is false and an object is present. The name form is used only when
        // OnlyNamesAreSet is true and the name is non-null. Any other combination executes
        // nothing.
        switch (message.MacroType)
        {
            case ManualMacroInvokeType.macro:
                if (!message.OnlyNamesAreSet && message.Macro != null)
                {
                    await _ExecuteMacroService.ExecuteMacro(message.Macro, trigger);
                    break;
                }
                
                if (message.OnlyNamesAreSet)
                {
                    if (message.MacroName is null)
                        break;
                    await _ExecuteMacroService.ExecuteMacro(message.MacroName, trigger);
                }

                break;
            case ManualMacroInvokeType.macrovorlage:
                if (!message.OnlyNamesAreSet && message.Template != null)
                {
                    await _ExecuteMacroService.ExecuteAllMacros(message.Template, trigger);
                    break;
                }
                
                if (message.OnlyNamesAreSet)
                {
                    if (message.TemplateName is null)
                        break;
                    await _ExecuteMacroService.ExecuteAllMacros(message.TemplateName, trigger);
                }

                break;
        }

    }

    private async Task<string?> AskForTrigger(List<string> triggers)
    {
        return await DialogService.SendTriggerSelectionRequest(triggers);
    }

    /// <summary>
    /// Follows the same object-or-name selection as HandleTriggerMacroMessage. A missing target, an
    /// unknown invoke type or a parser exception gives an empty list, which is then offered to the
    /// user as an empty choice.
    /// </summary>
    private List<string> GetTriggers(TriggerMacroMessage message)
    {
        try
        {
            List<string> triggers;
            switch (message.MacroType)
            {
                case ManualMacroInvokeType.macro:
                    if (!message.OnlyNamesAreSet && message.Macro != null)
                    {
                        triggers = _MacroTriggerParserService.GetTriggers(message.Macro);
                        break;
                    }
                    
                    if (message.OnlyNamesAreSet && message.MacroName != null)
                    {
                        triggers = _MacroTriggerParserService.GetTriggers(message.MacroName, ManualMacroInvokeType.macro);
                        break;
                    }
                    
                    triggers = [];
                    break;
                case ManualMacroInvokeType.macrovorlage:
                    if (!message.OnlyNamesAreSet && message.Template != null)
                    {
                        triggers = _MacroTriggerParserService.GetTriggers(message.Template);
                        break;
                    }
                    
                    if (message.OnlyNamesAreSet && message.TemplateName != null)
                    {
                        triggers = _MacroTriggerParserService.GetTriggers(message.TemplateName,
                            ManualMacroInvokeType.macrovorlage);
                        break;
                    }
                    
                    triggers = [];
                    break;
                default:
                    triggers = [];
                    break;
            }

            return triggers;
        }
        catch (Exception e)
        {
            Debug.WriteLine(e);
        }

        return [];
    }

    /// <summary>
    /// Replies with the pending task itself. The sender awaits the toggle result through the
    /// message.
    /// </summary>
    private void HandleToggleMacroIsActiveMessage(object sender, ToggleMacroIsActiveMessage message)
    {
        message.Reply(ToggleMacroActiveStatusAndReturnNewStatus(message.MacroSName, message.HasFixValue,
            message.FixValue));
    }

    /// <summary>
    /// The name must match a cached macro by exact ordinal comparison. Without a fixed value, the
    /// status is inverted: istAktiv 0 becomes 1, and any non-zero value becomes 0. With a fixed
    /// value that value wins, so fixValue false on an active macro sets 0. A macro save message
    /// follows, and its type does not trigger this class's own collection refresh.
    /// </summary>
    private async Task<ToggleMacroIsActiveResult> ToggleMacroActiveStatusAndReturnNewStatus(string? macroSName,
        bool hasFixedValue, bool fixValue)
    {
        if (String.IsNullOrWhiteSpace(macroSName)) return ToggleMacroIsActiveResult.Failure("Empty macro name");
        var foundMacro = _Cache.CachedMacros.FirstOrDefault(x => string.Equals(x.sName, macroSName));
        if (foundMacro == null) return ToggleMacroIsActiveResult.Failure($"Macro {macroSName} not found");
        var macroCurrentlyActive = foundMacro.istAktiv != 0;
        var macroFutureActive = !macroCurrentlyActive;
        if (hasFixedValue) macroFutureActive = fixValue;
        foundMacro.istAktiv = macroFutureActive ? 1 : 0;
        await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.Macro);
        return ToggleMacroIsActiveResult.Success(macroFutureActive);
    }

    private async void HandleItemsHaveBeenSavedMessage(object receiver, ItemsHaveBeenSavedMessage message)
    {
        // Only template, datakonfig and "all" saves trigger a refresh; the "all" type reloads
        // datakonfigs, templates and pages.
        if (_RelevantSaveTypesForRefresh.Contains(message.ItemType) == false) return;
        AddToActivityLog("The current page should be reloaded, because relevant items have been saved.");
        await UpdateEditorCollectionsAfterItemsHaveBeenSaved(message);
    }

    /// <summary>
    /// Answers with how many instances of the template appear in each workspace.
    /// </summary>
    private void HandleRequestMacroInstanceOccurencesMessage(object sender,
        RequestMacroInstanceOccurencesMessage message)
    {
        var occurenceDictionary = CountMacroOccurences(message.Template);
        var result = new RequestMacroInstanceOccurencesResult(occurenceDictionary);
        message.Reply(result);
    }

    /// <summary>
    /// Counts the template's instances in the global cache and in every page with a loaded cache. A
    /// workspace with zero instances gets no entry. For example, two global instances and one on
    /// page P produce {global: 2, P: 1}. Unloaded pages are not counted.
    /// </summary>
    private Dictionary<EditorPageWrapper, int> CountMacroOccurences(clsMacroVorlage template)
    {
        var occurences = new Dictionary<EditorPageWrapper, int>();

        var mainPageMacros = GetGlobalItemCache()?.GetMacroInstances(template);
        if (mainPageMacros != null && mainPageMacros.Count > 0)
        {
            var mainPage =
                new EditorPageWrapper(WorkspaceType.GlobalConfiguration);
            occurences.Add(mainPage, mainPageMacros.Count);
        }


        foreach (var page in AvailablePages)
        {
            var loadedPageCache = page.LoadedCache;
            if (loadedPageCache == null) continue;
            var pageMacros = loadedPageCache.GetMacroInstances(template);
            if (pageMacros == null || pageMacros.Count == 0) continue;
            var editorPageWrapper = new EditorPageWrapper(WorkspaceType.Page, page);
            occurences.Add(editorPageWrapper, pageMacros.Count);
        }

        return occurences;
    }

    private async Task AddNewPage(EditorPage item)
    {
        await AddNewPage(item, null);
    }

    /// <summary>
    /// Returns false only for a null page. Otherwise the page service adds the page, together with
    /// the imported item cache when one is given, and the addition is logged.
    /// </summary>
    private async Task<bool> AddNewPage(EditorPage item, EditorItemCache? itemCache)
    {
        if (item == null) return false;

        await _PageService.AddNewMacroEditorPage(item, itemCache);
        var pageName = item.PageHeader;
        AddToActivityLog($"Added new page {pageName}");
        return true;
    }

    /// <summary>
    /// Asks the editor control to open the page's workspace with activity log progress. CurrentPage
    /// is set right after the send, and SetCurrentWorkspaceToUnsaved and ReloadPageIfNecessary rely
    /// on it.
    /// </summary>
    private bool LoadPage(EditorPage page, bool forceReload = false, IEditorWorkspaceManager? workspaceManager = null)
    {
        if (page == null) return false;
        var activityLogProgress = GetActivityLogProgress();
        var message = new OpenWorkspaceForEditorPageMessage(new EditorPageWrapper(WorkspaceType.Page, page),
            workspaceManager, activityLogProgress);
        ControlMessenger.Send(message);
        CurrentPage = page;
        return true;
    }

    /// <summary>
    /// Opens the global workspace the same way, without a workspace manager. CurrentPage is left
    /// unchanged.
    /// </summary>
    private bool LoadGlobalConfiguration(bool forceReload = false)
    {
        var activityLogProgress = GetActivityLogProgress();

        var message = new OpenWorkspaceForEditorPageMessage(new EditorPageWrapper(WorkspaceType.GlobalConfiguration),
            null, activityLogProgress);
        ControlMessenger.Send(message);
        return true;
    }

    /// <summary>
    /// Removes a page only after the user confirms with Yes. A null dialog result counts as a
    /// refusal. The page is dropped from the unsaved set first so it is not counted again, and the
    /// editor is marked unsaved so the removal is persisted by the next save.
    /// </summary>
    private async Task RemovePage(EditorPage page)
    {
        if (page == null) return;

        var dialog = await _MessageService.SendYesNoCancelRequest("Are you sure?",
            "Do you really want to delete this page?",
            "remove_page", YesNoCancelDialogButtonFocus.Negative, dontAskMeAgain: true);

        if (dialog == null || dialog.Result != YesNoCancelDialogResult.Yes) return;
        if (_UnsavedPages.Contains(page)) _UnsavedPages.Remove(page);
        await _PageService.RemovePage(page);
        AddToActivityLog($"Removed page {page.PageHeader}");
        EditorHasUnsavedContent = true;
    }

    /// <summary>
    /// Switches the macros of a page's loaded cache on or off. Page macros are handled first, and
    /// because of the &amp;&amp; the trigger macros are toggled only if every page macro was found.
    /// A macro save message is sent either way.
    /// </summary>
    private async Task TogglePageMacros(EditorPage item, bool enable)
    {
        if (item == null) return;
        var itemCache = item.LoadedCache;
        if (itemCache == null) return;
        var toggledAllInstances = TogglePageMacroInstances(itemCache, enable);
        toggledAllInstances = toggledAllInstances && ToggleTriggerMacroInstances(itemCache, enable);
        if (!toggledAllInstances)
        {
            await ShowToast($"Not all macros could be {(enable ? "activated" : "deactivated")}");
        }

        await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.Macro);
    }

    /// <summary>
    /// Looks each macro data entry up in the cached macros, ignoring case under the current
    /// culture. A missing macro is traced and makes the result false, but the remaining macros are
    /// still toggled.
    /// </summary>
    private bool TogglePageMacroInstances(EditorItemCache itemCache, bool isEnabled)
    {
        var successFul = true;
        foreach (var (_, macro) in itemCache.MacroData)
        {
            var macroSName = macro.MacroSName;
            var foundMacro = _Cache.CachedMacros.FirstOrDefault(x =>
                string.Equals(x.sName, macroSName, StringComparison.CurrentCultureIgnoreCase));
            if (foundMacro == null)
            {
                Trace.TraceInformation($"Could not find macro {macroSName}");
                successFul = false;
                continue;
            }

            foundMacro.istAktiv = isEnabled ? 1 : 0;
        }

        return successFul;
    }

    /// <summary>
    /// The trigger macro names come from a new evaluator over the same item cache. They are matched
    /// by exact ordinal comparison, and a missing macro makes the result false.
    /// </summary>
    private bool ToggleTriggerMacroInstances(EditorItemCache itemCache, bool isEnabled)
    {
        var successFul = true;
        IEditorResultEvaluator evaluator = new EditorResultEvaluator(_Cache, itemCache, _SNameGenerator);
        var customTriggerMacroData = evaluator.CreateCustomTriggerMacroData();
        var triggerMacroSNames = customTriggerMacroData.Select(x => x.MacroName);
        foreach (var macroSName in triggerMacroSNames)
        {
            var foundMacro = _Cache.CachedMacros.FirstOrDefault(x => string.Equals(x.sName, macroSName));
            if (foundMacro == null)
            {
                Trace.TraceInformation($"Could not find macro {macroSName}");
                successFul = false;
                continue;
            }

            foundMacro.istAktiv = isEnabled ? 1 : 0;
        }

        return successFul;
    }

    /// <summary>
    /// Reloads only when the wrapper names the workspace that is open now, meaning the global
    /// configuration, or the page equal to CurrentPage. Changes to any other workspace need no
    /// reload.
    /// </summary>
    private async Task ReloadPageIfNecessary(EditorPageWrapper pageWrapper)
    {
        if (pageWrapper == null) return;
        var workspaceType = pageWrapper.WorkspaceType;
        var pageNeedsToBeReloaded = false;
        switch (workspaceType)
        {
            case WorkspaceType.GlobalConfiguration:
                if (CurrentWorkspaceContext == WorkspaceType.GlobalConfiguration) pageNeedsToBeReloaded = true;
                break;
            case WorkspaceType.Page:
                var page = pageWrapper.Page;
                if (CurrentWorkspaceContext == WorkspaceType.Page && CurrentPage == page) pageNeedsToBeReloaded = true;
                break;
        }

        if (pageNeedsToBeReloaded)
        {
            await ReloadCurrentPage();
        }
    }

    /// <summary>
    /// Reopens the current workspace through the same messages used for the first load. A page
    /// context with no CurrentPage does nothing.
    /// </summary>
    private async Task ReloadCurrentPage()
    {
        if (CurrentWorkspaceContext == WorkspaceType.GlobalConfiguration)
        {
            LoadGlobalConfiguration();
        }
        else if (CurrentWorkspaceContext == WorkspaceType.Page && CurrentPage != null)
        {
            LoadPage(CurrentPage, true);
        }

        await Task.CompletedTask;
    }

    /// <summary>
    /// Asks for confirmation with the same dialog key for both workspace types, then empties the
    /// workspace's item cache. When no cache exists, the configuration datakonfig is reset instead.
    /// In either case the workspace is reloaded if it is the one currently shown.
    /// </summary>
    private async Task ClearPageContent(EditorPageWrapper pageWrapper)
    {
        if (pageWrapper == null) return;
        var workspaceType = pageWrapper.WorkspaceType;

        EditorItemCache? itemCache = null;
        YesNoCancelMessageResults? dialogResult = null;
        switch (workspaceType)
        {
            case WorkspaceType.GlobalConfiguration:
                dialogResult = await DialogService.SendYesNoCancelRequest("Clear global workspace?",
                    "Are you sure you want to clear all elements on the global workspace?",
                    "macroeditor_clear_all_elements_on_current_page", YesNoCancelDialogButtonFocus.Negative);
                itemCache = GetGlobalItemCache();

                break;
            case WorkspaceType.Page:
                dialogResult = await DialogService.SendYesNoCancelRequest("Clear page?",
                    "Are you sure you want to clear all elements on the current page?",
                    "macroeditor_clear_all_elements_on_current_page", YesNoCancelDialogButtonFocus.Negative);
                var page = pageWrapper.Page;
                itemCache = GetItemCache(page);

                break;
        }

        // Anything other than an explicit Yes, including a null result for an unhandled workspace
        // type, stops before any content is touched.
        if (dialogResult?.Result != YesNoCancelDialogResult.Yes) return;

        if (itemCache == null)
        { //Necessary when configRK has been deleted and needs to be recreated
            await ResetConfigBasedOnConfigDK(pageWrapper);
        }
        else
        {
            //Remove all items
            itemCache.RemoveAllItems();
        }


        await ReloadPageIfNecessary(pageWrapper);
    }

    /// <summary>
    /// Pushes a serialised empty item cache into the workspace's configuration datakonfig. For the
    /// global workspace this is _EditorConfigDK, and for a page it is looked up by the page's
    /// configuration datakonfig name. A blank name, a datakonfig that cannot be found, or a
    /// serialisation failure leaves the datakonfig unchanged.
    /// </summary>
    private async Task ResetConfigBasedOnConfigDK(EditorPageWrapper pageWrapper)
    {
        var workspaceType = pageWrapper.WorkspaceType;
        clsDataKonfig? configDK = null;
        switch (workspaceType)
        {
            case WorkspaceType.GlobalConfiguration:
                configDK = _EditorConfigDK;
                break;
            case WorkspaceType.Page:
                var page = pageWrapper.Page;
                var configDKSName = page?.ConfigDatakonfigSName;
                if (String.IsNullOrWhiteSpace(configDKSName)) return;
                _Cache.NewDKCacheDictionary.TryGetValue(configDKSName, out configDK);
                break;
        }

        if (configDK == null) return;

        var emptyConfig = "";
        try
        {
            emptyConfig = JsonConvert.SerializeObject(new EditorItemCache());
        }
        catch (Exception ex)
        {
            AddToActivityLog("Failed to reset editor item cache", MessagePriority.Error);
            _Logger.LogError(ex);
        }

        if (String.IsNullOrWhiteSpace(emptyConfig)) return;

        await _MessageService.SendPushDataKonfigValueMessage([configDK], emptyConfig);
    }

    /// <summary>
    /// Gives a hidden page a new header entered by the user, loads its stored content, and adds it
    /// back as a listed page with that content. If the input is cancelled, the page keeps its old
    /// header.
    /// </summary>
    private async Task RestoreHiddenPage(EditorPage item)
    {
        if (item == null) return;

        var pageName = await GetUserInput("Please enter a new name for the page", "Enter page name", "");
        if (pageName == null) return;
        // The header is changed before the content loads, so a failed load leaves the page renamed
        // but not added.
        item.PageHeader = pageName;

        var editorItemCache = await _CacheLoadingService.LoadPageContent(item, false, true);
        if (editorItemCache == null)
        {
            await ShowToast("Could not load item cache");
            return;
        }

        await _PageService.AddNewMacroEditorPage(item, editorItemCache);
    }

    private async Task PreviewHiddenPage(EditorPage item)
    {
        if (item == null) return;
        await _EditorWindowHostService.OpenPagePreview(item);
    }

    /// <summary>
    /// Handles only the currently open page. It refreshes the title and stores the page
    /// configuration, and properties of any other page are ignored here.
    /// </summary>
    private async Task UpdatePageProperties(EditorPage? item)
    {
        if (item == null) return;
        var currentPage = CurrentPage;
        if (currentPage == null || item != currentPage) return;

        UpdateWorkspaceTitle(WorkspaceType.Page, item);
        await _PageService.StorePagesConfiguration();

        AddToActivityLog($"Page properties for page {currentPage.PageHeader} have been updated");
        await ShowToast("Changes have been saved");
    }

    /// <summary>
    /// Saves every workspace. It aborts before writing anything if any workspace has issues.
    /// Otherwise it evaluates the global cache and then each page: new datakonfigs are created and
    /// saved, macros are added or their code replaced, and the item cache is stored. It then
    /// removes editor macros that are no longer produced, clears the unsaved state, and notifies
    /// listeners.
    /// </summary>
    private async Task ApplyChanges()
    {
        var simonCache = _Cache;
        await CheckForIssuesAndSetStatus();
        var anyIssues = AnyConfigIssues;
        if (anyIssues)
        {
            await ShowToast("One or more pages have some issues. The pages with issues are highlighted");
            return;
        }

        var allDKs = new List<clsDataKonfig>();
        var allMacros = new List<clsMacro>();
        var dkTriggerMacros = new List<DataKonfigTriggerMacro>();
        var macroItemDatas = new List<MacroItemData>();

        var globalCache = GetGlobalItemCache();
        // The global workspace is evaluated before the pages, so its datakonfigs are in the cache
        // by the time each page's evaluator checks for existing ones.
        if (globalCache != null)
        {
            IEditorResultEvaluator evaluator = new EditorResultEvaluator(_Cache, globalCache, _SNameGenerator);
            var dks = await CreateDataKonfigs(simonCache, evaluator);
            var macros = CreateMacros(simonCache, evaluator);
            var triggerMacroData = evaluator.CreateCustomTriggerMacroData();
            var macroItemData = globalCache.MacroData.Values;

            allDKs.AddRange(dks);
            allMacros.AddRange(macros);
            dkTriggerMacros.AddRange(triggerMacroData);
            macroItemDatas.AddRange(macroItemData);
            // CopiedFrom is cleared only after the macro data has been collected into
            // macroItemDatas.
            foreach (var macro in globalCache.MacroData)
                macro.Value.CopiedFrom = null; //Because we have already copied the information for later use

            var storageSuccess =
                await StoreCurrentEditorConfiguration(simonCache, globalCache, WorkspaceType.GlobalConfiguration);
            // A storage failure returns at once. Later workspaces are not stored, and the unsaved
            // flags and unused macro cleanup are skipped.
            if (!storageSuccess) return;
        }

        if (AvailablePages != null)
        {
            foreach (var page in AvailablePages)
            {
                var pageItemCache = GetItemCache(page);
                // Pages without a loaded item cache are not evaluated. Their macros are therefore
                // missing from allMacros when unused macros are removed.
                if (pageItemCache == null) continue;
                IEditorResultEvaluator evaluator = new EditorResultEvaluator(_Cache, pageItemCache, _SNameGenerator);

                var dks = await CreateDataKonfigs(simonCache, evaluator);
                var macros = CreateMacros(simonCache, evaluator);
                var triggerMacroData = evaluator.CreateCustomTriggerMacroData();
                var macroItemData = pageItemCache.MacroData.Values;

                allDKs.AddRange(dks);
                allMacros.AddRange(macros);
                dkTriggerMacros.AddRange(triggerMacroData);
                macroItemDatas.AddRange(macroItemData);
                foreach (var macro in pageItemCache.MacroData)
                    macro.Value.CopiedFrom = null; //Because we have already copied the information for later use

                var storageSuccess =
                    await StoreCurrentEditorConfiguration(simonCache, pageItemCache, WorkspaceType.Page, page);
                if (!storageSuccess) return;
            }
        }

        // Only macros produced during this save are kept. Any other cached macro with an
        // editor-pattern sName is removed.
        RemoveUnusedEditorMacros(simonCache, allMacros);

        //Changes are no longer unsaved
        GlobalConfigIsUnsaved = false;
        EditorHasUnsavedContent = false;
        _UnsavedPages.Clear();


        // Both refresh messages are sent only after the unsaved state has been cleared.
        var macroRefreshMessage = new RefreshItemReferencesMessage(dkTriggerMacros);
        ControlMessenger.Send(macroRefreshMessage);

        //Currently only used to update the list of macroItemDatas, which fetch their macro instance code when viewed
        var customVisuMacroRefreshMessage = new RefreshNewCustomVisuMacrosMessage();
        ControlMessenger.Send(customVisuMacroRefreshMessage);

        await MessageService.SendItemsHaveBeenSavedMessage(SavableContent.Macro);
    }

    /// <summary>
    /// Updates the item cache for compatibility with the cache, serialises it, and pushes the JSON
    /// into the matching configuration datakonfig. The global workspace uses the cache's editor
    /// config datakonfig, and a page uses the datakonfig named by its ConfigDatakonfigSName. A
    /// missing page, a blank name or a datakonfig that cannot be found produces a toast and false.
    /// </summary>
    private async Task<bool> StoreCurrentEditorConfiguration(DevOpsCache simonCache, EditorItemCache itemCache,
        WorkspaceType type, EditorPage? page = null)
    {
        if (itemCache == null) return false;
        // The compatibility update runs before serialisation, so the stored JSON reflects it.
        itemCache.UpdateCacheForCompatibility(simonCache);
        var serialisedItemCache = JsonConvert.SerializeObject(itemCache);

        clsDataKonfig? configDK = null;
        if (type == WorkspaceType.GlobalConfiguration)
        {
            configDK = simonCache.xNetMacroEditorConfig;
        }
        else if (type == WorkspaceType.Page)
        {
            var currentPage = page;
            if (currentPage == null) return false;
            var pageDKsName = currentPage.ConfigDatakonfigSName;
            if (string.IsNullOrWhiteSpace(pageDKsName))
            {
                await ShowToast("Cannot save editor configuration, because configuration datakonfig has an invalid name");
                return false;
            }

            if (_Cache.NewDKCacheDictionary.TryGetValue(pageDKsName, out configDK) == false)
            {
                await ShowToast("Cannot save editor configuration, because configuration datakonfig does not exist");
                return false;
            }
        }

        if (configDK == null)
        {
            await ShowToast("Cannot save editor configuration, because configuration datakonfig does not exist");
            return false;
        }

        List<clsDataKonfig> dks = [configDK];
        await _MessageService.SendPushDataKonfigValueMessage(dks, serialisedItemCache);
        return true;
    }

    /// <summary>
    /// Keeps the evaluator's datakonfigs whose sName is not cached yet, adds them to the cache, and
    /// extends the list with auto-job datakonfigs. The whole list is then saved in one call. The
    /// returned list holds the new datakonfigs plus their auto-job companions, and existing ones
    /// are left out.
    /// </summary>
    private async Task<List<clsDataKonfig>> CreateDataKonfigs(clsCacheBase simonCache,
        IEditorResultEvaluator evaluator)
    {
        var allDataKonfigs = evaluator.CreateDataKonfigs();
        var foundDKsToCreate = allDataKonfigs.Where(dk => !DoesDataKonfigExist(simonCache, dk)).ToList();

        var additionalDKsToCreate = foundDKsToCreate;

        foreach (var dkToCreate in foundDKsToCreate.ToList())
        {
            var sNameOfDK = dkToCreate.sName;
            // Each pass hands over a copy of the growing list and takes back the extended copy, so
            // the auto-job datakonfigs from earlier passes accumulate.
            additionalDKsToCreate = CreateAutoJobHandlingDKs(additionalDKsToCreate.ToList(), sNameOfDK);
            _Cache.AddNewDataKonfig(dkToCreate);
        }

        if (additionalDKsToCreate.Count > 0)
        {
            await CreateDKsForNewTemplate(additionalDKsToCreate);
        }

        return additionalDKsToCreate;
    }

    /// <summary>
    /// Adds four auto-job datakonfigs when the fourth underscore-separated part of the name starts
    /// with "#". For example, "A_B_C_#x" splits into A, B, C and #x, which yields
    /// A_B_C_#x_AutoJobToggle, _AutoJobStartValue, _AutoJobEndValue and _AutoJobResultToggle.
    /// Otherwise the list comes back unchanged. An empty or null list returns a new empty list.
    /// </summary>
    private List<clsDataKonfig> CreateAutoJobHandlingDKs(List<clsDataKonfig> dkList, string sNameOfDK)
    {
        if (dkList == null || dkList.Count <= 0) return [];
        if (String.IsNullOrWhiteSpace(sNameOfDK)) return dkList;

        var parts = sNameOfDK.Split("_");
        if (parts.Length >= 4 && parts[3].StartsWith("#"))
        {
            var toggleDK = new clsDataKonfig
            {
                sName = sNameOfDK + "_AutoJobToggle",
                history = 0,
                valuetyp = clsDataKonfig.DataKonfigTyp._Bool
            };
            var autoJobStartValue = new clsDataKonfig
            {
                sName = sNameOfDK + "_AutoJobStartValue",
                history = 0,
                valuetyp = clsDataKonfig.DataKonfigTyp._Numeric
            };
            var autoJobEndValue = new clsDataKonfig
            {
                sName = sNameOfDK + "_AutoJobEndValue",
                history = 0,
                valuetyp = clsDataKonfig.DataKonfigTyp._Numeric
            };
            var autoJobResultValue = new clsDataKonfig
            {
                sName = sNameOfDK + "_AutoJobResultToggle",
                history = 0,
                valuetyp = clsDataKonfig.DataKonfigTyp._Bool
            };

            // The four are also added to the cache straight away, so the existence checks that
            // follow see them.
            _Cache.AddNewDataKonfig(autoJobResultValue);
            _Cache.AddNewDataKonfig(toggleDK);
            _Cache.AddNewDataKonfig(autoJobStartValue);
            _Cache.AddNewDataKonfig(autoJobEndValue);

            dkList.Add(toggleDK);
            dkList.Add(autoJobStartValue);
            dkList.Add(autoJobEndValue);
            dkList.Add(autoJobResultValue);
        }

        return dkList;
    }

    /// <summary>
    /// Saves the given datakonfigs through the save service, using the shared token and the
    /// configured transfer and fetch timeouts. Progress text goes to the activity log, and the
    /// overall outcome is logged as default or error priority.
    /// </summary>
    private async Task CreateDKsForNewTemplate(List<clsDataKonfig> dksToCreate)
    {
        _TokenSource ??= new CancellationTokenSource();
        var token = _TokenSource.Token;
        var progress = new Progress<string>(x => AddToActivityLog(x));
        var waitingIntervalSaveRequests = AppSettings.TimeoutTransferringData;
        var waitingIntervalConfigRequest = AppSettings.TimeoutFetchingInitialData;
        var saveOptions = new SaveHostDataArguments(token, waitingIntervalSaveRequests, progress, true,
            waitingIntervalConfigRequest);

        var result = await _SaveDataService.SaveSpecificListOfDataKonfigs(dksToCreate, saveOptions);

        var resultString = $"Operation was {(!result ? "not " : "")}successful";
        AddToActivityLog(resultString, result ? MessagePriority.Default : MessagePriority.Error);
    }

    /// <summary>
    /// Adds each evaluator macro to the cached macros. When the sName already exists, matched by
    /// exact ordinal comparison, only the MacroText of the cached macro is replaced. All evaluator
    /// macros are returned in both cases, so RemoveUnusedEditorMacros treats them as in use.
    /// </summary>
    private List<clsMacro> CreateMacros(clsCacheBase simonCache, IEditorResultEvaluator evaluator)
    {
        var macros = evaluator.CreateAllMacros();
        foreach (var macro in macros)
        {
            var macrosname = macro.sName;
            var reference =
                simonCache.CachedMacros.FirstOrDefault(x => x.sName.Equals(macrosname));

            if (reference == null)
            {
                simonCache.CachedMacros.Add(macro);
                continue;
            }

            AddToActivityLog(
                $"Did not add macro with sname {macrosname}, because a macro with the name already exists. Replacing the macro code instead.");
            reference.MacroText = macro.MacroText;
        }

        return macros;
    }

    /// <summary>
    /// This function will remove all macros in simonCache.Macros, that have not been created by the macro editor, but have an sName, that matches the naming convention
    /// Because whe don't want random macros to be removed, just because they match an sName pattern.
    /// </summary>
    /// <param name="simonCache"></param>
    /// <param name="existingEditorMacros"></param>
    private void RemoveUnusedEditorMacros(clsCacheBase simonCache, List<clsMacro> existingEditorMacros)
    {
        // The cached macros are copied first. The deletion query then enumerates the copy, so
        // removing from CachedMacros inside the loop is possible. ToDictionary throws if two
        // cached macros share an sName.
        var allCachedMacros = simonCache.CachedMacros.ToList();
        var allCachedMacrosMap = allCachedMacros.ToDictionary(x => x.sName, x => x);
        var existingEditorMacroSNames = existingEditorMacros.ConvertAll(x => x.sName);
        var macroSNamesToCheckForDeletion = allCachedMacros
            .Where(x => existingEditorMacroSNames.Contains(x.sName) == false)
            .Select(x => x.sName);

        foreach (var macroSName in macroSNamesToCheckForDeletion)
        {
            // A macro missing from this save is removed only if its sName follows the editor
            // naming pattern. For example, an editor-pattern macro that is no longer produced is
            // removed, while a macro named outside that pattern stays.
            var isEditorMacro = _SNameGenerator.IsEditorMacroSName(macroSName);
            if (isEditorMacro == false) continue;
            var macroToDelete = allCachedMacrosMap[macroSName];
            simonCache.CachedMacros.Remove(macroToDelete);
        }
    }

    /// <summary>
    /// Existence is decided by the sName key alone, so a different datakonfig object with the same
    /// name counts as existing.
    /// </summary>
    private static bool DoesDataKonfigExist(clsCacheBase simonCache, clsDataKonfig dk)
    {
        var exists = simonCache.NewDKCacheDictionary.TryGetValue(dk.sName, out _);
        return exists;
    }

    #endregion
}
