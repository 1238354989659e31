/*
 * Wraps a profile bag, fixed at construction, in a request message whose recipient answers
 * synchronously with a bool.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using SiMon_Common.Interfaces;

namespace PelroVan.WPF.Login.Messages
{
    public class OpenProfileGroupSettingsWindowMessage : RequestMessage<bool>, IMessage
    {
        public clsUserProfileBag Bag { get; }

        public OpenProfileGroupSettingsWindowMessage(clsUserProfileBag bag)
        {
            Bag = bag;
        }
    }
}
