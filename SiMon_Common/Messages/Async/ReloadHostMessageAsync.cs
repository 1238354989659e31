/*
 * Carries an identifier and an optional close reason, empty by default. Unlike the other messages,
 * it does not derive from AsyncRequestMessage.
 */
using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages.Async
{
	public class ReloadHostMessageAsync : IMessage
	{
		public string Identifier { get; }
		public string CloseReason { get; }

		public ReloadHostMessageAsync(string identifier, string reason = "") : base()
		{
			Identifier = identifier;
			CloseReason = reason;
		}
	}
}
