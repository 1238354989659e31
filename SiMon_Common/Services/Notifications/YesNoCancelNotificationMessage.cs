namespace SiMon_Common.Services.Notifications;

/// <summary>
/// Represents a request message that can be sent to the Locator in order to request
/// showing a yes-no-cancel notification and awaiting user answer (see Locator.NotificationManager for details).
/// </summary>
public class YesNoCancelNotificationMessage : QuestionNotificationMessage
{
    /// <summary>
    /// Initializes a new instance of the <see cref="YesNoCancelNotificationMessage"/> class with default
    /// notification arguments.
    /// </summary>
    /// <param name="header">The header of the notification.</param>
    /// <param name="message">The content of the notification.</param>
    /// <see cref="NotificationArgs.Default"/>
    public YesNoCancelNotificationMessage(string header, string message) : base(header, message)
    {
        
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="YesNoCancelNotificationMessage"/> class with custom notification arguments.
    /// </summary>
    /// <param name="header">The header of the notification.</param>
    /// <param name="message">The content of the notification.</param>
    /// <param name="args">Notification arguments that modify the behavior of the notification.</param>
    /// <see cref="NotificationArgs"/>
    public YesNoCancelNotificationMessage(string header, string message, NotificationArgs args)
        : base(header, message, args)
    {

    }
}
