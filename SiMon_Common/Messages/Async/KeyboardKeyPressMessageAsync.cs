/*
 * Carries a pressed keyboard key to recipients and awaits a boolean reply.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Enums;
using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages.Async
{
	public class KeyboardKeyPressMessageAsync : AsyncRequestMessage<bool>, IMessage
	{
		public KeyboardKey Key { get; }
		public KeyboardKeyPressMessageAsync(KeyboardKey key) : base()
		{
			Key = key;
		}
	}
}
