/*
 * Request carrying a clsUserProfileBag that a handler answers with a bool via Reply; the sender
 * reads it from Response.
 */
namespace SiMon_Common.Messages
{
    using CommunityToolkit.Mvvm.Messaging.Messages;

    using SiMon_Classes;
    using SiMon_Common.Interfaces;

    public class OpenProfileGroupSettingsWindowMessage : RequestMessage<bool>, IMessage
    {
        public OpenProfileGroupSettingsWindowMessage(clsUserProfileBag bag)
        {
            this.Bag = bag;
        }

        public clsUserProfileBag Bag { get; }
    }
}
