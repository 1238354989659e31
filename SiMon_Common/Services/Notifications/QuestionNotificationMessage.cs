using CommunityToolkit.Mvvm.Messaging.Messages;

namespace SiMon_Common.Services.Notifications;

/// <summary>
/// Represents a request message that can be sent to the Locator in order to request
/// showing a question notification and awaiting user answer (see Locator.NotificationManager for details).
/// </summary>
public class QuestionNotificationMessage : RequestMessage<QuestionNotificationController>
{
    /// <summary>
    /// The recipient replies with a QuestionNotificationController, and the sender blocks on its
    /// WaitForSelection to get the answer.
    /// </summary>
    public string Header { get; }
    public string Message { get; }
    public NotificationArgs Arguments { get; }
    
    /// <summary>
    /// Initializes a new instance of the <see cref="QuestionNotificationMessage"/> class with default
    /// notification arguments.
    /// </summary>
    /// <param name="header">The header of the notification.</param>
    /// <param name="message">The content of the notification.</param>
    /// <see cref="NotificationArgs.Default"/>
    public QuestionNotificationMessage(string header, string message)
    {
        Header = header;
        Message = message;
        Arguments = NotificationArgs.Default;
    }
    
    /// <summary>
    /// Initializes a new instance of the <see cref="QuestionNotificationMessage"/> class with custom notification arguments.
    /// </summary>
    /// <param name="header">The header of the notification.</param>
    /// <param name="message">The content of the notification.</param>
    /// <param name="args">Notification arguments that modify the behavior of the notification.</param>
    /// <see cref="NotificationArgs"/>
    public QuestionNotificationMessage(string header, string message, NotificationArgs args)
    {
        Header = header;
        Message = message;
        // The args reference is kept as given, so changes the caller makes to it later are seen
        // through this message.
        Arguments = args;
    }
}
