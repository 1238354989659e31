/*
 * Wraps an OpenChangeDataKonfigValueWindowMessageResult, cancelled or not, in a plain IMessage
 * instead of a request message's reply.
 */
namespace SiMon_Common.Messages
{
    using SiMon_Common.Interfaces;

    public class OpenChangeDataKonfigValueWindowResultReadyMessage : IMessage
    {
        public OpenChangeDataKonfigValueWindowResultReadyMessage(OpenChangeDataKonfigValueWindowMessageResult result)
        {
            this.Result = result;
        }

        public OpenChangeDataKonfigValueWindowMessageResult Result { get; }
    }
}
