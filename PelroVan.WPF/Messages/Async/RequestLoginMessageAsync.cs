/*
 * Asks a recipient for login credentials, showing the given title and message; the awaited reply
 * is a RequestLoginMessageResults.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.Interfaces;

namespace PelroVan.WPF.Messages.Async;

public class RequestLoginMessageAsync : AsyncRequestMessage<RequestLoginMessageResults>, IMessage
{
    public RequestLoginMessageAsync(string title, string message)
    {
        Title = title;
        Message = message;
    }

    public string Title { get; }
    public string Message { get; }
}
