namespace SiMon_Common.Messages
{
    using SiMon_Common.Interfaces;

    /// <summary>
    /// Message for broadcasting the wish to show the host instance window
    /// </summary>
    public record ShowLocalHostWindowMessage : IMessage
    {
    }
}
