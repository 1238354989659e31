/*
 * Immutable message telling recipients whether the menu is now open or closed.
 */
using SiMon_Common.Interfaces;

namespace PelroVan.WPF.Login.Messages;
public class MenuOpenChangedMessage : IMessage
{
    public bool IsOpen { get; }

    public MenuOpenChangedMessage(bool isOpen)
    {
        this.IsOpen = isOpen;
    }
}
