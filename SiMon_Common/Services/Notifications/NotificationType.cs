namespace SiMon_Common.Services.Notifications;

/// <summary>
/// The kind of a notification, which sets its colour and icon.
/// </summary>
public enum NotificationType
{
    Information,
    Success,
    Warning,
    Error
}

/// <summary>
/// Where new notifications are put: TopToBottom appends them, BottomToTop puts them first.
/// </summary>
public enum NotificationManagerInsertDirection
{
    TopToBottom,
    BottomToTop
}

/// <summary>
/// The option chosen on a question notification.
/// </summary>
public enum QuestionNotificationResult
{
    Positive,
    Negative,
    Cancel
}
