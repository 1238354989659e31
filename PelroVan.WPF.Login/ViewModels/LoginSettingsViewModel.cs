/*
 * Backs a login settings screen: it loads stored preferences into observable properties, then
 * saves each later change to local storage and announces it with a toast. The constructor fills
 * the localisation and theme lists with default selections, and LoadSettings raises a loading flag
 * so the property-changed handler ignores the values it assigns. A negative number is replaced by
 * its CommonDefaults value through a reset method, whose assignment fires the handler again and
 * stores that default. Commands reset numeric values, or after a Yes answer remove stored
 * passwords or all profile data. Toasts, busy states and one confirmation request go through the
 * messenger taken from the dialog service.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using MahApps.Metro.IconPacks;
using SiMon_Classes;
using SiMon_Common;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using PelroVan.WPF.Login.Interfaces;
using SiMon_Languages;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows.Data;
using System.Windows.Input;

namespace PelroVan.WPF.Login.ViewModels
{
    public partial class LoginSettingsViewModel : ObservableObject, ILoginViewModel
    {
        internal ILocalStorageService _LocalStorageService;
        internal ILocalisationService _LocalisationService;
        internal ICredentialService _CredentialService;
        internal ISimonDialogService _DialogService;
        /// <summary>
        /// Taken from the dialog service in the constructor and used for toasts, busy messages and
        /// the profile-removal confirmation request.
        /// </summary>
        internal IMessenger _DialogMessenger;
        internal SiMon_Classes.ILogger? _Logger;

        /// <summary>
        /// Filled once in the constructor; Localisations is a default collection view over this
        /// same instance.
        /// </summary>
        internal readonly ObservableCollection<LocalisationHelper> _AvailableLocalisations;
        internal readonly ObservableCollection<ThemeHelper> _AvailableThemes;

        /// <summary>
        /// These format strings get the rejected value as their argument in the handler; being
        /// static readonly, each resource is read once when the type is initialised, not on every
        /// use.
        /// </summary>
        private static readonly string _TimeoutLoginInvalid = SiMon_Languages.Resources.loginsettings_timeout_loginattempt_invalid_reset;
        private static readonly string _TimeoutFetchingInitDataInvalid = SiMon_Languages.Resources.loginsettings_timeout_fetchinginitdata_invalid_reset;
        private static readonly string _ShowLastXConnectionsInvalid = SiMon_Languages.Resources.loginsettings_otherprefs_showlastxlogins_invalid_reset;
        private static readonly string _LocalisationInvalid = SiMon_Languages.Resources.loginsettings_locale_invalid;
        private static readonly string _ThemeInvalid = SiMon_Languages.Resources.loginsettings_theme_invalid;

        /// <summary>
        /// Title and body texts for the two removal confirmations.
        /// </summary>
        private static readonly string _AreYouSure = SiMon_Languages.Resources.loginsettings_areyousure;
        private static readonly string _RemoveStoredPWConfirmation = SiMon_Languages.Resources.loginsettings_storedprofiles_removepasswords_confirmation;
        private static readonly string _RemoveAllConfirmation = SiMon_Languages.Resources.loginsettings_storedprofiles_removeall_confirmation;
        private static readonly string _RemovingProfiles = SiMon_Languages.Resources.loginsettings_storedprofiles_removingprofiles;

        /// <summary>
        /// True only while LoadSettings runs, so the property-changed handler does not write loaded
        /// values back to storage or toast them.
        /// </summary>
        private bool _IsCurrentlyLoading = false;


        /// <summary>
        /// Each generated property raises PropertyChanged, which
        /// LoginSettingsViewModel_PropertyChanged dispatches on by property name.
        /// </summary>
        [ObservableProperty]
        private int _TimeoutLoginAttempt;

        [ObservableProperty]
        private int _TimeoutFetchingInitData;

        [ObservableProperty]
        private bool _IsLocalisationSelectionAvailable;

        [ObservableProperty]
        private bool _ForceRouterConnections;

        [ObservableProperty]
        private bool _ShowDialogAnimations;

        [ObservableProperty]
        private ICollectionView? _Localisations;

        [ObservableProperty]
        private ICollectionView? _Themes;

        [ObservableProperty]
        private LocalisationHelper? _SelectedLocalisation;

        [ObservableProperty]
        private ThemeHelper? _SelectedTheme;

        /// <summary>
        /// How many recent logins to show; negative values are reset to
        /// CommonDefaults.ShowLastXLogins by the handler.
        /// </summary>
        [ObservableProperty]
        private int _ShowLastXLogins;

        /// <summary>
        /// The lists must exist before the default selections are taken from them, and the handler
        /// is subscribed last, so setting those defaults here neither stores nor toasts anything.
        /// </summary>
        public LoginSettingsViewModel(ILocalStorageService localStorageService, ICredentialService credentialService, ILocalisationService localisationService, ISimonDialogService dialogService, SiMon_Classes.ILogger? logger)
        {
            _LocalStorageService = localStorageService;
            _LocalisationService = localisationService;
            _CredentialService = credentialService;
            _DialogService = dialogService;
            _DialogMessenger = dialogService.GetMessenger();
            _Logger = logger;

            _AvailableLocalisations = CreateLocalisations();

            Localisations = CollectionViewSource.GetDefaultView(_AvailableLocalisations);

            // Null if no entry has IsDefault set, leaving the selection empty until LoadSettings
            // matches a stored value.
            SelectedLocalisation = _AvailableLocalisations.FirstOrDefault(x => x.IsDefault);

            _AvailableThemes = CreateThemes();

            Themes = CollectionViewSource.GetDefaultView(_AvailableThemes);

            SelectedTheme = _AvailableThemes.FirstOrDefault(x => x.IsDefault);

            this.PropertyChanged += LoginSettingsViewModel_PropertyChanged;
        }

        private ObservableCollection<LocalisationHelper> CreateLocalisations()
        {
            // The collection takes the dictionary's values in its enumeration order; the keys are
            // not used.
            var availableLocalisationsDict = _LocalisationService.AvailableLocalisations;
            var availableLocalisations = availableLocalisationsDict.Values;
            return new ObservableCollection<LocalisationHelper>(availableLocalisations);
        }

        private ObservableCollection<ThemeHelper> CreateThemes()
        {
            // Fixed list of two entries, light and dark; LoadSettings selects from it by comparing
            // the Theme value.
            return new ObservableCollection<ThemeHelper>()
            {
                new(SiMon_Classes.CurrentAppTheme.LightTheme, "Light", false),
                new(SiMon_Classes.CurrentAppTheme.DarkTheme, "Dark", true)
            };
        }

        /// <summary>
        /// Runs for every property change on this object; each case reads the current value,
        /// rejects invalid input, awaits the store, then sends a toast built from a localised
        /// format string.
        /// </summary>
        private async void LoginSettingsViewModel_PropertyChanged(object? sender, PropertyChangedEventArgs e)
        {
            if (_IsCurrentlyLoading)
                return;

            string? propertyName = e?.PropertyName;
            if (string.IsNullOrWhiteSpace(propertyName))
                return;

            string formatMessage = "";
            string realMessage = "";

            switch (propertyName)
            {
                case nameof(TimeoutLoginAttempt):

                    var loginValue = TimeoutLoginAttempt;
                    // Zero is accepted; only negatives are rejected. For example -5 calls
                    // ResetLoginTimeout, whose assignment re-enters this handler with the default,
                    // which is then stored and toasted.
                    if (loginValue < 0)
                    {
                        Debug.WriteLine(string.Format(_TimeoutLoginInvalid, loginValue));
                        ResetLoginTimeout();
                        return;
                    }
                    // Same key that LoadSettings reads, so the stored value is picked up on the
                    // next load.
                    await StoreTimeoutValue("TimeoutLoginAttempt", loginValue);
                    formatMessage = SiMon_Languages.Resources.loginsettings_timeout_loginattempt_now;
                    realMessage = string.Format(formatMessage, loginValue);
                    SendToastMessage(realMessage, debug: true);
                    break;

                case nameof(TimeoutFetchingInitData):

                    var initValue = TimeoutFetchingInitData;
                    if (initValue < 0)
                    {
                        Debug.WriteLine(string.Format(_TimeoutFetchingInitDataInvalid, initValue));
                        ResetInitDataTimeout();
                        return;
                    }
                    await StoreTimeoutValue("TimeoutFetchingInitData", initValue);
                    formatMessage = SiMon_Languages.Resources.loginsettings_timeout_fetchingdata_description;
                    realMessage = string.Format(formatMessage, initValue);

                    SendToastMessage(realMessage, debug: true);
                    break;

                // Follows the same reset-on-negative path as the timeouts, but stores through the
                // int setting rather than the timeout setting.
                case nameof(ShowLastXLogins):

                    var showLastXLogins = ShowLastXLogins;
                    if (showLastXLogins < 0)
                    {
                        Debug.WriteLine(string.Format(_ShowLastXConnectionsInvalid, showLastXLogins));
                        ResetShowLastXLogins();
                        return;
                    }
                    await StoreIntValue("ShowLastXLogins", showLastXLogins);
                    formatMessage = SiMon_Languages.Resources.loginsettings_otherprefs_showlastxlogins_now;
                    realMessage = string.Format(formatMessage, showLastXLogins);

                    SendToastMessage(realMessage, debug: true);
                    break;

                case nameof(SelectedLocalisation):

                    var localSelection = SelectedLocalisation;
                    // A cleared selection is only logged, and the previously stored localisation
                    // stays in storage.
                    if (localSelection == null)
                    {
                        Debug.WriteLine(_LocalisationInvalid);
                        return;
                    }

                    var localisationType = localSelection.LocalisationType;

                    // Stored as the enum description string; LoadSettings turns it back into an
                    // item with MatchLocalisationString.
                    var localValue = localisationType.GetEnumDescription();
                    await StoreStringValue("Localisation", localValue);

                    formatMessage = SiMon_Languages.Resources.loginsettings_locale_now;
                    realMessage = string.Format(formatMessage, localValue);

                    SendToastMessage(realMessage, debug: true);
                    // The restart notice follows the confirmation toast after 3.5 seconds; the
                    // handler is still running during that wait.
                    await Task.Delay(3500);
                    string needToRestartMessage = SiMon_Languages.Resources.change_language_switch_message_restart;
                    SendToastMessage(needToRestartMessage, debug: true);
                    break;

                case nameof(SelectedTheme):

                    var localThemeSelection = SelectedTheme;
                    if (localThemeSelection == null)
                    {
                        Debug.WriteLine(_ThemeInvalid);
                        return;
                    }

                    var theme = localThemeSelection.Theme;

                    // Themes go through their own storage method rather than the generic string
                    // setting.
                    await _LocalStorageService.StoreThemeSetting(theme);
                    formatMessage = SiMon_Languages.Resources.loginsettings_theme_now;
                    realMessage = string.Format(formatMessage, theme.ToString());
                    SendToastMessage(realMessage, debug: true);
                    break;

                case nameof(ForceRouterConnections):

                    var forceRouter = ForceRouterConnections;
                    // Same key that LoadSettings reads for this flag.
                    await _LocalStorageService.StoreBoolSetting("ForceRouterConnection", forceRouter);
                    formatMessage = SiMon_Languages.Resources.loginsettings_forcerouterconnection_now;
                    realMessage = string.Format(formatMessage, forceRouter);
                    SendToastMessage(realMessage, debug: true);
                    break;

                case nameof(ShowDialogAnimations):

                    var showDialogAnimations = ShowDialogAnimations;
                    await _LocalStorageService.StoreBoolSetting("ShowDialogAnimations", showDialogAnimations);
                    formatMessage = SiMon_Languages.Resources.loginsettings_animateddialogs_now;
                    realMessage = string.Format(formatMessage, showDialogAnimations);
                    SendToastMessage(realMessage, debug: true);
                    break;

                default: break;
            }
        }

        /// <summary>
        /// Each read of the property builds a new command, and the can-execute check always returns
        /// true.
        /// </summary>
        public ICommand ResetLoginTimeoutCommand
        {
            get { return new RelayCommand(ResetLoginTimeout, () => true); }
        }

        public ICommand ResetInitDataTimeoutCommand
        {
            get { return new RelayCommand(ResetInitDataTimeout, () => true); }
        }

        public ICommand ResetShowLastXLoginsCommand
        {
            get { return new RelayCommand(ResetShowLastXLogins, () => true); }
        }

        /// <summary>
        /// Asks for confirmation in a Yes/No/Cancel dialog before removing anything.
        /// </summary>
        public IAsyncRelayCommand RemoveStoredLoginPasswordsCommand
        {
            get { return new AsyncRelayCommand(RemoveStoredLoginPasswords, () => true); }
        }

        public IAsyncRelayCommand RemoveStoredProfilesCommand
        {
            get { return new AsyncRelayCommand(RemoveStoredProfiles, () => true); }
        }

        public IAsyncRelayCommand LoadSettingsCommand
        {
            get { return new AsyncRelayCommand(LoadSettings, () => true); }
        }

        /// <summary>
        /// Numeric and bool settings are always assigned from storage; the localisation and theme
        /// selections are changed only as the stored values allow.
        /// </summary>
        private async Task LoadSettings()
        {
            try
            {
                _IsCurrentlyLoading = true;

                // These defaults come from CommonDefaults, which the reset methods use as well, so
                // both stay in step.
                TimeoutLoginAttempt = await _LocalStorageService.GetStoredTimeoutSetting("TimeoutLoginAttempt", timeoutInSeconds: CommonDefaults.TimeoutLoginAttempt);
                TimeoutFetchingInitData = await _LocalStorageService.GetStoredTimeoutSetting("TimeoutFetchingInitData", timeoutInSeconds: CommonDefaults.TimeoutFetchingInitData);
                ShowLastXLogins = await _LocalStorageService.GetStoredIntSetting("ShowLastXLogins", defaultValue: CommonDefaults.ShowLastXLogins);
                // A bool that was never stored reads as false.
                ForceRouterConnections = await _LocalStorageService.GetStoredBoolSetting("ForceRouterConnection", false);
                ShowDialogAnimations = await _LocalStorageService.GetStoredBoolSetting("ShowDialogAnimations", false);

                // When nothing is stored the en_GB description is used; a string that
                // MatchLocalisationString cannot match leaves the current selection unchanged.
                var storedLocalisation = await _LocalStorageService.GetStoredStringSetting("Localisation", SiMon_Classes.LocalisationType.en_GB.GetEnumDescription());
                if(!string.IsNullOrWhiteSpace(storedLocalisation) )
                {
                    var localItem = _LocalisationService.MatchLocalisationString(storedLocalisation);
                    if (localItem != null) 
                    { 
                        SelectedLocalisation = localItem;
                    }
                }

                var storedTheme = await _LocalStorageService.GetStoredThemeSetting(SiMon_Classes.CurrentAppTheme.DarkTheme);
                // If the stored theme is not among the two available entries, SelectedTheme
                // becomes null.
                SelectedTheme = _AvailableThemes.FirstOrDefault(x => x.Theme == storedTheme);
            }
            finally
            {
                // Cleared in finally so that if a load throws, later edits are still saved instead
                // of being ignored forever.
                _IsCurrentlyLoading = false;
            }
        }

        /// <summary>
        /// When not loading, this assignment fires the handler, which stores the default and toasts
        /// it. The generated setter only raises a change when the value differs, so resetting a
        /// value that is already the default stores nothing.
        /// </summary>
        private void ResetLoginTimeout()
        {
            TimeoutLoginAttempt = CommonDefaults.TimeoutLoginAttempt;
        }

        private void ResetInitDataTimeout()
        {
            TimeoutFetchingInitData = CommonDefaults.TimeoutFetchingInitData;
        }

        private void ResetShowLastXLogins()
        {
            ShowLastXLogins = CommonDefaults.ShowLastXLogins;
        }

        /// <summary>
        /// Only a Yes answer removes credentials; the removal runs on a thread pool thread, and any
        /// exception, including from the dialog, is logged rather than thrown.
        /// </summary>
        private async Task RemoveStoredLoginPasswords()
        {
            try
            {
                var result = await _DialogService.SendYesNoCancelRequest(_AreYouSure, _RemoveStoredPWConfirmation, "remove_stored_passwords",
                    iconKind: SiMon_Common.Enums.DialogIconKind.Question);

                if (result.Result == SiMon_Common.Messages.Async.YesNoCancelDialogResult.Yes)
                {
                    await Task.Run(() => _CredentialService.RemoveStoredCredentials());
                }
            }
            catch (Exception ex)
            {
                _Logger?.LogError(ex);
            }
        }

        /// <summary>
        /// Unlike the password removal, this sends the confirmation as a request message through
        /// the messenger and focuses the No button.
        /// </summary>
        private async Task RemoveStoredProfiles()
        {
            var requestMessage = new SiMon_Common.Messages.Async.YesNoCancelRequestMessageAsync(_AreYouSure, _RemoveAllConfirmation, "remove_stored_config", SiMon_Common.Messages.Async.YesNoCancelDialogButtonFocus.No, false, SiMon_Common.Enums.DialogIconKind.Question);
            try
            {
                await _DialogMessenger.Send(requestMessage);

                bool receivedAndConfirmed = false;

                // A response is awaited only if a recipient replied; with none,
                // receivedAndConfirmed stays false and nothing is removed.
                if (requestMessage.HasReceivedResponse)
                {
                    var response = await requestMessage.Response;

                    if (response?.Result == SiMon_Common.Messages.Async.YesNoCancelDialogResult.Yes)
                    {
                        receivedAndConfirmed = true;
                    }
                }

                if (receivedAndConfirmed)
                {
                    try
                    {
                        // Marks the whole application busy; the finally block clears it even if
                        // either removal throws.
                        SendBusyMessage(true, message: _RemovingProfiles, globalBusy: true);

                        // Stored credentials are removed first, then all profile data from local
                        // storage.
                        await Task.Run(() => _CredentialService.RemoveStoredCredentials());
                        await _LocalStorageService.RemoveAllStoredProfileData();
                    }
                    finally
                    {
                        SendBusyMessage(false, globalBusy: true);
                    }
                }
            }
            catch (Exception ex)
            {
                _Logger?.LogError(ex);
            }
        }

        /// <summary>
        /// Thin wrappers over the storage service, used by the handler for the timeout, string and
        /// int settings.
        /// </summary>
        private async Task StoreTimeoutValue(string timeoutKey, int timeoutValue)
        {
            await _LocalStorageService.StoreTimeoutSetting(timeoutKey, timeoutValue);
        }

        private async Task StoreStringValue(string key, string value)
        {
            await _LocalStorageService.StoreStringSetting(key, value);
        }

        private async Task StoreIntValue(string key, int value)
        {
            await _LocalStorageService.StoreIntSetting(key, value);
        }

        /// <summary>
        /// Sent with an empty localID; globalBusy is passed through unchanged.
        /// </summary>
        private void SendBusyMessage(bool busy, string message = "", bool globalBusy = false)
        {
            var busyMessage = new SiMon_Common.Messages.BusyMessage(busy, message, localID: "", globalBusy: globalBusy);
            _DialogMessenger.Send(busyMessage);
        }

        /// <summary>
        /// Every call shows the toast through the messenger; debug only adds a copy to the debug
        /// output.
        /// </summary>
        private void SendToastMessage(string message, bool debug = false)
        {
            var toastMessage = new SiMon_Common.Messages.ToastMessage(true, message);
            _DialogMessenger.Send(toastMessage);

            if (debug)
                Debug.WriteLine(message);
        }
    }
}
