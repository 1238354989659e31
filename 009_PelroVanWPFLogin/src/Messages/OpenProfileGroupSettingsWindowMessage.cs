using Microsoft.Toolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using PelroVan.WPF.Interfaces;

namespace PelroVan.WPF.Login.Messages
{
    /// <summary>
    /// The bool reply tells the sender whether the profile-group settings window completed.
    /// </summary>
    public class OpenProfileGroupSettingsWindowMessage : RequestMessage<bool>, IMessage
    {
        public clsUserProfileBag Bag { get; }

        public OpenProfileGroupSettingsWindowMessage(clsUserProfileBag bag)
        {
            Bag = bag;
        }
    }
}
