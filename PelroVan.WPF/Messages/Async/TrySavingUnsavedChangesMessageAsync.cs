/*
 * Asks a recipient to try saving unsaved changes and awaits a bool reply.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.Interfaces;

namespace PelroVan.WPF.Messages.Async;

public class TrySavingUnsavedChangesMessageAsync : AsyncRequestMessage<bool>, IMessage
{
}
