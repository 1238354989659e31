/*
 * Asks recipients whether unsaved changes exist, awaiting a boolean reply.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages.Async
{
	public class AreThereUnsavedChangesMessageAsync : AsyncRequestMessage<bool>, IMessage
	{
		public AreThereUnsavedChangesMessageAsync() : base()
		{
		}
	}
}
