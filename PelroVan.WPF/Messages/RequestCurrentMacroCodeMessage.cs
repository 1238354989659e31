/*
 * Synchronous request with no inputs; the recipient replies with a string.
 */
namespace PelroVan.WPF.Messages;

public class RequestCurrentMacroCodeMessage : CommunityToolkit.Mvvm.Messaging.Messages.RequestMessage<string>
{
}
