/*
 * Edits the name of one stored profile group and saves it through the local storage service. The
 * constructor copies the group's current name into BagName, which the view edits.
 * SaveChangesCommand checks that name and compares it case-insensitively with every stored group.
 * It then either saves the renamed group, shows a toast, or sends a close request. Toasts work by
 * setting ToastMessage and IsToastVisible, which the bound view reads.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows.Input;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using SiMon_Common.Messages.Async;
using SiMon_Classes;
using SiMon_Languages;

namespace PelroVan.WPF.Login.ViewModels
{
    public class ChangeProfileGroupSettingsViewModel : ObservableRecipient
    {
        private readonly ILocalStorageService _LocalStorageService;
        private readonly clsUserProfileBag _Bag;

        /// <summary>
        /// Working copy of the name bound to the view, so typing does not change the group until
        /// SaveChanges passes its checks.
        /// </summary>
        private string _BagName;

        private bool _IsToastVisible;
        private string _ToastMessage = "";

        private readonly string _GroupnameMustBeValid = SiMon_Languages.Resources.changeprofilegroupsettings_groupname_mustbevalid;
        private readonly string _GroupnameAlreadyExists = SiMon_Languages.Resources.changeprofilegroupsettings_groupname_nameexists;

        public ChangeProfileGroupSettingsViewModel(
            ILocalStorageService storageService,
            clsUserProfileBag bag,
            IMessenger messengerService)
            : base(messengerService)
        {
            _LocalStorageService = storageService;
            _Bag = bag;

            _BagName = bag.BagName;
        }

        public IAsyncRelayCommand SaveChangesCommand => new AsyncRelayCommand(SaveChanges, () => true);
        public ICommand ShowToastCommand => new RelayCommand<string>(ShowToast, _ => true);

        private async Task SaveChanges()
        {
            var bag = _Bag;


            if (string.IsNullOrWhiteSpace(BagName))
            {
                ShowToast(_GroupnameMustBeValid);
                return;
            }

            List<clsUserProfileBag> existingGroups = await _LocalStorageService.GetUserProfileBags();
            // Case-insensitive match, so renaming to "Work" when "work" is stored finds that
            // stored group.
            clsUserProfileBag foundGroup = existingGroups.Find(x => string.Equals(x.BagName, BagName, StringComparison.OrdinalIgnoreCase));
            // No stored group has the name, so the new name is written onto the edited group and
            // saved, and the flow then falls through to closing.
            if(foundGroup is null)
            {
                bag.BagName = BagName;
                await _LocalStorageService.UpdateOrInsertUserProfileBag(bag);
            }

            // If same foundGroup BagName, but are not the same group, show profile group name already exists.
            if(foundGroup is not null && !foundGroup.Equals(bag))
            {
                ShowToast(_GroupnameAlreadyExists);
                return;
            }

            // Reached when the name was saved, or when the matching group equals the edited one;
            // in that second case nothing is written.
            SendClose();
        }

        public string BagName
        {
            get => _BagName;
            set => SetProperty(ref _BagName, value);
        }

        public bool IsToastVisible
        {
            get => _IsToastVisible;
            set => SetProperty(ref _IsToastVisible, value);
        }

        public string ToastMessage
        {
            get => _ToastMessage;
            set => SetProperty(ref _ToastMessage, value);
        }

        private async Task SendNotification(string title, string message)
        {
            var notification = new NotificationMessageAsync(title, message);
            await Messenger.Send(notification);
        }

        private void ShowToast(string message)
        {
            if (string.IsNullOrWhiteSpace(message)) return;
            // Resetting to false first makes SetProperty raise a change for true even when a toast
            // is already showing, so a repeated message still appears.
            IsToastVisible = false;
            ToastMessage = message;
            IsToastVisible = true;
        }

        private void SendClose()
        {
            Messenger.Send(new CloseRequestMessage(""));
        }
    }
}
