/*
 * Offers a list of trigger names to a recipient, which replies asynchronously with one string; the
 * constructor replaces the empty default list.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.Interfaces;
using System.Collections.Generic;

namespace PelroVan.WPF.Messages.Async;

public class RequestTriggerMessageAsync : AsyncRequestMessage<string>, IMessage
{
    public List<string> AvailableTrigger { get; } = [];

    public RequestTriggerMessageAsync(List<string> availableTrigger)
    {
        AvailableTrigger = availableTrigger;
    }
}
