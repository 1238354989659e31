namespace SiMon_Common.Services.Notifications;

/// <summary>
/// Contains all possible customizations of a <see cref="TextNotification"/>.
/// </summary>
public class TextNotificationArgs : NotificationArgs
{
    /// <summary>
    /// Gets or sets notification details.
    /// </summary>
    public NotificationDetails? Details { get; set; }
    
    /// <summary>
    /// Gets or sets a value indicating whether to show an icon that corresponds to a notification type.
    /// </summary>
    /// <remarks>
    /// The icon is shown at the start of the notification.
    /// </remarks>
    public bool ShowIcon { get; set; } = true;
    
    /// <summary>
    /// Gets or sets a value indicating whether to hide the notification automatically after a while.
    /// </summary>
    public bool HideAutomatically { get; set; } = true;
    
    /// <summary>
    /// Gets or sets the amount of time in milliseconds after which the notification should
    /// hide automatically, assuming <see cref="HideAutomatically"/> is set to true.
    /// </summary>
    public int HideAfterMilliseconds { get; set; } = 5000;

    /// <summary>
    /// Gets or sets the text displayed on the button which opens and closes notification details.
    /// </summary>
    public string DetailsDescription { get; set; } = "Details";

    /// <summary>
    /// Gets the standard notification args. It is customized to hide automatically
    /// with an 5 second timeout and show the icon.
    /// </summary>
    public static TextNotificationArgs Default
    {
        // A new instance on every read, so callers can change the result without affecting other
        // notifications. Besides the initializer values, it sets ShowHeader explicitly.
        get => new()
        {
            ShowHeader = true,
            ShowIcon = true,
            HideAutomatically = true,
            HideAfterMilliseconds = 5000
        };
    }

    /// <summary>
    /// Gets the standard headerless notification args. It is customized to hide automatically
    /// with an 5 second timeout, show the icon and hide the header.
    /// </summary>
    public static TextNotificationArgs Headerless
    {
        // Same as Default except ShowHeader is false, so the header passed with the message is not
        // displayed.
        get => new()
        {
            ShowHeader = false,
            ShowIcon = true,
            HideAutomatically = true,
            HideAfterMilliseconds = 5000
        };
    }
}
