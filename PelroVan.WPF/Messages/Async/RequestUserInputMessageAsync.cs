/*
 * Asks a recipient for free text, giving a title, a message and a suggested value; the awaited
 * reply is a RequestUserInputMessageResults with the text or a cancellation.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.Interfaces;

namespace PelroVan.WPF.Messages.Async;

public class RequestUserInputMessageAsync : AsyncRequestMessage<RequestUserInputMessageResults>, IMessage
{
    public RequestUserInputMessageAsync(string title, string message, string suggestion)
    {
        Title = title;
        Message = message;
        Suggestion = suggestion;
    }

    public string Title { get; }
    public string Message { get; }
    public string Suggestion { get; }
}
