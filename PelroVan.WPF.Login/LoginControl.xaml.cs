/*
 * Hosts the login screen as a WPF user control that builds its own dependency-injection container
 * and takes its content view and messenger from it. It then reacts to messages sent through that
 * messenger. Busy and toast messages are queued onto the UI thread and turned into bindable
 * properties. A login attempt is first registered, and a profile whose hash is already pending is
 * refused; the entry is removed when that attempt's result arrives. A successful result is raised
 * through SuccessfulUserLogin, and a failed one is shown as a toast chosen by its reason.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;
using Microsoft.Extensions.Configuration;
using MahApps.Metro.Controls;
using Microsoft.Extensions.DependencyInjection;
using SiMon_Classes;
using SiMon_Common.Extensions;
using SiMon_Common.Interfaces.Facade;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using PelroVan.WPF.Login.Extensions;
using PelroVan.WPF.Login.Messages;
using PelroVan.WPF.Login.Models;
using PelroVan.WPF.Login.Views;
using PelroVan.WPF.Login.ViewModels;
using PelroVan.WPF.Services;
using SiMon_Common.Models;
using SiMon_Languages;
using SiMon_Logging;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using System.Diagnostics;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using PelroVan.WPF.Business;

namespace PelroVan.WPF.Login;

/// <summary>
/// Interaction logic for LoginControl.xaml
/// </summary>
[INotifyPropertyChanged]
[ObservableRecipient]
public partial class LoginControl : UserControl,
    IRecipient<ToastMessage>,
    IRecipient<BusyMessage>,
    IRecipient<UserLoginAttemptMessage>,
    IRecipient<RegisterUserLoginAttemptMessage>,
    IRecipient<NavigateBackMessage>,
    ICleanUp
{
    #region Private Fields

    /// <summary>
    /// These localised texts are read once, when the type is initialised, so a thread culture set
    /// later by ApplyOptions does not change them.
    /// </summary>
    private static readonly string _LoginCancelled = SiMon_Languages.Resources.logincontrol_unsuccessfullogin_cancelled_message;
    private static readonly string _LoginTimeout = SiMon_Languages.Resources.logincontrol_unsuccessfullogin_timeout_message;
    private static readonly string _LoginUnsuccessfulGeneric = SiMon_Languages.Resources.logincontrol_unsuccessfullogin_message;
    private static readonly string _ProfileAddedToDict = SiMon_Languages.Resources.logincontrol_addedprofiledict;
    private static readonly string _ProfileRegisterAttemptFormat = SiMon_Languages.Resources.logincontrol_registerprofile;
    private static readonly string _ProfileRemovedFromDict = SiMon_Languages.Resources.logincontrol_removeprofiledict;
    private static readonly string _FocusLoginFilter = SiMon_Languages.Resources.logincontrol_tryfocus;
    private readonly MetroWindow _HostWindow;
    /// <summary>
    /// Built in the constructor from InitialiseServices, then used to resolve the content view, the
    /// messenger and the services that ApplyOptions needs.
    /// </summary>
    private IServiceProvider _LoginControlProvider;
    /// <summary>
    /// Set only while a cancellable global busy state is shown, invoked by BusyControl_Cancelled,
    /// and cleared whenever the busy state ends.
    /// </summary>
    private Action? _BusyCancelledAction;

    /// <summary>
    /// Each [ObservableProperty] field gets a generated property that raises change notification;
    /// assigning the field itself, as the constructor does with _BusyMessage, raises none.
    /// </summary>
    [ObservableProperty]
    private ContentView _CurrentControl;
    [ObservableProperty]
    private bool _IsCurrentlyBusy;
    [ObservableProperty]
    private string _BusyMessage;
    [ObservableProperty]
    private bool _AllowCancel;

    [ObservableProperty]
    private bool _IsToastVisible;
    [ObservableProperty]
    private string _ToastMessage;

    private readonly string _LoggingSystemName = nameof(LoginControl);

    /// <summary>
    /// Keyed by the profile's advanced hash, this holds the profiles whose login is in progress;
    /// CanProfileLogIn adds entries and Receive(UserLoginAttemptMessage) removes them, both under
    /// _ProfileLoginLock.
    /// </summary>
    private readonly Dictionary<string, clsUserProfile> _ProfilesBeingLoggedIn = new Dictionary<string, clsUserProfile>();
    private readonly object _ProfileLoginLock = new object();
    /// <summary>
    /// Kept from the constructor so that Control_Loaded can apply it; when it is null, nothing is
    /// applied on load.
    /// </summary>
    private LoginOptions? _Options = null;

    #endregion Private Fields

    #region Public Events

    public event EventHandler<UserLoginAttemptMessage?>? SuccessfulUserLogin;
    public event EventHandler? WantsToNavigateBack;

    #endregion Public Events

    #region Public Constructors

    /// <summary>
    /// Order matters here: the provider must exist before CurrentControl and Messenger are
    /// resolved, and IsActive is set only after Messenger is assigned, because activation registers
    /// this recipient with that messenger; the back-option message goes out after activation.
    /// </summary>
    public LoginControl(MetroWindow controlHost, ILoginControlServices? preconfiguredServices = null, LoginOptions? options = null, IConfiguration? configuration = null)
    {
        InitializeComponent();
        _HostWindow = controlHost;
        _BusyMessage = "";
        _Options = options;

        //setup DI for this control
        IServiceCollection serviceCollection = InitialiseServices(preconfiguredServices, options, configuration);
        _LoginControlProvider = serviceCollection.BuildServiceProvider();
        
        CurrentControl = _LoginControlProvider.GetRequiredService<ContentView>();
        Messenger = _LoginControlProvider.GetRequiredService<IMessenger>();
        IsActive = true;

        // Send enable back option message if configured
        if (options is not null && options.CanNavigateBack)
        {
            Messenger.Send(new EnableBackOptionMessage());
        }
    }

    #endregion Public Constructors

    #region Public Methods

    public void CleanUp()
    {
    }

    /// <summary>
    /// Only a message that is both global and busy shows the busy state. Any other combination, for
    /// example IsBusy true with IsGlobalBusy false, clears all four busy values. The work is queued
    /// on the control's dispatcher at Render priority.
    /// </summary>
    public void Receive(BusyMessage m)
    {
        Dispatcher.BeginInvoke(() => {
            if (m.IsGlobalBusy && m.IsBusy)
            {
                string tempText = m.Message;
                // Null or whitespace text becomes an empty string, so the bound message is never
                // null.
                string messageToShow = string.IsNullOrWhiteSpace(tempText) ? "" : tempText;

                AllowCancel = m.CanBeCancelled;
                BusyMessage = messageToShow;
                IsCurrentlyBusy = true;
                _BusyCancelledAction = m.CancelAction;
            }
            else
            {
                AllowCancel = false;
                IsCurrentlyBusy = false;
                BusyMessage = "";
                _BusyCancelledAction = null;
            }
        }, DispatcherPriority.Render);
    }

    /// <summary>
    /// Setting IsToastVisible to false before true gives bindings a change to react to, even when a
    /// toast is already visible.
    /// </summary>
    public void Receive(ToastMessage m)
    {
        Dispatcher.BeginInvoke(() => {
            IsToastVisible = false;
            ToastMessage = m.Message;
            IsToastVisible = true;
        }, DispatcherPriority.Render);
    }

    /// <summary>
    /// Replies true and reserves the profile when no login for its hash is pending; otherwise it
    /// replies false.
    /// </summary>
    public void Receive(RegisterUserLoginAttemptMessage m)
    {
        m.Reply(CanProfileLogIn(m.Profile));
    }

    /// <summary>
    /// The pending entry is released before the outcome is handled, for success and failure alike,
    /// so the same profile can be registered again; a null profile or hash skips the removal.
    /// </summary>
    public void Receive(UserLoginAttemptMessage m)
    {
        clsUserProfile? profile = m.Profile;
        string? profileHash = profile?.GetAdvancedHash();
        if (profileHash is not null)
        {
            lock (_ProfileLoginLock)
            {
                _ProfilesBeingLoggedIn.Remove(profileHash);
                Trace.TraceInformation(_ProfileRemovedFromDict);
            }
        }

        // If only success is wanted to be handled, call the event directly from here to bypass messaging stuff
        if (m.WasSuccessful)
        {
            RaiseSuccessfulUserLogin(m);
        }
        else
        {
            // Cancellation and timeout have their own texts, and every other reason falls back to
            // the generic failure text.
            switch (m.UnsuccessfulHostRequestReason)
            {
                case Simon_MobileAppWebsocketVBHandler.UnsuccessfulHostRequestReason.UserCancelledLogin:
                    ShowToast(_LoginCancelled);
                    break;
                case Simon_MobileAppWebsocketVBHandler.UnsuccessfulHostRequestReason.LoginRequestTimedOut:
                    ShowToast(_LoginTimeout);
                    break;
                default:
                    ShowToast(_LoginUnsuccessfulGeneric);
                    break;
            }
        }
    }

    public void Receive(NavigateBackMessage message)
    {
        WantsToNavigateBack?.Invoke(this, EventArgs.Empty);
    }

    #endregion Public Methods

    #region Private Methods

    /// <summary>
    /// Awaiting ApplyOptions here runs the stored-localisation lookup after the control has loaded
    /// rather than in the constructor.
    /// </summary>
    private async void Control_Loaded(object sender, RoutedEventArgs e)
    {
        await ApplyOptions(_Options);
    }

    private void Control_Unloaded(object sender, RoutedEventArgs e)
    {
    }

    /// <summary>
    /// Does nothing without options or when HandleLocalisation is false. Otherwise it enables
    /// language selection in the settings view model and sets the thread culture from the stored
    /// localisation helper.
    /// </summary>
    private async Task ApplyOptions(LoginOptions? options = null)
    {
        if (options is null) return;

        ILocalStorageService? localStorage = _LoginControlProvider.GetRequiredService<ILocalStorageService>();
        ILocalisationService? localisation = _LoginControlProvider.GetRequiredService<ILocalisationService>();
        LoginSettingsViewModel? settingsVM = _LoginControlProvider.GetRequiredService<LoginSettingsViewModel>();

        bool handleLocalisation = options.HandleLocalisation;
        if (handleLocalisation && localStorage is not null && settingsVM is not null && localisation is not null)
        {
            settingsVM.IsLocalisationSelectionAvailable = handleLocalisation;

            LocalisationHelper localisationHelper = await localisation.GetStoredLocalisationHelper();
            ILocalisationService.SetThreadCulture(localisationHelper);
        }
    }

    /// <summary>
    /// Ctrl+F moves focus to the filter only when the stored-logins view is the current content,
    /// and it then marks the event handled; F without Ctrl, or any other key, passes through.
    /// </summary>
    private void Control_KeyDown(object sender, KeyEventArgs e)
    {
        bool ctrlPressed = e.CtrlPressed();
        UserControl? currentUserControl = CurrentControl?.CurrentContentControl;
        switch (e.Key)
        {
            //Ctrl+F
            case Key.F:
                {
                    if (ctrlPressed && currentUserControl is StoredLoginsView storedLoginsView)
                    {
                        Trace.TraceInformation(_FocusLoginFilter);
                        storedLoginsView.FocusFilter();
                        e.Handled = true;
                    }
                }
                break;
        }
    }

    /// <summary>
    /// All three checks must hold, so a cancel click runs the action from the latest global busy
    /// message only while that state is shown and cancellable.
    /// </summary>
    private void BusyControl_Cancelled(object? sender, EventArgs e)
    {
        if (IsCurrentlyBusy && AllowCancel && _BusyCancelledAction is not null)
        {
            _BusyCancelledAction();
        }
    }

    /// <summary>
    /// Registers the dispatcher service first. Next come either the caller's preconfigured services
    /// or default settings that name this control for logging and make the host window the owner.
    /// View models and view containers are registered last.
    /// </summary>
    private IServiceCollection InitialiseServices(ILoginControlServices? preconfiguredServices = null, LoginOptions? options = null, IConfiguration? configuration = null)
    {
        var serviceCollection = new ServiceCollection();
        serviceCollection.AddSingleton<IDispatcherService, WindowsDispatcherService>();

        if (preconfiguredServices is not null)
        {
            serviceCollection.AddBasicServices(preconfiguredServices, options, configuration);
        }
        else
        {
            ServiceSettings underlyingServiceSettings = new ServiceSettings
                { LoggingSystemName = _LoggingSystemName, Owner = _HostWindow };
            serviceCollection.AddBasicServices(underlyingServiceSettings, options, configuration);
        }
        serviceCollection.AddViewModels();
        serviceCollection.AddViewContainers();

        return serviceCollection;
    }

    /// <summary>
    /// The check and the add happen inside one lock, so two attempts for the same hash cannot both
    /// succeed. A null hash counts as already present and is refused. Example: for two register
    /// messages for one profile, the first adds the hash and gets true; the second finds the key
    /// and gets false until the first attempt's result removes it.
    /// </summary>
    private bool CanProfileLogIn(clsUserProfile? profile)
    {
        Trace.TraceInformation(string.Format(_ProfileRegisterAttemptFormat, profile));
        lock (_ProfileLoginLock)
        {
            string? profileHash = profile.GetAdvancedHash();
            bool profileHashAlreadyExists = profileHash is null || _ProfilesBeingLoggedIn.ContainsKey(profileHash);
            if (profileHashAlreadyExists)
            {
                return false;
            }
            _ProfilesBeingLoggedIn.Add(profileHash, profile);
            Trace.TraceInformation(_ProfileAddedToDict);
            return true;
        }
    }

    /// <summary>
    /// Re-checks the message, so only a non-null, successful message reaches subscribers.
    /// </summary>
    private void RaiseSuccessfulUserLogin(UserLoginAttemptMessage? message)
    {
        if (message is not null && message.WasSuccessful)
        {
            SuccessfulUserLogin?.Invoke(this, message);
        }
    }

    /// <summary>
    /// Uses the same hide-then-show sequence as Receive(ToastMessage), but without the dispatcher,
    /// so it runs on the calling thread.
    /// </summary>
    private void ShowToast(string message)
    {
        IsToastVisible = false;
        ToastMessage = message;
        IsToastVisible = true;
    }

    #endregion Private Methods
}
