/*
 * Plain message carrying a show flag and a text that defaults to an empty string.
 */
using PelroVan.WPF.Interfaces;

namespace PelroVan.WPF.Messages;

public class ToastMessage : IMessage
{
    public bool Show { get; }
    public string Message { get; }

    public ToastMessage(bool show, string message = "")
    {
        Show = show;
        Message = message;
    }
}
