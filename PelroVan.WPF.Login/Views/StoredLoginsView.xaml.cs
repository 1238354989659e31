/*
 * Lists stored logins and opens modal editors for a profile or a profile group when asked over the
 * internal messenger. Loading runs the view model's profile load command, then registers this view
 * for the two open-window messages and activates the view model. Unloading undoes both, and
 * _IsCurrentlyLoaded makes each happen once per load. Each message handler shows a dialog, waits
 * for it to close and replies true. Expander events pass a group's expanded or collapsed state to
 * the view model's group action command.
 */
using System.Windows.Controls;
using System.Windows.Input;
using CommunityToolkit.Mvvm.Messaging;
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using SiMon_Classes;
using PelroVan.WPF.Login.ViewModels;
using PelroVan.WPF.Login.Models;
using CommunityToolkit.Mvvm.Input;
using System.Windows;

namespace PelroVan.WPF.Login.Views
{
    public partial class StoredLoginsView : UserControl
    {
        private ICredentialService? _CredentialService;
        private readonly ILocalStorageService _LocalStorageService;
        private readonly IMessenger _InternalMessenger;
        private readonly object _LoadedLock = new object();
        /// <summary>
        /// True between a finished load and the next unload; it is checked so repeated Loaded or
        /// Unloaded events do not load, register or unregister twice.
        /// </summary>
        private bool _IsCurrentlyLoaded;

        public StoredLoginsViewModel? ViewModel => (StoredLoginsViewModel?)DataContext;

        public StoredLoginsView(
            StoredLoginsViewModel vm,
            ILocalStorageService localStorageService,
            IMessenger internalMessenger,
            ICredentialService credentialService)
        {
            InitializeComponent();
            // ViewModel reads this DataContext, so it returns the given view model unless
            // DataContext is replaced later.
            DataContext = vm;
            _InternalMessenger = internalMessenger;
            _LocalStorageService = localStorageService;
            _CredentialService = credentialService;
        }

        public void FocusFilter()
        {
            _ = Keyboard.Focus(Filter_TextBox);
        }
        private async void Control_Loaded(object sender, RoutedEventArgs e)
        {
            if (_IsCurrentlyLoaded) return;
            // Set before the await, so a second Loaded event that arrives during the profile load
            // returns at once.
            _IsCurrentlyLoaded = true;

            if (ViewModel.LoadProfilesCommand.CanExecute(null))
            {
                await ViewModel.LoadProfilesCommand.ExecuteAsync(null);
            }

            // The control may have been unloaded, or loaded again and registered, while awaiting.
            if (!_IsCurrentlyLoaded || _InternalMessenger.IsRegistered<OpenProfileSettingsWindowMessage>(this)) return;

            // Both message types are registered together, so checking only the first one covers
            // both; the messenger throws if this recipient is registered twice for the same type.
            _InternalMessenger.Register<OpenProfileSettingsWindowMessage>(this, HandleOpenProfileSettingsWindowMessage);
            _InternalMessenger.Register<OpenProfileGroupSettingsWindowMessage>(this, HandleOpenProfileGroupSettingsWindowMessage);
            ViewModel.IsActive = true;
        }

        private void Control_Unloaded(object sender, RoutedEventArgs e)
        {
            if (!_IsCurrentlyLoaded) return;
            lock (_LoadedLock)
            {
                // The flag is checked again inside the lock, so only one caller unregisters and
                // deactivates.
                if (!_IsCurrentlyLoaded) return;

                _InternalMessenger.Unregister<OpenProfileSettingsWindowMessage>(this);
                _InternalMessenger.Unregister<OpenProfileGroupSettingsWindowMessage>(this);

                ViewModel.IsActive = false;
                _IsCurrentlyLoaded = false;
            }
        }

        public void HandleOpenProfileSettingsWindowMessage(object r, OpenProfileSettingsWindowMessage m)
        {
            // The reply is sent only after the dialog closes, because ShowDialog blocks until
            // then.
            m.Reply(OpenProfileSettingsWindow(m));
        }
        private bool OpenProfileSettingsWindow(OpenProfileSettingsWindowMessage m)
        {
            var profile = m.Profile;

            var editSettingsWindow = new ChangeProfileSettingsWindow(_LocalStorageService, _CredentialService, profile);
            editSettingsWindow.ShowDialog();
            return true;
        }

        public void HandleOpenProfileGroupSettingsWindowMessage(object r, OpenProfileGroupSettingsWindowMessage m)
        {
            m.Reply(OpenProfileGroupSettingsWindow(m));
        }
        private bool OpenProfileGroupSettingsWindow(OpenProfileGroupSettingsWindowMessage m)
        {
            var profileBag = m.Bag;

            // The group window gets the storage service and the group, but no credential service.
            var editGroupSettingsWindow = new ChangeProfileGroupSettingsWindow(_LocalStorageService, profileBag);
            editGroupSettingsWindow.ShowDialog();
            return true;
        }

        private void Expander_Expanded(object sender, RoutedEventArgs e)
        {
            if (sender is not System.Windows.Controls.Expander expander) return;
            if (expander.DataContext is not clsUserProfileBag bag) return;

            // Passes the group bound to this expander, so the view model can record that the group
            // is open.
            var parameters = new ProfileGroupActionArgs(ProfileGroupActionType.SetExpanded, bag);
            var cmd = ViewModel.HandleProfileGroupActionCommand;
            if (cmd.CanExecute(parameters)) cmd.Execute(parameters);
        }

        private void Expander_Collapsed(object sender, RoutedEventArgs e)
        {
            if (sender is not System.Windows.Controls.Expander expander) return;
            if (expander.DataContext is not clsUserProfileBag bag) return;

            var parameters = new ProfileGroupActionArgs(ProfileGroupActionType.SetCollapsed, bag);
            var cmd = ViewModel.HandleProfileGroupActionCommand;
            if (cmd.CanExecute(parameters)) cmd.Execute(parameters);
        }

    }
}
