/*
 * Backs a pages flyout by exposing a sorted, filtered view over the cache service's available
 * pages and a view of the page menu actions. Selecting a page sends a workspace change message.
 * Most commands turn a menu option or page action into a messenger message or a window-service
 * call, and some then clear the selection. The filter combines privilege rules with a
 * case-insensitive header search. An ICollectionView does not re-run its filter when view model
 * properties change, so each change to those inputs is followed by Refresh, and an
 * AvailablePagesUpdatedMessage that reports a new collection rebuilds the view from the cache
 * service.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Models.Flyouts;
using PelroVan.WPF.MacroEditorV2.Services;
using PelroVan.WPF.MacroEditorV2.Utility;
using SiMon_Common.MacroEditor.Interfaces.Services;
using SiMon_Common.Models;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows.Data;

namespace PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

public partial class PagesFlyoutViewModel : ItemMenuFlyoutViewModel,
    IRecipient<EditorPageSearchUpdateMessage>,
    IRecipient<AvailablePagesUpdatedMessage>
{
    #region Instance Variables
    private readonly IMacroEditorCacheService       _MacroEditorCacheService;
    private readonly IEditorSearchStatusService     _SearchService;
    private readonly IEditorWindowHostService       _EditorWindowHostService;
    private readonly IPageService                   _PageService;

    /// <summary>
    /// Default view of the cache service's collection; because WPF shares one default view per
    /// collection, the filter and sort set here also apply to other bindings that use that
    /// collection's default view.
    /// </summary>
    [ObservableProperty]
    private ICollectionView _AvailablePagesView;

    [ObservableProperty]
    private ICollectionView _FlyoutOptions;

    [ObservableProperty]
    private EditorPage _SelectedEditorPage;

    /// <summary>
    /// The initial true is overwritten in the constructor from the instance settings.
    /// </summary>
    [ObservableProperty]
    private bool _HasHighPrivileges = true;

    /// <summary>
    /// When true, the filter keeps only pages that need high privileges.
    /// </summary>
    [ObservableProperty]
    private bool _ShowPagesWithHighPrivileges;

    /// <summary>
    /// Case-insensitive substring matched against PageHeader; null, empty or whitespace-only text
    /// means no text filtering.
    /// </summary>
    [ObservableProperty]
    private string _PageFilterString = string.Empty;

    [ObservableProperty]
    private bool _IsPageStringFilterActive;

    /// <summary>
    /// Mirrors IsActive of the most recent EditorPageSearchUpdateMessage.
    /// </summary>
    [ObservableProperty]
    private bool _IsPageSearchActive;
    #endregion

    public PagesFlyoutViewModel(
        IMacroEditorCacheService macroEditorCacheService,
        IEditorSearchStatusService searchService,
        IEditorWindowHostService editorWindowHostService,
        IPageService pageService,
        IMessenger messenger,
        InstanceSettings instanceSettings) : base(messenger)
    {
        _MacroEditorCacheService = macroEditorCacheService;
        _SearchService = searchService;
        _EditorWindowHostService = editorWindowHostService;
        _PageService = pageService;

        // The view is built and refreshed while HasHighPrivileges still has its default of true,
        // so the Refresh at the end of the constructor is needed to re-filter with the value taken
        // from the settings.
        SetAvailablePagesView(macroEditorCacheService.AvailablePages);
        FlyoutOptions = CollectionViewSource.GetDefaultView(FlyoutMenuItems.GetPageMenuActions());

        // Only the Full DevOps type grants high privileges; any other value hides pages that need
        // them.
        if (instanceSettings.DevOpsType == SiMon_Common.Enums.DevOpsType.Full)
            HasHighPrivileges = true;
        else
            HasHighPrivileges = false;

        AvailablePagesView?.Refresh();
    }

    #region FlyoutMenu Options
    /// <summary>
    /// Gets the type of flyout menu this view model represents
    /// </summary>
    public override EditorItemFlyoutMenuType FlyoutMenuType => EditorItemFlyoutMenuType.Pages;

    [RelayCommand]
    private void ToggleShowPagesWithHighPrivileges()
    {
        // Without privileges the toggle does nothing; otherwise the protected-only mode would hide
        // every page, since protected pages fail the privilege check and all others fail the
        // protected-only check.
        if (!HasHighPrivileges)
            return;

        ShowPagesWithHighPrivileges = !ShowPagesWithHighPrivileges;
        AvailablePagesView?.Refresh();
    }

    [RelayCommand]
    private async Task ExecutePageMenuOption(PageFlyoutMenuOption option)
    {
        // A null option returns before ResetPageSelection, so the current selection is kept.
        if (option == null)
            return;

        PageFlyoutAction action = option.FlyoutAction;

        Trace.TraceInformation($"Page menu option '{action}' was selected");

        switch (action)
        {
            case PageFlyoutAction.LoadGlobalConfiguration:
                Messenger.Send(new ChangeWorkspaceMessage(new ChangeEditorWorkspaceData(WorkspaceType.GlobalConfiguration)));
                break;
            
            case PageFlyoutAction.AddPage:
                EditorPage newPage = await _PageService.CreatePage();

                // A null result from CreatePage ends the command early, skipping the selection
                // reset.
                if (newPage == null)
                    return;

                Messenger.Send(new AddNewPageMessage(newPage));
                break;

            case PageFlyoutAction.ImportPage:
                Messenger.Send(new ImportPageMessage());
                break;

            case PageFlyoutAction.ExportPage:
                // Exporting needs a selected page; without one the command returns without sending
                // anything and without resetting the selection.
                if (SelectedEditorPage is not EditorPage page)
                    return;

                Messenger.Send(new ExportPageMessage(page));
                break;

            case PageFlyoutAction.ExportAllPages:
                Messenger.Send(new ExportAllPagesMessage());
                break;

            case PageFlyoutAction.CheckForIssues:
                Messenger.Send(new CheckForIssuesMessage());
                break;


            case PageFlyoutAction.CheckForCachesInSync:
                Messenger.Send(new CheckCachesInSyncMessage());
                break;

            default:
                break;
        }

        // Runs for every non-null option that reaches the end of the switch, including unmatched
        // ones.
        ResetPageSelection();
    }

    [RelayCommand]
    private void ExecutePageAction(PageAction action)
    {
        // A null selection returns before any message is sent or the selection is reset.
        EditorPage selectedPage = SelectedEditorPage;

        if (selectedPage == null)
            return;

        Trace.TraceInformation($"Page menu option '{action}' for page '{selectedPage.PageHeader}' was selected");

        switch (action)
        {
            case PageAction.Undefined:
                break;

            case PageAction.ActivateAllPageMacros:
                Messenger.Send(new ActivateAllPageMacrosMessage(selectedPage));
                break;

            case PageAction.AnalysePage:
                _EditorWindowHostService.OpenCacheAnalysisWindow(selectedPage);
                break;

            case PageAction.ClearPage:
                // Unlike the other page messages, clearing carries the page wrapped together with
                // WorkspaceType.Page.
                EditorPageWrapper page = new EditorPageWrapper(WorkspaceType.Page, selectedPage);
                Messenger.Send(new ClearPageMessage(page));
                break;

            case PageAction.DeactivateAllPageMacros:
                Messenger.Send(new DeactivateAllPageMacrosMessage(selectedPage));
                break;

            case PageAction.ExportPage:
                Messenger.Send(new ExportPageMessage(selectedPage));
                break;

            case PageAction.RemovePage:
                Messenger.Send(new RemovePageMessage(selectedPage));
                break;

            case PageAction.ShowIssuesForPage:
                Messenger.Send(new ShowIssuesForPageMessage(selectedPage));
                break;

            case PageAction.UpdatePageProperties:
                Messenger.OpenPagePropertiesFlyout(selectedPage);
                break;

            default:
                break;
        }

        ResetPageSelection();
    }

    /// <summary>
    /// These single-purpose commands take the page as a command parameter and leave
    /// SelectedEditorPage untouched, unlike ExecutePageAction.
    /// </summary>
    [RelayCommand]
    private void ActivateAllPageMacros(EditorPage selectedPage)
    {
        Messenger.Send(new ActivateAllPageMacrosMessage(selectedPage));
    }

    [RelayCommand]
    private void AnalysePage(EditorPage selectedPage)
    {
        _EditorWindowHostService.OpenCacheAnalysisWindow(selectedPage);
    }

    [RelayCommand]
    private void ClearPage(EditorPage selectedPage)
    {
        EditorPageWrapper page = new EditorPageWrapper(WorkspaceType.Page, selectedPage);
        Messenger.Send(new ClearPageMessage(page));
    }

    [RelayCommand]
    private void DeactivateAllPageMacros(EditorPage selectedPage)
    {
        Messenger.Send(new DeactivateAllPageMacrosMessage(selectedPage));
    }

    [RelayCommand]
    private void ExportPage(EditorPage selectedPage)
    {
        Messenger.Send(new ExportPageMessage(selectedPage));
    }

    [RelayCommand]
    private void RemovePage(EditorPage selectedPage)
    {
        Messenger.Send(new RemovePageMessage(selectedPage));
    }

    [RelayCommand]
    private void ShowIssuesForPage(EditorPage selectedPage)
    {
        Messenger.Send(new ShowIssuesForPageMessage(selectedPage));
    }

    [RelayCommand]
    private void UpdatePageProperties(EditorPage selectedPage)
    {
        Messenger.OpenPagePropertiesFlyout(selectedPage);
    }

    private void ResetPageSelection()
    {
        // Setting null triggers OnSelectedEditorPageChanged, which returns early on null, so no
        // workspace change is sent.
        SelectedEditorPage = null;
    }
    #endregion

    /// <summary>
    /// Sets the <see cref="AvailablePagesView"/> property with a filtered view of the provided 
    /// collection
    /// </summary>
    private void SetAvailablePagesView(ObservableCollection<EditorPage> availablePages)
    {
        // Pages are ordered by PageHeader ascending and shown only if PagesFilter accepts them.
        AvailablePagesView = CollectionViewSource.GetDefaultView(availablePages);
        AvailablePagesView.Filter = PagesFilter;
        AvailablePagesView.SortDescriptions.Add(new SortDescription(nameof(EditorPage.PageHeader), ListSortDirection.Ascending));
        AvailablePagesView.Refresh();
    }

    /// <summary>
    /// Checks privileges first, then text. For example, with HasHighPrivileges false, a page
    /// needing high privileges is hidden whatever the filter text; with filter "cfg", a page headed
    /// "MainConfig" passes because the match ignores case.
    /// </summary>
    private bool PagesFilter(object item)
    {
        if (item is not EditorPage page)
            return false;

        // Exclude all pages that need a higher privilege
        if (page.NeedsHighPrivileges && !HasHighPrivileges)
            return false;

        // Exclude non-protected pages if the flag to show only protected pages is set
        if (ShowPagesWithHighPrivileges && !page.NeedsHighPrivileges)
            return false;

        string filter = PageFilterString;

        bool stringFilterIsActive = !string.IsNullOrWhiteSpace(filter);

        // Contains is evaluated only when a filter is active, so an empty filter never touches
        // PageHeader.
        bool pageMatchesStringFilter = stringFilterIsActive && page.PageHeader.Contains(filter, StringComparison.OrdinalIgnoreCase);

        if (!stringFilterIsActive)
            return true;

        if (stringFilterIsActive && !pageMatchesStringFilter)
            return false;

        return true;
    }

    #region OnPropertyChanged Overrides
    /// <summary>
    /// Changing the selection to a non-null page switches the editor workspace to that page,
    /// passing WorkspaceManager along; the null set by ResetPageSelection is ignored here.
    /// </summary>
    partial void OnSelectedEditorPageChanged(EditorPage value)
    {
        if (value == null)
            return;

        Trace.TraceInformation($"Page '{value.PageHeader}' was selected");
        Messenger.Send(new ChangeWorkspaceMessage(new ChangeEditorWorkspaceData(WorkspaceType.Page, value, workspaceManager: WorkspaceManager)));
    }

    /// <summary>
    /// Uses the same whitespace rule as PagesFilter, so the flag is true exactly when text
    /// filtering applies.
    /// </summary>
    partial void OnPageFilterStringChanged(string value)
    {
        IsPageStringFilterActive = !string.IsNullOrWhiteSpace(value);
        AvailablePagesView?.Refresh();
    }
    #endregion
    #region Message Handlers
    /// <summary>
    /// Records the search status and re-applies the filter and sort to the current view.
    /// </summary>
    public void Receive(EditorPageSearchUpdateMessage message)
    {
        IsPageSearchActive = message.IsActive;
        AvailablePagesView?.Refresh();
    }

    /// <summary>
    /// If CollectionWasUpdated is false, the existing view is only refreshed; if it is true, the
    /// view is rebuilt from the cache service's current AvailablePages collection.
    /// </summary>
    public void Receive(AvailablePagesUpdatedMessage message)
    {
        // Retrieve a new collection if the collection was updates
        if (message.CollectionWasUpdated)
            SetAvailablePagesView(_MacroEditorCacheService.AvailablePages);

        AvailablePagesView?.Refresh();
    }
    #endregion
}
