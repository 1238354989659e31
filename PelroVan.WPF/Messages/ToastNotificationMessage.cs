/*
 * Plain message carrying one text for a toast notification.
 */
using PelroVan.WPF.Interfaces;

namespace PelroVan.WPF.Messages;

public class ToastNotificationMessage : IMessage
{
    public string Message { get; }

    public ToastNotificationMessage(string message)
    {
        Message = message;
    }
}
