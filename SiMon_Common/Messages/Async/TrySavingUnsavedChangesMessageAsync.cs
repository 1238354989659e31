/*
 * Asks recipients to try saving unsaved changes, awaiting a boolean reply.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages.Async
{
	public class TrySavingUnsavedChangesMessageAsync : AsyncRequestMessage<bool>, IMessage
	{
		public TrySavingUnsavedChangesMessageAsync() : base()
		{
		}
	}
}
