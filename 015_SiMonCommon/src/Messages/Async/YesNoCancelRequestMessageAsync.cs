/*
 * Async request for a yes/no/cancel dialog with title, text, identifier, focused button, icon and
 * an optional don't-ask-again choice; the reply carries the chosen result and whether that choice
 * was ticked.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;

using SiMon_Common.Enums;
using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages.Async;

public class YesNoCancelRequestMessageAsync : AsyncRequestMessage<YesNoCancelMessageResults>, IMessage
{
    /// <summary>
    /// By default the negative button has focus, the don't-ask-again choice is hidden and a
    /// question mark icon is shown.
    /// </summary>
    public YesNoCancelRequestMessageAsync(string title, string message, string messageIdentifier,
                                          YesNoCancelDialogButtonFocus buttonFocus =
                                              YesNoCancelDialogButtonFocus.Negative,
                                          bool showDontAskMeAgain = false,
                                         DialogIconKind iconKind = DialogIconKind.QuestionMark)
    {
        Title              = title;
        Message            = message;
        MessageIdentifier  = messageIdentifier;
        ButtonFocus        = buttonFocus;
        ShowDontAskMeAgain = showDontAskMeAgain;
        IconKind           = iconKind;
    }

    public String MessageIdentifier { get; }
    public String Title { get; }
    public String Message { get; }
    public YesNoCancelDialogButtonFocus ButtonFocus { get; }
    public Boolean ShowDontAskMeAgain { get; }
    public DialogIconKind IconKind { get; }
}

public class YesNoCancelMessageResults
{
    /// <summary>
    /// dontAskMeAgain defaults to false, so a reply that omits it reports the choice unticked.
    /// </summary>
    public YesNoCancelMessageResults(YesNoCancelDialogResult dialogResult, bool dontAskMeAgain = false)
    {
        Result         = dialogResult;
        DontAskMeAgain = dontAskMeAgain;
    }

    public YesNoCancelDialogResult Result { get; }

    public bool DontAskMeAgain { get; }
}
