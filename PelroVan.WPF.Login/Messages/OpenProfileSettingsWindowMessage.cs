/*
 * Wraps a single user profile, fixed at construction, in a request message whose recipient answers
 * synchronously with a bool.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using SiMon_Common.Interfaces;

namespace PelroVan.WPF.Login.Messages
{
    public class OpenProfileSettingsWindowMessage : RequestMessage<bool>, IMessage
    {
        public clsUserProfile Profile { get; }

        public OpenProfileSettingsWindowMessage(clsUserProfile profile)
        {
            Profile = profile;
        }
    }
}
