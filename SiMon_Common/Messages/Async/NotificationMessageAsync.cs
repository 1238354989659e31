/*
 * Carries a title and message text to a recipient, which replies asynchronously with a boolean.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages.Async
{
	public class NotificationMessageAsync : AsyncRequestMessage<bool>, IMessage
	{
		public NotificationMessageAsync(string title, string message) : base()
		{
			Title = title;
			Message = message;
		}

		public string Message { get; }
		public string Title { get; }
	}
}
