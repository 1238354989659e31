/*
 * Plain message, not a request, carrying an identifier and a close reason that defaults to an
 * empty string.
 */
using SiMon_Common.Interfaces;

namespace PelroVan.WPF.Messages.Async;

public class ReloadHostMessage : IMessage
{
    public string Identifier { get; }
    public string CloseReason { get; }

    public ReloadHostMessage(string identifier, string reason = "")
    {
        Identifier = identifier;
        CloseReason = reason;
    }

}
