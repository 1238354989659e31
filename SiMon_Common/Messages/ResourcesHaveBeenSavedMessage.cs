namespace SiMon_Common.Messages
{
    using SiMon_Common.Interfaces;

    /// <summary>
    /// Message to broadcast, when a resource has been save to disk.
    /// </summary>
    public class ResourcesHaveBeenSavedMessage : IMessage
    {
    }
}
