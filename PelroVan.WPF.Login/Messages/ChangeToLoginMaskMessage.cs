/*
 * Carries a host identifier and a port, 80 unless given, as a message through the shared messaging
 * interface.
 */
using SiMon_Common.Interfaces;

namespace PelroVan.WPF.Login.Messages
{
    public class ChangeToLoginMaskMessage : IMessage
    {
        public string HostIdentifier { get; }
        public int Port { get; }

        public ChangeToLoginMaskMessage(string hostidentifier, int port = 80)
        {
            HostIdentifier = hostidentifier;
            Port = port;
        }
    }
}
