namespace SiMon_Common.Messages
{
    using CommunityToolkit.Mvvm.Messaging.Messages;

    /// <summary>
    /// Request Message to get the current valid Restisit - Macrocode.
    /// This message is used from the bootstrappe to get Macrocode depending on the current Restisit Instance
    /// </summary>
    public class RequestCurrentMacroCodeMessage : RequestMessage<string>
    {
    }
}
