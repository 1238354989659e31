/*
 * Plain message, not a request, that delivers an OpenChangeDataKonfigValueWindowMessageResult to
 * its listeners, apart from any Reply.
 */
using PelroVan.WPF.Interfaces;

namespace PelroVan.WPF.Messages;

public class OpenChangeDataKonfigValueWindowResultReadyMessage : IMessage
{
    public OpenChangeDataKonfigValueWindowMessageResult Result { get; }

    public OpenChangeDataKonfigValueWindowResultReadyMessage(OpenChangeDataKonfigValueWindowMessageResult result)
    {
        Result = result;
    }

}
