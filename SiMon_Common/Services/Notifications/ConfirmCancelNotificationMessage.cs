namespace SiMon_Common.Services.Notifications;

/// <summary>
/// Represents a request message that can be sent to the Locator in order to request
/// showing a confirm-cancel notification and awaiting user answer (see Locator.NotificationManager for details).
/// </summary>
public class ConfirmCancelNotificationMessage : QuestionNotificationMessage
{
    /// <summary>
    /// Initializes a new instance of the <see cref="ConfirmCancelNotificationMessage"/> class with default
    /// notification arguments.
    /// </summary>
    /// <param name="header">The header of the notification.</param>
    /// <param name="message">The content of the notification.</param>
    /// <see cref="NotificationArgs.Default"/>
    public ConfirmCancelNotificationMessage(string header, string message) : base(header, message)
    {

    }

    /// <summary>
    /// Initializes a new instance of the <see cref="ConfirmCancelNotificationMessage"/> class with custom notification arguments.
    /// </summary>
    /// <param name="header">The header of the notification.</param>
    /// <param name="message">The content of the notification.</param>
    /// <param name="args">Notification arguments that modify the behavior of the notification.</param>
    /// <see cref="NotificationArgs"/>
    public ConfirmCancelNotificationMessage(string header, string message, NotificationArgs args)
        : base(header, message, args)
    {

    }
}
