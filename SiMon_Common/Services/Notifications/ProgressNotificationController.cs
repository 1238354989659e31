/*
 * Controllers for progress notifications. Each redeclares Notification with the concrete type,
 * while the base keeps the same instance, so base methods and these act on one object.
 */
namespace SiMon_Common.Services.Notifications;

public class ProgressNotificationController : NotificationController
{
    public ProgressNotificationController(ProgressNotification notification) : base(notification)
    {
        Notification = notification;
    }

    public new ProgressNotification Notification { get; }

    /// <summary>
    /// A null header hides the header rather than keeping the old one. Success switches the type to
    /// Success and starts hiding after 5000 ms without waiting; failure switches it to Error and
    /// schedules no hide.
    /// </summary>
    public void SetFinished(bool success, string finishMessage, string? header = null, bool updateTimestamp = true)
    {
        Notification.HasFinished = true;
        Notification.Success = success;
        Notification.Message = finishMessage;

        if (header != null)
        {
            Notification.Header = header;
        }
        else
        {
            SetHeaderVisibility(false);
        }

        var notificationType = success
            ? NotificationType.Success
            : NotificationType.Error;
        UpdateNotificationType(notificationType, updateTimestamp);

        if (success)
        {
            StartHidingNotification(5000);
        }
    }
}

public class DeterminedProgressNotificationController : ProgressNotificationController
{
    public DeterminedProgressNotificationController(DeterminedProgressNotification notification) : base(notification)
    {
        Notification = notification;
    }

    public new DeterminedProgressNotification Notification { get; }

    public void UpdateStatus(double currentStatus)
    {
        if (currentStatus < 0) currentStatus = 0;
        if (currentStatus > 100) currentStatus = 100;

        Notification.CurrentProgress = currentStatus;
    }

    /// <summary>
    /// Converts a count to a percentage: 3 of 4 gives 75, and 5 of 4 gives 125, which is clamped to
    /// 100. A zero in either count gives 0.
    /// </summary>
    public void UpdateStatus(int currentItem, int maxItems)
    {
        if (currentItem == 0 || maxItems == 0)
        {
            UpdateStatus(0);
            return;
        }

        var progress = (double)currentItem / maxItems * 100;
        UpdateStatus(progress);
    }
}
