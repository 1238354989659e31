/*
 * Sends a title and a message to a recipient that replies asynchronously with a bool, which the
 * sender awaits.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.Interfaces;

namespace PelroVan.WPF.Messages.Async;

public class NotificationMessageAsync : AsyncRequestMessage<bool>, IMessage
{
    public NotificationMessageAsync(string title, string message)
    {
        Title = title;
        Message = message;
    }

    public string Message { get; }
    public string Title { get; }
}
