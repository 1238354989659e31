using CommunityToolkit.Mvvm.Messaging;
using SiMon_Common.Enums;
using SiMon_Common.Messages.Async;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Asks the user through dialogs; each request is a message on the messenger that a dialog handler answers.
/// </summary>
public interface IBasicDialogService
{
    IMessenger GetMessenger();
    Task<bool> SendNotification(string title, string message);
    Task<YesNoCancelMessageResults> SendYesNoCancelRequest(string title, string message, string messageIdentifier,
        YesNoCancelDialogButtonFocus buttonFocus = YesNoCancelDialogButtonFocus.Yes, bool offerDontAskMeAgain = false,
        YesNoCancelDialogResult defaultAnswer = default, DialogIconKind iconKind = DialogIconKind.Question);
    Task<InputDialogResult> SendUserInputRequest(string message = "", string title = "", string suggestion = "");
    Task<MultipleInputDialogResult> SendValueSelectionRequest(List<string> possibleChoices, List<string>? preselectedChoices = null,
        bool multipleChoicesAllowed = false, string message = "", string title = "");
    MultipleInputDialogResult SendFilePathRequest(string fileFilter = "", bool allowMultiSelect = false, string? startupLocation = null);
    MultipleInputDialogResult SendDirectoryPathRequest(bool allowMultiSelect = false, string? startupLocation = null);
}

/// <summary>
/// The dialogs of the SiMon client: the basic ones and the password and login requests.
/// </summary>
public interface ISimonDialogService : IBasicDialogService
{
    Task<PasswordDialogResult> SendPasswordRequest(string title, string message);
    Task<(string? username, string? password)> SendLoginRequest(string title, string message);
    Task<string?> SendNumpadPasswordRequest(bool showInput, Func<string, bool>? verificationFunction = null, string passwordIncorrectMessage = "Password incorrect");
}
