/*
 * Acts on a notification's details when they are requested. Custom-action details run their task.
 * Any other details are sent as a switch-content message aimed at BaseNotificationDetailViewModel,
 * which carries the notification and its details together.
 */
using System.Threading.Tasks;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Common.Messages.Async;
using SiMon_Common.ViewModels;

namespace SiMon_Common.Services.Notifications;

public class NotificationDetailHandler : INotificationDetailHandler
{
    protected readonly IMessenger _Messenger;

    public NotificationDetailHandler(IMessenger messenger)
    {
        _Messenger = messenger;
    }

    public async Task HandleDetailsForNotification(Notification notification, NotificationDetails details)
    {
        if (details is CustomActionNotificationDetails customActionNotificationDetails)
        {
            await HandleCustomAction(customActionNotificationDetails);
        }
        else
        {
            var message = new NotificationAndDetails(notification, details);
            _Messenger.SendSwitchContentAsyncMessage(typeof(BaseNotificationDetailViewModel), message, true);
        }
    }

    /// <summary>
    /// The task must not have been started yet, because Task.Start throws on a task that is already
    /// running. Awaiting the task passes on any exception it throws.
    /// </summary>
    public static async Task HandleCustomAction(CustomActionNotificationDetails actionDetails)
    {
        var task = actionDetails.ActionTask;
        task.Start();
        await task;
    }
}
