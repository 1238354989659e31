/*
 * Declares the notification service: one observable collection holds the notifications being
 * shown, and the Show methods add entries of different kinds. Information, warning, error and
 * success notifications return nothing, while progress and question notifications return a
 * controller through which the caller updates or answers them.
 */
using System.Collections.ObjectModel;

namespace SiMon_Common.Services.Notifications;

/// <summary>
/// Shows notifications and hands back controllers to update or answer them.
/// </summary>
public interface INotificationManagerService
{
    ObservableCollection<Notification> Notifications { get; }
    DeterminedProgressNotificationController ShowDeterminedProgress(string header, string message, NotificationArgs? args = null);
    ProgressNotificationController ShowIndeterminedProgress(string header, string message, NotificationArgs? args = null);
    ProgressNotificationController ShowProgress(string header, string message, bool isIndetermined, NotificationArgs? args = null);
    void ShowInformation(string header, string message, TextNotificationArgs? args = null);
    void ShowWarning(string header, string message, TextNotificationArgs? args = null);
    void ShowError(string header, string message, TextNotificationArgs? args = null);
    void ShowSuccess(string header, string message, TextNotificationArgs? args = null);
    QuestionNotificationController ShowConfirmCancel(string header, string message, NotificationArgs? args = null);
    QuestionNotificationController ShowYesNoCancel(string header, string message, NotificationArgs? args = null);
}

/// <summary>
/// Acts on a request to see a notification's details.
/// </summary>
public interface INotificationDetailHandler
{
    /// <summary>
    /// The handler receives both the notification and its details, so it can act on the entry the
    /// request came from, and callers can await the returned task.
    /// </summary>
    Task HandleDetailsForNotification(Notification notification, NotificationDetails details);
}
