/*
 * Detail payloads that a notification can carry: plain text, an exception with or without a
 * message, or a task to run. HasMessage is true only when a detail message was given; otherwise
 * DetailMessage is empty.
 */
using System;
using System.Threading.Tasks;

namespace SiMon_Common.Services.Notifications;

public abstract class NotificationDetails
{
    public bool HasMessage { get; }
    public string DetailMessage { get; }

    protected NotificationDetails(string detailMessage)
    {
        DetailMessage = detailMessage;
        HasMessage = true;
    }

    protected NotificationDetails()
    {
        DetailMessage = string.Empty;
        HasMessage = false;
    }
}

public class TextNotificationDetails : NotificationDetails
{
    public TextNotificationDetails(string detailMessage) : base(detailMessage) { }
}

public class ExceptionNotificationDetails : NotificationDetails
{
    public Exception Exception { get; }

    public ExceptionNotificationDetails(string message, Exception exception) : base(message)
    {
        Exception = exception;
    }

    /// <summary>
    /// Leaves DetailMessage empty and HasMessage false, and keeps only the exception.
    /// </summary>
    public ExceptionNotificationDetails(Exception exception)
    {
        Exception = exception;
    }
}

public class CustomActionNotificationDetails : NotificationDetails
{
    /// <summary>
    /// Carries no message. The detail handler starts this task, so pass it unstarted.
    /// </summary>
    public CustomActionNotificationDetails(Task actionTask)
    {
        ActionTask = actionTask;
    }

    public Task ActionTask { get; }
}
