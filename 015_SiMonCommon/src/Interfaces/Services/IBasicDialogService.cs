using CommunityToolkit.Mvvm.Messaging;
using SiMon_Common.Enums;
using SiMon_Common.Messages.Async;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// The dialogs every app offers: notifications, questions, text, password, login, value, colour and
/// path requests. Requests that can be dismissed return a OneOf with Cancelled and Invalid.
/// </summary>
public interface IBasicDialogService
{
    IMessenger GetMessenger();

    /// <summary>
    /// The window that owns the dialogs, or null.
    /// </summary>
    object? GetDialogOwner();

    Task<bool> SendNotification(string title, string message);

    Task<PasswordDialogResult> SendPasswordRequest(string title, string message);

    /// <summary>
    /// Asks for a user name and a password; both are null or empty when the user cancels.
    /// </summary>
    Task<(string? Username, string? Password)> SendLoginRequest(string title, string message);

    /// <summary>
    /// Asks for a numpad password, checked by passwordCheck; null when the user cancels.
    /// </summary>
    Task<string?> SendNumpadPasswordRequest(bool showPassword, Func<string, bool> passwordCheck, string passwordNotCorrectError);

    /// <summary>
    /// messageIdentifier ties a "don't ask me again" answer to this question.
    /// </summary>
    Task<YesNoCancelMessageResults> SendYesNoCancelRequest(string title, string message, string messageIdentifier,
        YesNoCancelDialogButtonFocus buttonFocus = YesNoCancelDialogButtonFocus.Negative, bool dontAskMeAgain = false,
        YesNoCancelDialogResult defaultAnswer = YesNoCancelDialogResult.Cancel, DialogIconKind dialogIconKind = DialogIconKind.QuestionMark);

    Task<InputDialogResult> SendUserInputRequest(string message = "", string title = "", string suggestion = "");

    Task<MultipleInputDialogResult> SendValueSelectionRequest(List<string> possibleChoices, string? preselectedValue = null,
        bool allowMultiSelect = false, string message = "", string title = "");

    Task<ColorDialogResult> SendColorSelectionRequest(DialogColor color, string message = "", string title = "");

    MultipleInputDialogResult SendFilePathRequest(string fileFilter = "", bool allowMultiSelect = false, string? startupLocation = null);

    MultipleInputDialogResult SendDirectoryPathRequest(bool allowMultiSelect = false, string? startupLocation = null);
}
