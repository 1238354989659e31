/*
 * Plain message that delivers any result as an untyped object.
 */
using PelroVan.WPF.Interfaces;

namespace PelroVan.WPF.Messages;

public class ResultReadyMessage : IMessage
{
    public ResultReadyMessage(object result)
    {
        Result = result;
    }

    public object Result { get; }
}
