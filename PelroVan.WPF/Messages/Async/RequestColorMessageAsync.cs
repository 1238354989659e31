/*
 * Asks a recipient to pick a colour, starting from the preselected one; the awaited reply is a
 * RequestColorMessageResult holding either the chosen colour or a cancellation.
 */
using System.Windows.Media;
using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.Interfaces;

namespace PelroVan.WPF.Messages.Async;

public class RequestColorMessageAsync : AsyncRequestMessage<RequestColorMessageResult>, IMessage
{
    public RequestColorMessageAsync(string title, string message, Color preselectedColor)
    {
        Title = title;
        Message = message;
        PreselectedColor = preselectedColor;
    }

    public string Title { get; }
    public string Message { get; }
    public Color PreselectedColor { get; }
}
