/*
 * Asks a recipient for a password, showing a title and a message; the awaited reply is a
 * RequestPasswordMessageResults.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.Interfaces;

namespace PelroVan.WPF.Messages.Async;

public class RequestPasswordMessageAsync : AsyncRequestMessage<RequestPasswordMessageResults>, IMessage
{
    public RequestPasswordMessageAsync(string title, string message)
    {
        Title = title;
        Message = message;
    }

    public string Title { get; }
    public string Message { get; }
}
