/*
 * Request messages that ask the notification manager to show a progress notification and answer
 * with its controller. Constructors without arguments use a fresh NotificationArgs.Default, so the
 * header is shown.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;

namespace SiMon_Common.Services.Notifications
{
    /// <summary>
    /// The recipient supplies the controller through Reply.
    /// </summary>
    public class ProgressNotificationMessage : RequestMessage<ProgressNotificationController>
    {
        public string Header { get; }
        public string Message { get; }
        public bool IsIndetermined { get; }
        public NotificationArgs Arguments { get; }

        public ProgressNotificationMessage(string header, string message, bool isIndetermined)
        {
            Header = header;
            Message = message;
            IsIndetermined = isIndetermined;
            Arguments = NotificationArgs.Default;
        }

        public ProgressNotificationMessage(string header, string message, bool isIndetermined, NotificationArgs args)
        {
            Header = header;
            Message = message;
            IsIndetermined = isIndetermined;
            Arguments = args;
        }
    }

    /// <summary>
    /// Still takes an isIndetermined flag, which the manager honours over the message type. It
    /// exists as a separate type so that it gets its own handler.
    /// </summary>
    public class IndeterminedProgressNotificationMessage : ProgressNotificationMessage
    {
        public IndeterminedProgressNotificationMessage(string header, string message, bool isIndetermined) : base(header, message, isIndetermined)
        {
        }

        public IndeterminedProgressNotificationMessage(string header, string message, bool isIndetermined, NotificationArgs args) : base(header, message, isIndetermined, args)
        {
        }
    }

    /// <summary>
    /// Not derived from ProgressNotificationMessage: it has no indetermined flag, and its reply is
    /// a DeterminedProgressNotificationController that can set the progress value.
    /// </summary>
    public class DeterminedProgressNotificationMessage : RequestMessage<DeterminedProgressNotificationController>
    {
        public string Header { get; }
        public string Message { get; }
        public NotificationArgs Arguments { get; }

        public DeterminedProgressNotificationMessage(string header, string message)
        {
            Header = header;
            Message = message;
            Arguments = NotificationArgs.Default;
        }

        public DeterminedProgressNotificationMessage(string header, string message, NotificationArgs args)
        {
            Header = header;
            Message = message;
            Arguments = args;
        }
    }
}
