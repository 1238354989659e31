namespace SiMon_Common.Services.Notifications;

/// <summary>
/// Represents a <see cref="NotificationController"/> which exposes the ability to take a notification
/// and wait for user answer on it.
/// </summary>
public class QuestionNotificationController : NotificationController
{
    /// <summary>
    /// Gets the notification related to this controller.
    /// </summary>
    public QuestionNotification Notification { get; }
    
    /// <summary>
    /// Starts unsignaled and is set by the result handler, which releases every thread waiting in
    /// WaitForSelection.
    /// </summary>
    private readonly ManualResetEventSlim _ManualResetEvent = new ManualResetEventSlim();

    /// <summary>
    /// Initializes a new instance of the <see cref="QuestionNotificationController"/> class.
    /// </summary>
    /// <param name="notification">Notification related to this controller</param>
    public QuestionNotificationController(QuestionNotification notification) : base(notification)
    {
        Notification = notification;
        Notification.ResultSelected += Notification_ResultSelected;
    }

    /// <summary>
    /// Waits for user answer on this notification. The thread that calls this method is blocked until the answer is available.
    /// </summary>
    /// <returns>The result of the notification.</returns>
    public QuestionNotificationResult WaitForSelection()
    {
        // Waits with no timeout. Don't call this on the thread that raises ResultSelected, or no
        // answer can ever arrive.
        _ManualResetEvent.Wait();
        StartHidingNotification();
        return Notification.Result;
    }

    private void Notification_ResultSelected(object? sender, QuestionNotificationResult e)
    {
        // Unsubscribing after the first answer stops later selections from signaling again and
        // releases the notification's reference to this controller.
        Notification.ResultSelected -= Notification_ResultSelected;
        _ManualResetEvent.Set();
    }
}
