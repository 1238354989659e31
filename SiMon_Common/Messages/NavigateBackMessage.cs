/*
 * Record requesting back navigation, with an optional payload that defaults to null.
 */
namespace SiMon_Common.Messages
{
    public record NavigateBackMessage
    {
        public NavigateBackMessage(object Payload = null)
        {
            this.Payload = Payload;
        }

        public object Payload { get; init; }
    }
}
