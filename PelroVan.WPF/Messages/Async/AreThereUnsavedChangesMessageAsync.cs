/*
 * Asks recipients asynchronously whether unsaved changes exist, and the awaited reply is a bool.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.Interfaces;

namespace PelroVan.WPF.Messages.Async;

public class AreThereUnsavedChangesMessageAsync : AsyncRequestMessage<bool>, IMessage
{
}
