/*
 * Carries a host identifier in a request whose recipient must asynchronously reply with a bool
 * that the sender awaits.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace PelroVan.WPF.Login.Messages.Async
{
    public class ChangeToLoginMaskMessageAsync : AsyncRequestMessage<bool>, IMessage
    {
        public string HostIdentifier { get; }

        public ChangeToLoginMaskMessageAsync(string hostidentifier)
        {
            HostIdentifier = hostidentifier;
        }
    }
}
