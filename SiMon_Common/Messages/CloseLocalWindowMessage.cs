/*
 * Close request for a local window that can carry any object payload.
 */
namespace SiMon_Common.Messages
{
    using SiMon_Common.Interfaces;

    public class CloseLocalWindowMessage : IMessage
    {
        public CloseLocalWindowMessage()
        {
            this.HasPayload = false;
        }

        /// <summary>
        /// Passing null here gives HasPayload false, the same as the parameterless constructor.
        /// </summary>
        public CloseLocalWindowMessage(object payload)
        {
            this.HasPayload = payload != null;
            this.Payload = payload;
        }

        public bool HasPayload { get; }

        public object Payload { get; }
    }
}
