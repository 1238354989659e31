/*
 * Asks recipients to save all unsaved changes, and the awaited reply is a bool.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.Interfaces;

namespace PelroVan.WPF.Messages.Async;

public class SaveAllUnsavedChangesMessageAsync : AsyncRequestMessage<bool>, IMessage
{
}
