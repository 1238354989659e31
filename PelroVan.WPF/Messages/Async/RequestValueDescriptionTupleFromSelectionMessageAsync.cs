/*
 * Asks a recipient to pick one or, when allowed, several value and description pairs from a list;
 * the reply comes back asynchronously.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.Interfaces;
using System.Collections.Generic;

namespace PelroVan.WPF.Messages.Async;

public class RequestValueDescriptionTupleFromSelectionMessageAsync : AsyncRequestMessage<RequestValueDescriptionTupleFromSelectionMessageResults>, IMessage
{
    public RequestValueDescriptionTupleFromSelectionMessageAsync(string title, string message, List<(string, string)> selectableItems, bool multipleChoicesAllowed = false)
    {
        Title = title;
        Message = message;
        SelectableItems = selectableItems;
        MultipleChoicesAllowed = multipleChoicesAllowed;
    }

    public string Title { get; }
    public string Message { get; }
    public bool MultipleChoicesAllowed { get; }
    /// <summary>
    /// Tuple element names exist only at compile time, so this is the constructor's unnamed list
    /// itself, with the first item read as Value and the second as Description.
    /// </summary>
    public List<(string Value, string Description)> SelectableItems { get; }
}
