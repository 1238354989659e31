/*
 * Asks recipients to save all unsaved changes, awaiting a boolean reply.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages.Async
{
	public class SaveAllUnsavedChangesMessageAsync : AsyncRequestMessage<bool>, IMessage
	{
		public SaveAllUnsavedChangesMessageAsync() : base()
		{
		}
	}
}
