using CommunityToolkit.Mvvm.Messaging;
using SiMon_Common.Services.Notifications;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// The channels a view model talks to the user through.
/// </summary>
public interface ICommunicationService
{
    IMessenger Messenger { get; }
    IBasicDialogService Dialogs { get; }
    INotificationManagerService Notifications { get; }
    IActivityLogService ActivityLog { get; }
}
