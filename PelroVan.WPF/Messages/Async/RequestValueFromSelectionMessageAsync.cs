/*
 * Asks a recipient to pick one or, when MultipleChoicesAllowed is set, several strings from
 * SelectableItems; the awaited reply is a RequestValueFromSelectionMessageResults.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.Interfaces;
using System.Collections.Generic;

namespace PelroVan.WPF.Messages.Async;

public class RequestValueFromSelectionMessageAsync : AsyncRequestMessage<RequestValueFromSelectionMessageResults>, IMessage
{
    public RequestValueFromSelectionMessageAsync(string title, string message, List<string> selectableItems, List<string>? preselectedItems = null, bool multipleChoicesAllowed = false)
    {
        Title = title;
        Message = message;
        SelectableItems = selectableItems;
        // Null when the caller gives no preselection, which is the default.
        PreselectedItems = preselectedItems;
        MultipleChoicesAllowed = multipleChoicesAllowed;
    }

    public string Title { get; }
    public string Message { get; }
    public bool MultipleChoicesAllowed { get; }
    public List<string> SelectableItems { get; }
    public List<string>? PreselectedItems { get; }
}
