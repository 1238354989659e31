/*
 * Synchronous request carrying a clsUserProfile; a recipient must reply with a bool before
 * Response can be read.
 */
using PelroVan.WPF.Interfaces;
using SiMon_Classes;

namespace PelroVan.WPF.Messages;

public class OpenProfileSettingsWindowMessage : CommunityToolkit.Mvvm.Messaging.Messages.RequestMessage<bool>, IMessage
{
    public clsUserProfile Profile { get; }

    public OpenProfileSettingsWindowMessage(clsUserProfile profile)
    {
        Profile = profile;
    }
}
