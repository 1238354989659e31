/*
 * Asks a recipient for a yes, no or cancel answer, passing a title, a message, an identifier, the
 * button focus and an icon, and gets back the result together with a DontAskMeAgain flag.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using MahApps.Metro.IconPacks;
using PelroVan.WPF.Interfaces;

namespace PelroVan.WPF.Messages.Async;

public class YesNoCancelRequestMessageAsync : AsyncRequestMessage<YesNoCancelMessageResults>, IMessage
{
    /// <summary>
    /// By default the negative button gets the focus, ShowDontAskMeAgain is false and the icon is
    /// QuestionCircle.
    /// </summary>
    public YesNoCancelRequestMessageAsync(string title, string message, string messageIdentifier, YesNoCancelDialogButtonFocus buttonFocus = YesNoCancelDialogButtonFocus.Negative, bool showDontAskMeAgain = false, PackIconForkAwesomeKind iconKind = PackIconForkAwesomeKind.QuestionCircle)
    {
        Title = title;
        Message = message;
        MessageIdentifier = messageIdentifier;
        ButtonFocus = buttonFocus;
        ShowDontAskMeAgain = showDontAskMeAgain;
        IconKind = iconKind;
    }

    public string MessageIdentifier { get; }
    public string Title { get; }
    public string Message { get; }
    public YesNoCancelDialogButtonFocus ButtonFocus { get; }
    public bool ShowDontAskMeAgain { get; }
    public PackIconForkAwesomeKind IconKind { get; }
}

public class YesNoCancelMessageResults
{
    /// <summary>
    /// DontAskMeAgain defaults to false, so callers that never offer that option can pass only the
    /// result.
    /// </summary>
    public YesNoCancelMessageResults(YesNoCancelDialogResult dialogResult, bool dontAskMeAgain = false)
    {
        Result = dialogResult;
        DontAskMeAgain = dontAskMeAgain;
    }

    public YesNoCancelDialogResult Result { get; }
    public bool DontAskMeAgain { get; }
}
