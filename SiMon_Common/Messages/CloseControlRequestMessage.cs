/*
 * Asks for the control named by Identifier to close, with an optional reason that defaults to an
 * empty string.
 */
namespace SiMon_Common.Messages
{
    using SiMon_Common.Interfaces;

    public class CloseControlRequestMessage : IMessage
    {
        public string Identifier { get; }

        public string CloseReason { get; }

        public CloseControlRequestMessage(string identifier, string reason = "")
        {
            this.Identifier = identifier;
            this.CloseReason = reason;
        }
    }
}
