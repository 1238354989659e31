/*
 * Pairs a notification with its details as a single message payload.
 */
namespace SiMon_Common.Services.Notifications
{
    public record NotificationAndDetails(Notification Notification, NotificationDetails Details);
}
