/*
 * Offers a list of trigger names and awaits the chosen one as a string reply.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;
using System.Collections.Generic;

namespace SiMon_Common.Messages.Async
{
	public class RequestTriggerMessageAsync : AsyncRequestMessage<string>, IMessage
	{
		public List<string> AvailableTrigger { get; }

		public RequestTriggerMessageAsync(List<string> availableTrigger) : base()
		{
			AvailableTrigger = availableTrigger;
		}
	}
}
