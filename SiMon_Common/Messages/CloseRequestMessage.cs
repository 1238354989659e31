/*
 * Close request carrying a reason that defaults to empty and remains settable after construction.
 */
namespace SiMon_Common.Messages
{
    using SiMon_Common.Interfaces;

    public class CloseRequestMessage : IMessage
    {
        public CloseRequestMessage(string reason = "")
        {
            this.CloseReason = reason;
        }

        public string CloseReason { set; get; }
    }
}
