/*
 * Synchronous request carrying a clsUserProfileBag; a recipient must reply with a bool before
 * Response can be read.
 */
using SiMon_Classes;
using PelroVan.WPF.Interfaces;

namespace PelroVan.WPF.Messages;

public class OpenProfileGroupSettingsWindowMessage : CommunityToolkit.Mvvm.Messaging.Messages.RequestMessage<bool>, IMessage
{
    public clsUserProfileBag Bag { get; }

    public OpenProfileGroupSettingsWindowMessage(clsUserProfileBag bag)
    {
        Bag = bag;
    }
}
