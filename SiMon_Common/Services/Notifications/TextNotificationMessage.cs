
namespace SiMon_Common.Services.Notifications;

/// <summary>
/// Represents a request message that can be sent to the Locator in order to request
/// showing a text notification (see Locator.NotificationManager for details).
/// </summary>
public class TextNotificationMessage
{
   /// <summary>
   /// This is not a request message, unlike the question messages, so the sender gets no reply or
   /// controller back.
   /// </summary>
   public string Header { get; }
    public string Message { get; }
    public NotificationType NotificationType { get; }
    public TextNotificationArgs Arguments { get; }

    /// <summary>
    /// Initializes a new instance of the <see cref="TextNotificationMessage"/> class with default
    /// notification arguments.
    /// </summary>
    /// <param name="header">The header of the notification.</param>
    /// <param name="message">The content of the notification.</param>
    /// <param name="type">Type of the notification influencing it's color.</param>
    /// <see cref="TextNotificationArgs.Default"/>
    /// <see cref="NotificationType"/>
    public TextNotificationMessage(string header, string message, NotificationType type)
    {
        Header = header;
        Message = message;
        NotificationType = type;
        // Default builds a new object on each read, so this message owns its args and nothing else
        // shares them.
        Arguments = TextNotificationArgs.Default;
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="TextNotificationMessage"/> class with custom
    /// notification arguments.
    /// </summary>
    /// <param name="header">The header of the notification.</param>
    /// <param name="message">The content of the notification.</param>
    /// <param name="type">Type of the notification influencing it's color.</param>
    /// <param name="args">Notification arguments that modify the behavior of the notification.</param>
    /// <see cref="TextNotificationArgs"/>
    /// <see cref="NotificationType"/>
    public TextNotificationMessage(string header, string message, NotificationType type, TextNotificationArgs args)
    {
        Header = header;
        Message = message;
        NotificationType = type;
        // The args reference is stored as passed, so later changes the caller makes are visible
        // here.
        Arguments = args;
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="TextNotificationMessage"/> class with custom notification arguments.
    /// </summary>
    /// <param name="header">The header of the notification.</param>
    /// <param name="message">The content of the notification.</param>
    /// <param name="type">Type of the notification influencing it's color.</param>
    /// <param name="showIcon">Whether to show an icon that corresponds to a notification type.</param>
    /// <param name="showHeader">Whether to show the header in addition to the message.
    /// If set to false, the header passed in at creation will be ignored.</param>
    /// <param name="hideAutomatically">Whether the notification should be removed from the queue automatically
    /// after a specified amount of time.</param>
    /// <param name="hideAfterMilliseconds">The amount of time in milliseconds after which the notification should
    /// hide automatically.</param>
    /// <see cref="NotificationType"/>
    public TextNotificationMessage(string header, string message, NotificationType type, bool showIcon, bool showHeader,
        bool hideAutomatically, int hideAfterMilliseconds)
    {
        Header = header;
        Message = message;
        NotificationType = type;
        // Details and DetailsDescription keep their defaults (none and "Details").
        // hideAfterMilliseconds only matters when hideAutomatically is true. It is not
        // range-checked, so 0 or a negative value passes through unchanged.
        Arguments = new TextNotificationArgs()
        {
            ShowHeader = showHeader,
            ShowIcon = showIcon,
            HideAfterMilliseconds = hideAfterMilliseconds,
            HideAutomatically = hideAutomatically
        };
    }
}
