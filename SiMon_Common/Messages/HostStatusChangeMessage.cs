/*
 * Record describing a host instance status transition; the constructor takes the previous
 * HostInstanceStatus first and the new one second.
 */
namespace SiMon_Common.Messages
{
    using SiMon_Classes;

    public record HostStatusChangeMessage
    {
        public HostStatusChangeMessage(HostInstanceStatus OldStatus, HostInstanceStatus NewStatus)
        {
            this.OldStatus = OldStatus;
            this.NewStatus = NewStatus;
        }

        public HostInstanceStatus OldStatus { get; init; }
        public HostInstanceStatus NewStatus { get; init; }
    }
}
