/*
 * Edits a page's header, description and high-privilege flag inside a flyout. Edits live in
 * bindable fields until they are saved. Saving copies them onto the EditorPage object and
 * broadcasts update messages. InitialiseFlyoutData, CanClose and ClosePageProperties all pass
 * through the same unsaved-changes check. That check shows a Yes/No/Cancel prompt: Cancel blocks
 * the action, Yes saves, and No continues without writing anything.
 */
using CommunityToolkit.Mvvm.Messaging;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.ComponentModel;
using MahApps.Metro.IconPacks;
using SiMon_Common.Enums;
using SiMon_Common.Messages.Async;
using SiMon_Common.Models;
using PelroVan.WPF.Business;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Services;
using PelroVan.WPF.MacroEditorV2.Utility;

namespace PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

public partial class PagePropertiesFlyoutViewModel : MenuFlyoutViewModel
{
    private readonly IMacroEditorDialogService _MacroEditorDialogService;

    public PagePropertiesFlyoutViewModel(
        IMacroEditorDialogService macroEditorDialogService,
        CommunityToolkit.Mvvm.Messaging.IMessenger messenger,
        InstanceSettings instanceSettings) : base(messenger)
    {
        // Fixed at construction: only DevOpsType.Full grants high privileges.
        if (instanceSettings.DevOpsType == DevOpsType.Full)
            HasHighPrivileges = true;
        else
            HasHighPrivileges = false;

        _MacroEditorDialogService = macroEditorDialogService;
    }

    #region Bindings
    [ObservableProperty] private EditorPage? _CurrentPage;
    [ObservableProperty] private string _CurrentPageHeader = string.Empty;
    [ObservableProperty] private string _CurrentPageDescription = string.Empty;
    [ObservableProperty] private bool _CurrentPageNeedsHighPrivileges;
    [ObservableProperty] private bool _HasHighPrivileges;
    #endregion Bindings

    #region Properties
    public override string FlyoutHeader => "Page properties";
    public override PackIconForkAwesomeKind FlyoutHeaderIcon => (PackIconForkAwesomeKind)549;
    #endregion Properties

    #region Interface
    public async override Task<bool> InitialiseFlyoutData(object? data = null)
    {
        if (data is not EditorPage page)
        {
            return false;
        }

        // Pending edits on the page already shown are resolved before the new page replaces it. On
        // Cancel, false is returned and the old page stays loaded.
        bool canContinue = await SaveCurrentPageIfAnyChanges();

        if (!canContinue)
        {
            return false;
        }

        LoadPageProperties(page);
        return true;
    }
    #endregion Interface
    #region Commands
    [RelayCommand]
    private void LoadPageProperties(EditorPage page)
    {
        // Guards the command path, where the view may pass a null parameter.
        if (page is null) { return; }

        CurrentPage = page;
        CurrentPageHeader = page.PageHeader;
        // A null description is stored as "", matching how the change check reads the page. An
        // untouched page therefore never counts as changed.
        CurrentPageDescription = page.PageDescription ?? "";
        CurrentPageNeedsHighPrivileges = page.NeedsHighPrivileges;
    }


    /// <summary>
    /// This does not close out the flyout and skips user checks,
    /// </summary>
    /// <returns></returns>
    [RelayCommand]
    private async Task SavePageProperties()
    {
        // A blank header is still rejected by SaveLocalPagePropertyValues with a toast.
        await SaveCurrentPageIfAnyChanges(false);
    }

    [RelayCommand]
    private async Task ClosePageProperties()
    {
        // Cancel keeps the flyout open. Yes or No closes it with the without-checks flag set,
        // since the changes were just resolved.
        var shouldContinue = await SaveCurrentPageIfAnyChanges();

        if (!shouldContinue) { return; }

        ClosePagePropertiesFlyout(true);
    }
    #endregion Commands
    private async Task<bool> SaveCurrentPageIfAnyChanges(bool askUser = true)
    {
        var editorPage = CurrentPage;

        if (editorPage is null)
        {
            ClosePagePropertiesFlyout(true);
            return true;
        }

        // Without changes, no prompt is shown and true is returned.
        bool hasUnsavedChanges = EditorPagePropertiesHaveUnsavedChanges();

        if (hasUnsavedChanges)
        {
            if (askUser)
            {
                // Yes saves before continuing, No continues without writing, and Cancel returns
                // false so the caller stops.
                YesNoCancelDialogResult dialogResult = await _MacroEditorDialogService.AskUserHowToProceedWithUnsavedEditorPageInformation();

                switch (dialogResult)
                {
                    case YesNoCancelDialogResult.Cancel:
                        return false;

                    case YesNoCancelDialogResult.Yes:
                        await SaveLocalPagePropertyValues(editorPage);
                        break;

                    case YesNoCancelDialogResult.No:
                        break;
                }
            }
            else
            {
                await SaveLocalPagePropertyValues(editorPage);
            }
        }
        return true;
    }

    private async Task SaveLocalPagePropertyValues(EditorPage editorPage)
    {
        // The current field values are captured before validation so that one consistent set is
        // written.
        string header = CurrentPageHeader;
        string description = CurrentPageDescription;
        bool needsHighPrivileges = CurrentPageNeedsHighPrivileges;

        // For a null, empty or whitespace-only header, a toast is sent and the method returns. The
        // page is left as it was and no update messages go out.
        if (string.IsNullOrWhiteSpace(header))
        {
            Messenger.Send(new SiMon_Common.Messages.ToastMessage(true, "Header needs to have a valid value"));
            return;
        }

        description = description ?? "";

        if (editorPage is null)
        {
            return;
        }

        // The page object is updated before the messages are sent, so receivers see the new
        // values.
        editorPage.PageHeader = header;
        editorPage.PageDescription = description;
        editorPage.NeedsHighPrivileges = needsHighPrivileges;

        Messenger.Send(new UpdatePagePropertiesMessage(editorPage));
        // Tells listeners the set of available pages has changed, with false as its argument.
        Messenger.Send(new AvailablePagesUpdatedMessage(false));
        await Task.CompletedTask;
    }

    private void ClosePagePropertiesFlyout(bool closeWithoutChecks = false)
    {
        Messenger.Send(new CloseEditorSettingsFlyoutMessage(closeWithoutChecks));
    }

    public async override Task<bool> CanClose()
    {
        // Runs the same prompt as closing by command, so closing is refused only when the user
        // picks Cancel.
        return await SaveCurrentPageIfAnyChanges();
    }
    /// <summary>
    /// Uses ordinal, case-sensitive comparisons and returns true on the first difference. For
    /// example, a page description of null against a field holding "" counts as unchanged, while
    /// header "Intro" against "Intro " counts as changed. Without a loaded page, the method returns
    /// false.
    /// </summary>
    private bool EditorPagePropertiesHaveUnsavedChanges()
    {
        if (CurrentPage is not EditorPage editorPage)
        {
            return false;
        }

        string headerToSaveAs = editorPage.PageHeader;
        string descriptionToSaveAs = editorPage.PageDescription ?? "";
        bool needsHighPrivilegesToSaveAs = editorPage.NeedsHighPrivileges;

        if (!string.Equals(headerToSaveAs, CurrentPageHeader))
        {
            return true;
        }

        if (!string.Equals(descriptionToSaveAs, CurrentPageDescription))
        {
            return true;
        }

        if (needsHighPrivilegesToSaveAs != CurrentPageNeedsHighPrivileges)
        {
            return true;
        }

        return false;
    }
}
