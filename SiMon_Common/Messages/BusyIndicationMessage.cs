/*
 * Record pairing a busy flag with a status text, both taken unchanged from the constructor.
 */
namespace SiMon_Common.Messages
{
    public record BusyIndicationMessage
    {
        public BusyIndicationMessage(bool IsBusy, string Message)
        {
            this.IsBusy = IsBusy;
            this.Message = Message;
        }

        public bool IsBusy { get; init; }
        public string Message { get; init; }
    }
}
