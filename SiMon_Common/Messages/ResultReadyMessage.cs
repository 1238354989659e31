/*
 * Announces a result as an untyped object, leaving any cast to the receiver.
 */
namespace SiMon_Common.Messages
{
    using SiMon_Common.Interfaces;

    public class ResultReadyMessage : IMessage
    {
        public ResultReadyMessage(object result)
        {
            this.Result = result;
        }

        public object Result { get; }
    }
}
