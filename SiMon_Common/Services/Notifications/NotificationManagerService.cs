/*
 * Keeps the shown notifications in an observable collection and serves requests to show text,
 * progress and question notifications, either through direct calls or through messenger messages
 * answered with a controller. Each new notification is added on the dispatcher, at the end or at
 * the front depending on InsertDirection, and the manager subscribes to its Hiding, StartHiding
 * and DetailsRequest events. Hiding removes it at once. StartHiding marks it as fading, waits
 * FadeoutDuration and then removes it. A details request goes to the detail handler and then fades
 * the notification out. Removal flags the notification hidden and detaches the events.
 */
using System;
using System.Collections.ObjectModel;
using System.Threading.Tasks;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.ViewModels;

namespace SiMon_Common.Services.Notifications;

public partial class NotificationManagerService : ObservableRecipient, INotificationManagerService,
    IRecipient<ProgressNotificationMessage>, IRecipient<DeterminedProgressNotificationMessage>,
    IRecipient<IndeterminedProgressNotificationMessage>, IRecipient<TextNotificationMessage>,
    IRecipient<ConfirmCancelNotificationMessage>, IRecipient<YesNoCancelNotificationMessage>
{
    private readonly INotificationDetailHandler _NotificationDetailHandler;
    private readonly IDispatcherService _DispatcherService;

    /// <summary>
    /// Decides whether new notifications are appended (TopToBottom) or put at index 0
    /// (BottomToTop).
    /// </summary>
    [ObservableProperty] private NotificationManagerInsertDirection _InsertDirection;
    /// <summary>
    /// Milliseconds between a notification starting to hide and its removal from the collection;
    /// 125 by default.
    /// </summary>
    [ObservableProperty] private int _FadeoutDuration = 125;

    public NotificationManagerService(INotificationDetailHandler notificationDetailHandler,
        IDispatcherService dispatcherService, IMessenger messenger) : base(messenger)
    {
        // Activating the recipient registers every IRecipient handler below with the messenger, so
        // messages are received as soon as the service is constructed.
        IsActive = true;
        _NotificationDetailHandler = notificationDetailHandler;
        _DispatcherService = dispatcherService;
        Notifications = new ObservableCollection<Notification>();
    }

    public ObservableCollection<Notification> Notifications { get; }

    #region Handle messages

    /// <summary>
    /// The messenger dispatches by exact message type, so this subtype needs its own handler. It
    /// forwards to the base handler, which still uses the message's IsIndetermined flag.
    /// </summary>
    public void Receive(IndeterminedProgressNotificationMessage message)
    {
        Receive((ProgressNotificationMessage)message);
    }

    /// <summary>
    /// The reply hands the sender the controller for the notification just shown.
    /// </summary>
    public void Receive(ProgressNotificationMessage message)
    {
        message.Reply(ShowProgress(message.Header, message.Message, message.IsIndetermined, message.Arguments));
    }

    public void Receive(DeterminedProgressNotificationMessage message)
    {
        message.Reply(ShowDeterminedProgress(message.Header, message.Message, message.Arguments));
    }

    public void Receive(TextNotificationMessage message)
    {
        // Text notifications need no reply; the message only shows one.
        ShowTextNotification(message.Header, message.Message, message.NotificationType, message.Arguments);
    }

    public void Receive(ConfirmCancelNotificationMessage message)
    {
        message.Reply(ShowConfirmCancel(message.Header, message.Message, message.Arguments));
    }

    public void Receive(YesNoCancelNotificationMessage message)
    {
        message.Reply(ShowYesNoCancel(message.Header, message.Message, message.Arguments));
    }

    #endregion

    #region Internal handling

    private void InsertNotification(Notification notification)
    {
        // The collection is only ever changed through the dispatcher, here and on removal.
        _DispatcherService.Invoke(() =>
        {

            switch (InsertDirection)
            {
                case NotificationManagerInsertDirection.TopToBottom:
                    Notifications.Add(notification);
                    break;
                case NotificationManagerInsertDirection.BottomToTop:
                    Notifications.Insert(0, notification);
                    break;
            }
        });

        // Handlers are attached after insertion and detached in CleanUpAfterMessageWasHidden, so
        // the manager drops its references once the notification is gone.
        notification.Hiding += Notification_Hiding;
        notification.StartHiding += Notification_StartHiding;
        notification.DetailsRequest += Notification_DetailsRequest;
    }

    private void RemoveNotification(Notification notification)
    {
        _DispatcherService.Invoke(() =>
        {
            Notifications.Remove(notification);
        });

        // IsHidden lets a pending delayed hide see that this notification has already been
        // removed.
        notification.IsHidden = true;
        CleanUpAfterMessageWasHidden(notification);
    }

    private void CleanUpAfterMessageWasHidden(Notification notification)
    {
        notification.Hiding -= Notification_Hiding;
        notification.StartHiding -= Notification_StartHiding;
        notification.DetailsRequest -= Notification_DetailsRequest;
    }

    /// <summary>
    /// Both flags are checked after the delay because the notification may have been faded or
    /// removed in the meantime, for example by a details request. This keeps it from being
    /// processed a second time.
    /// </summary>
    private async Task StartHidingNotificationAfterDelay(Notification notification, int delay)
    {
        await Task.Delay(delay);
        if (notification.HidingHasStarted) return;
        if (notification.IsHidden) return;

        await StartHidingNotification(notification);
    }

    /// <summary>
    /// Removes the notification immediately without a fade; used for the Hiding event.
    /// </summary>
    private void HideNotification(Notification notification)
    {
        _DispatcherService.Invoke(() => RemoveNotification(notification));
    }
        
    /// <summary>
    /// HidingHasStarted is set first so that a later delayed hide skips this notification. The
    /// notification is then removed after FadeoutDuration, 125 ms by default.
    /// </summary>
    private async Task StartHidingNotification(Notification notification)
    {
        await _DispatcherService.InvokeAsync(async () =>
        {
            notification.HidingHasStarted = true;
            await Task.Delay(FadeoutDuration);
            RemoveNotification(notification);
        });
    }

    #endregion Internal handling

    #region Notification events

    private void Notification_Hiding(object sender, EventArgs e)
    {
        if (sender is not Notification notification) return;
        HideNotification(notification);
    }

    /// <summary>
    /// As an event handler this is async void, so the notification raising the event does not wait
    /// for the fade.
    /// </summary>
    private async void Notification_StartHiding(object sender, EventArgs e)
    {
        if (sender is not Notification notification) return;
        await StartHidingNotification(notification);
    }

    /// <summary>
    /// Notifications without details are ignored. Otherwise the notification fades out only after
    /// the detail handler's task completes, for example after a custom action has run.
    /// </summary>
    private async void Notification_DetailsRequest(object sender, EventArgs e)
    {
        if (sender is not Notification notification) return;
        if (notification.Details is not { } notificationDetails) return;

        await _NotificationDetailHandler.HandleDetailsForNotification(notification, notificationDetails);
        await StartHidingNotification(notification);
    }

    #endregion Notification events

    #region Notification actions

    /// <summary>
    /// Unlike ShowProgress, this returns the determined controller, whose UpdateStatus sets the
    /// progress value.
    /// </summary>
    public DeterminedProgressNotificationController ShowDeterminedProgress(string header, string message, NotificationArgs? args = null)
    {
        args ??= NotificationArgs.Default;

        var determinedProgressNotification = new DeterminedProgressNotification
        {
            Message = message, Header = header, HasHeader = args.ShowHeader
        };
        InsertNotification(determinedProgressNotification);
        return new DeterminedProgressNotificationController(determinedProgressNotification);
    }

    public ProgressNotificationController ShowIndeterminedProgress(string header, string message, NotificationArgs? args = null)
    {
        return ShowProgress(header, message, true, args);
    }

    /// <summary>
    /// The flag picks the concrete type and is also stored on IsIndetermined. A determined
    /// notification made here is returned only as a ProgressNotificationController.
    /// </summary>
    public ProgressNotificationController ShowProgress(string header, string message, bool isIndetermined, NotificationArgs? args = null)
    {
        args ??= NotificationArgs.Default;

        var notification = isIndetermined
            ? new IndeterminedProgressNotification()
            : (ProgressNotification) new DeterminedProgressNotification();

        notification.Message = message;
        notification.Header = header;
        notification.IsIndetermined = isIndetermined;
        notification.HasHeader = args.ShowHeader;

        InsertNotification(notification);
        return new ProgressNotificationController(notification);
    }

    public void ShowInformation(string header, string message, TextNotificationArgs? args = null)
    {
        ShowTextNotification(header, message, NotificationType.Information, args);
    }

    public void ShowWarning(string header, string message, TextNotificationArgs? args = null)
    {
        ShowTextNotification(header, message, NotificationType.Warning, args);
    }

    public void ShowError(string header, string message, TextNotificationArgs? args = null)
    {
        ShowTextNotification(header, message, NotificationType.Error, args);
    }

    public void ShowSuccess(string header, string message, TextNotificationArgs? args = null)
    {
        ShowTextNotification(header, message, NotificationType.Success, args);
    }

    private void ShowTextNotification(string header, string message, NotificationType notificationType, TextNotificationArgs? args = null)
    {
        // Details are attached only when given, together with their description. Auto-hide needs
        // both HideAutomatically and a positive HideAfterMilliseconds; for example, 3000 starts
        // the fade after 3 s, and removal follows FadeoutDuration later.
        args ??= TextNotificationArgs.Default;

        var notification = new TextNotification
        {
            Message = message,
            HasHeader = args.ShowHeader,
            Header = header,
            NotificationType = notificationType,
            ShowIcon = args.ShowIcon
        };

        if (args.Details != null)
        {
            notification.SetDetails(args.Details, args.DetailsDescription);
        }

        if (args.HideAutomatically && args.HideAfterMilliseconds > 0)
        {
            // The delayed hide runs on the thread pool and is not awaited, so this method returns
            // at once. Its delay starts just before the notification is inserted.
            Task.Run(async () =>
            {
                await StartHidingNotificationAfterDelay(notification, args.HideAfterMilliseconds);
            });
        }

        InsertNotification(notification);
    }

    /// <summary>
    /// Confirm/cancel and yes/no/cancel both return a QuestionNotificationController and differ
    /// only in the notification type they create.
    /// </summary>
    public QuestionNotificationController ShowConfirmCancel(string header, string message, NotificationArgs? args = null)
    {
        args ??= NotificationArgs.Default;

        var confirmCancelNotification = new ConfirmCancelNotification
        {
            Header = header, Message = message, HasHeader = args.ShowHeader
        };
        InsertNotification(confirmCancelNotification);
        return new QuestionNotificationController(confirmCancelNotification);
    }

    public QuestionNotificationController ShowYesNoCancel(string header, string message, NotificationArgs? args = null)
    {
        args ??= NotificationArgs.Default;

        var yesNoCancelNotification = new YesNoCancelNotification
        {
            Header = header, Message = message, HasHeader = args.ShowHeader
        };
        InsertNotification(yesNoCancelNotification);
        return new QuestionNotificationController(yesNoCancelNotification);
    }

    #endregion Notification actions
}
