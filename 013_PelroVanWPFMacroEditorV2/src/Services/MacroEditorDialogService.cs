/*
 * Wraps the shared dialog service to show the macro editor's two warning prompts: one when the
 * macro instance limit is reached, and one about unsaved page property changes. Each method awaits
 * a Yes/No/Cancel request and hands back only the user's answer.
 */
using SiMon_Common.Enums;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages.Async;
using System;
using System.Threading.Tasks;

namespace PelroVan.WPF.MacroEditorV2.Services;

public class MacroEditorDialogService : Interfaces.Services.IMacroEditorDialogService
{
    private readonly ISimonDialogService _DialogService;
    public MacroEditorDialogService(ISimonDialogService dialogService)
    {
        _DialogService = dialogService;
    }

    /// <summary>
    /// The limit is used only in the message text. The caller decides what Yes, No or Cancel leads
    /// to.
    /// </summary>
    public async Task<YesNoCancelDialogResult> SendMacroInstanceLimitReachedMessage(int limit)
    {
        const DialogIconKind NoTasksToBeStartedIconKind = DialogIconKind.Warning;

        // The negative button gets focus, No is passed as the default answer, and dontAskMeAgain
        // is off. The messageIdentifier is a fixed key that separates this prompt from the one
        // below.
        var messageResult = await _DialogService.SendYesNoCancelRequest(
            title: "Limit reached",
            message: $"Cannot create macro instance, since the limit has been reached (limit: {limit} instance(s)). {Environment.NewLine}Do you want more details about the location of the instances?",
            messageIdentifier: "macroeditor_show_more_details_about_macro_occurences",
            buttonFocus: YesNoCancelDialogButtonFocus.Negative,
            dontAskMeAgain: false,
            defaultAnswer: YesNoCancelDialogResult.No,
            dialogIconKind: NoTasksToBeStartedIconKind);

        // Only the Result of the dialog response reaches the caller.
        return messageResult.Result;
    }
    /// <summary>
    /// This uses the same warning icon, focus and default answer as the limit prompt, but it has
    /// its own identifier and a message with nothing interpolated.
    /// </summary>
    public async Task<YesNoCancelDialogResult> AskUserHowToProceedWithUnsavedEditorPageInformation()
    {
        const DialogIconKind NoTasksToBeStartedIconKind = DialogIconKind.Warning;
        var result = await _DialogService.SendYesNoCancelRequest(
            title: "Unsaved property changes",
            message: $"Do you want to save your unsaved property changes?",
            messageIdentifier: "macroeditor_save_unsaved_page_properties",
            buttonFocus: YesNoCancelDialogButtonFocus.Negative,
            dontAskMeAgain: false,
            defaultAnswer: YesNoCancelDialogResult.No,
            dialogIconKind: NoTasksToBeStartedIconKind);

        return result.Result;
    }
}
