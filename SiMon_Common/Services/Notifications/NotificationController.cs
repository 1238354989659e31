/*
 * Wraps one notification so that its creator can change it after it is shown: hide it, change its
 * type, message, details or header visibility, and set its timestamp. Type and message updates
 * also refresh the timestamp unless the caller passes false.
 */
using System;
using System.Threading.Tasks;

namespace SiMon_Common.Services.Notifications;

public class NotificationController
{
    public Notification Notification { get; }

    public NotificationController(Notification notification)
    {
        Notification = notification;
    }

    public void HideNotification()
    {
        Notification.HideNotification();
    }

    public void StartHidingNotification()
    {
        Notification.StartHidingNotification();
    }

    /// <summary>
    /// Waits on the thread pool before it starts hiding. The returned task completes only after
    /// both the delay and the call, so callers may await it or drop it.
    /// </summary>
    public async Task StartHidingNotification(int delay)
    {
        await Task.Run(async () =>
        {
            await Task.Delay(delay);
            StartHidingNotification();
        });
    }

    public void UpdateNotificationType(NotificationType notificationType, bool updateTimestamp = true)
    {
        Notification.SetNotificationType(notificationType);
        if (updateTimestamp) UpdateTimeStamp();
    }

    public void UpdateNotificationMessage(string message, bool updateTimestamp = true)
    {
        Notification.Message = message;
        if (updateTimestamp) UpdateTimeStamp();
    }

    public void SetNotificationDetails(NotificationDetails details, string detailDescription = "Details")
    {
        Notification.SetDetails(details, detailDescription);
    }

    public void UpdateTimeStamp(DateTime? timestamp = null)
    {
        // A null timestamp means the current local time.
        Notification.Timestamp = timestamp ?? DateTime.Now;
    }

    public void SetHeaderVisibility(bool isVisible)
    {
        Notification.HasHeader = isVisible;
    }
}
