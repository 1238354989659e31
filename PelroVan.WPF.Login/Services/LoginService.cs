/*
 * Logs in to a host either from a stored profile or from freshly entered data, then reports the
 * outcome through the messenger. TryLoginProfile registers the attempt, gets a password from the
 * credential store or by prompting, and builds LoginData for TryLogin. TryLoginNewProfile calls
 * TryLogin directly and, on success, offers to store the profile and password. TryLogin shows a
 * cancellable busy message, reads timeout and router settings, and connects either locally or
 * through a router. CancelLoginProcess, registered as the busy message's cancel action, reaches
 * the running attempt through the shared _CancellationTokenSource field.
 */
using CommunityToolkit.Mvvm.Messaging;
using Docker.DotNet.Models;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using SiMon_Classes;
using PelroVan.WPF.Login.Interfaces;
using PelroVan.WPF.Login.Models;
using SiMon_Common;
using SiMon_Common.Enums;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using SiMon_Common.Messages.Async;
using Simon_MobileAppWebsocketVBHandler;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;
using System.Threading.Tasks;

namespace PelroVan.WPF.Login.Services
{
    internal class LoginService : ILoginService
    {
        internal readonly IHostLoginService _HostLoginService;
        internal readonly ILocalStorageService _LocalStorageService;
        internal readonly ICredentialService _CredentialService;
        internal readonly ISimonDialogService _DialogService;
        internal readonly ITimeService _TimeService;
        internal readonly IConfiguration _Configuration;

        internal readonly IMessenger _Messenger;
        /// <summary>
        /// Holds a source only while TryLogin is connecting and is null otherwise, so a cancel
        /// request outside that window does nothing.
        /// </summary>
        internal CancellationTokenSource _CancellationTokenSource;

        // localisation
        private readonly string _LoggingInMessage = SiMon_Languages.Resources.login_logging_in;
        private readonly string _StoreInfoTitle = SiMon_Languages.Resources.login_askforstorage_title;
        private readonly string _StoreInfoMessage = SiMon_Languages.Resources.login_askforstorage_message;
        private readonly string _ProfileNameTitle = SiMon_Languages.Resources.login_askforprofilename_title;
        private readonly string _ProfileNameMessage = SiMon_Languages.Resources.login_askforprofilename_message;

        private readonly string _OverwritePWTitle = SiMon_Languages.Resources.login_askforoverwritepassword_title;
        private readonly string _OverwritePWMessage = SiMon_Languages.Resources.login_askforoverwritepassword_message;

        private readonly string _EnterPWTitle = SiMon_Languages.Resources.storedlogins_enterpassword_title;
        /// <summary>
        /// A format string that TryAskingPassword fills with the profile's short string before
        /// showing the password prompt.
        /// </summary>
        private readonly string _EnterPWMessageFormat = SiMon_Languages.Resources.storedlogins_enterpassword_message;
        
        public LoginService(
            IHostLoginService hostLoginService,
            ILocalStorageService localStorageService,
            ICredentialService credentialService,
            ISimonDialogService dialogService,
            ITimeService timeService,
            IConfiguration configuration)
        {
            _HostLoginService = hostLoginService;
            _LocalStorageService = localStorageService;
            _CredentialService = credentialService;
            _DialogService = dialogService;
            _TimeService = timeService;
            _Configuration = configuration;

            // Every message this class sends goes through this messenger, taken from the dialog
            // service.
            _Messenger = dialogService.GetMessenger();
        }        

        /// <summary>
        /// Returns without sending any result message when the profile is null or registration is
        /// refused. A blank password, from a cancelled prompt or no responder, sends a failed
        /// attempt message without connecting. On success the profile is timestamped and persisted,
        /// and a password typed into the prompt is stored only when the user asked to remember it.
        /// </summary>
        public async Task TryLoginProfile(clsUserProfile profile)
        {
            if (profile is null)
                return;

            if (!RegisterUserLogin(profile))
                return;

            var (password, rememberPassword) = await TryAskingPassword(profile);
            if (string.IsNullOrWhiteSpace(password))
            {
                _Messenger.Send(new UserLoginAttemptMessage(profile, false, null));
                return;
            }

            LoginData loginData = new()
            {
                IsRemoteConnection = profile.ProfileType is UserProfileType.REMOTE,
                Port = profile.Port,
                HostIdentifier = profile.HostIdentifier,
                ForceRouterConnection = profile.ForceRouterConnection,
                Username = profile.LoginName,
                Password = password,
                IsSecureConnection = profile.IsSecureConnection,
            };

            LoginResult loginResult = await TryLogin(loginData);
            bool wasSuccessful = loginResult.Success;
            if (wasSuccessful)
            {
                profile.LastProfileLogin = DateTime.Now;
                await UpdateProfileInformation(profile);

                // rememberPassword is always false when the password came from the credential
                // store, so a stored password is not written again here.
                if (rememberPassword)
                    _CredentialService.WriteCredentials(profile, password);
            }

            // Reports on the profile that TryLogin created, not on the profile passed in.
            await SendUserLoginResultMessage(loginResult.Profile, loginResult.ResultArgs);
        }

        /// <summary>
        /// On success the profile is stored or refreshed before the result message is sent. Any
        /// storage dialogs therefore finish before listeners learn the outcome; on failure the
        /// message is sent at once.
        /// </summary>
        public async Task TryLoginNewProfile(LoginData loginData)
        {
            LoginResult loginResult = await TryLogin(loginData);
            bool wasSuccessful = loginResult.Success;

            clsUserProfile profile = loginResult.Profile;
            string password = loginData.Password;
            int port = loginData.Port;
            bool rememberPassword = loginData.RememberPassword;
            if (wasSuccessful)
            {
                await TryStoreEnteredLoginInformation(profile, password, port, refreshLoginTimestampIfExists: true, rememberPassword);
            }

            await SendUserLoginResultMessage(profile, loginResult.ResultArgs);
        }

        /// <summary>
        /// Has no catch: exceptions from settings, the host login service or the connection reach
        /// the caller, but the finally block still clears the busy message and the cancellation
        /// source.
        /// </summary>
        private async Task<LoginResult> TryLogin(LoginData loginData)
        {
            try
            {
                string username = loginData.Username;
                string password = loginData.Password;
                string hostIdentifier = loginData.HostIdentifier;
                int port = loginData.Port;

                bool isRemote = loginData.IsRemoteConnection;
                bool localForceRouter = loginData.ForceRouterConnection;
                bool isSecureConnection = loginData.IsSecureConnection;
                
                SendBusyNotification(_LoggingInMessage);

                var loginTimeout = await _LocalStorageService.GetStoredTimeoutSetting(nameof(LoginSettings.TimeoutLoginAttempt), CommonDefaults.TimeoutLoginAttempt);
                var globalForceRouterSetting = await _LocalStorageService.GetStoredBoolSetting(nameof(LoginSettings.ForceRouterConnection), false); // default: false
                // Routing is forced if either the global setting or this login asks for it. For
                // example, a global false with a profile true gives true.
                var forceRouter = globalForceRouterSetting || localForceRouter;

                // Creates a fresh profile for each attempt, carrying the effective router flag
                // rather than the one requested.
                clsUserProfile profile = clsUserProfile.CreateUser(username, hostIdentifier, isRemote, hostPort: port, forceRouter: forceRouter);
                profile.IsSecureConnection = isSecureConnection;
                
                var routerAddress = _Configuration.GetValue<string>("router-ip", "router.example");
                // With no router-port entry, the host port is reused. For example, a port of 8080
                // gives routerPort 8080.
                var routerPort = _Configuration.GetValue<int>("router-port", port);
                if (isRemote)
                {
                    Trace.TraceInformation($"Connecting remotely to router {routerAddress}:{routerPort}");
                }

                // The remote overload targets the router's address and port. The local overload
                // takes only the port, and the host identifier reaches the login through the
                // profile.
                var hostLogin = isRemote ?
                    _HostLoginService.GetLogin(routerPort, routerAddress, true, loginTimeout) :
                    _HostLoginService.GetLogin(port, true, loginTimeout);

                
                // The source exists only from here on, so a cancel pressed while settings are read
                // or the login object is built finds null and has no effect.
                var token = InitCancellationTokenSource();

                var hostLoginOptions = new clsHostLoginOptions() { ForceRouter = forceRouter, IsSecureConnection = isSecureConnection };
                hostLoginOptions.SetCancellationToken(token);
                clsHostLoginResultArgs result = await hostLogin.TryLoginAsync(profile, password, hostLoginOptions);

                // A null result counts as failure; both branches return the created profile, and
                // the result may be null.
                bool success = result is not null && result.WasSuccessful;
                if (success)
                {
                    return new LoginResult(true, profile, result);
                } else
                {
                    return new LoginResult(false, profile, result);
                }
            }
            finally
            {
                // Turns off the busy state shown by SendBusyNotification.
                _Messenger.Send(new BusyMessage(false, "", false, ""));
                _CancellationTokenSource?.Dispose();
                // Nulling after disposal means a late cancel from the busy UI hits the null check
                // instead of a disposed source.
                _CancellationTokenSource = null;
            }
        }

        /// <summary>
        /// Reports success only if WasSuccessful is true and both StartupSchema and UserXamlTag are
        /// non-null. Anything else, including a null result, sends UnsuccessfulLogin with the
        /// reason, or its default when the result is null.
        /// </summary>
        private async Task SendUserLoginResultMessage(clsUserProfile profile, clsHostLoginResultArgs result)
        {
            var wasSuccessful = result?.WasSuccessful ?? false;
            var socket = result?.ResultingSocket;
            var unsuccessfulReason= result?.UnsuccessfulReason ?? default;
            var startupSchema = result?.StartupSchema;
            var userXamlTag = result?.UserXamlTag;
            
            if (wasSuccessful && startupSchema is not null && userXamlTag is not null)
            {
                // The stored theme is read only for successful logins.
                var theme = await EvaluateAppTheme();
                _Messenger.Send(new UserLoginAttemptMessage(profile, wasSuccessful, socket, startupSchema, userXamlTag, theme));
            } else
            {
                _Messenger.Send(UserLoginAttemptMessage.UnsuccessfulLogin(profile, unsuccessfulReason));
            }
        }

        /// <summary>
        /// Asks listeners whether this attempt may proceed. It returns false when no recipient
        /// replied as well as when the reply was false.
        /// </summary>
        private bool RegisterUserLogin(clsUserProfile profile)
        {
            var registerUserLoginMessage = new RegisterUserLoginAttemptMessage(profile);
            var response = _Messenger.Send(registerUserLoginMessage);
            return response.HasReceivedResponse && response.Response;
        }

        private void SendBusyNotification(string message)
        {
            var busyMessage = new BusyMessage(true, message, true, "");
            // The cancel action lets the busy UI cancel the login that is in progress.
            busyMessage.SetCancellable(CancelLoginProcess);
            _Messenger.Send(busyMessage);
        }

        /// <summary>
        /// A stored Auto theme is resolved to Dark, which is also the default.
        /// </summary>
        private async Task<CurrentAppTheme> EvaluateAppTheme()
        {
            var defaultTheme = CurrentAppTheme.Dark;
            var theme = await _LocalStorageService.GetStoredThemeSetting(defaultTheme);
            if (theme is CurrentAppTheme.Auto)
                theme = defaultTheme;

            return theme;
        }

        private void CancelLoginProcess()
        {
            // Only signals the token; TryLogin still completes normally through its finally block.
            _CancellationTokenSource?.Cancel();
            Trace.TraceWarning("Login process was cancelled");
        }

        private CancellationToken InitCancellationTokenSource()
        {
            _CancellationTokenSource = new CancellationTokenSource();
            return _CancellationTokenSource.Token;
        }

        /// <summary>
        /// Matches the new profile against stored ones by Equals. A match has its port and
        /// timestamp refreshed and is persisted, keeping its stored display name, and its password
        /// may then be overwritten. Without a match the user is asked whether to store the profile.
        /// </summary>
        private async Task TryStoreEnteredLoginInformation(clsUserProfile profile, string password, int port, bool refreshLoginTimestampIfExists = true, bool rememberPassword = true)
        {
            List<clsUserProfile> storedProfiles = await _LocalStorageService.GetUserProfiles();
            var storedProfile = storedProfiles.Find(x => x.Equals(profile));
            if (storedProfile is not null)
            {
                if (refreshLoginTimestampIfExists)
                {
                    storedProfile.Port = port;
                    storedProfile.LastProfileLogin = _TimeService.GetCurrentTime();
                    await UpdateProfileInformation(storedProfile);
                }
                if (rememberPassword)
                    await TryOverwriteEnteredPassword(storedProfile, password);
            } else
            {
                await TryStoreProfile(profile, password, port, rememberPassword);
            }
        }

        private async Task TryStoreProfile(clsUserProfile profile, string password, int port, bool rememberPassword = true)
        {
            // Anything but an explicit Yes, including a null result, stops here and nothing is
            // persisted.
            var yesNoResult = await _DialogService.SendYesNoCancelRequest(_StoreInfoTitle, _StoreInfoMessage, "store_profile_info");
            if (yesNoResult is null || yesNoResult.Result is not YesNoCancelDialogResult.Yes)
                return;

            var profileNameResult = await _Messenger.Send(new RequestUserInputMessageAsync(_ProfileNameTitle, _ProfileNameMessage, ""));
            if (profileNameResult is null || profileNameResult.Cancelled)
                return;

            var profileName = profileNameResult.Input;
            // A blank name also abandons storage, so a profile is never saved without a display
            // name.
            if (string.IsNullOrWhiteSpace(profileName))
                return;

            profile.DisplayName = profileName;
            profile.LastProfileLogin = _TimeService.GetCurrentTime();
            profile.Port = port;
            await UpdateProfileInformation(profile);

            if (rememberPassword)
                _CredentialService.WriteCredentials(profile, password);
        }

        /// <summary>
        /// The profile is inserted or updated first, and only then made sure to be in a bag.
        /// </summary>
        private async Task UpdateProfileInformation(clsUserProfile profile)
        {
            await _LocalStorageService.UpdateOrInsertUserProfile(profile);
            await _LocalStorageService.AssureProfileIsContainedInBag(profile);
        }

        /// <summary>
        /// Acts only when a credential exists and differs from the entered password. A missing
        /// credential is not created, an equal one is left alone, and otherwise the old one is
        /// removed and the new one written after an explicit Yes.
        /// </summary>
        private async Task TryOverwriteEnteredPassword(clsUserProfile profile, string enteredPassword)
        {
            if (!_CredentialService.TryReadCredentials(profile, out string storedPassword))
                return;

            if (string.Equals(enteredPassword, storedPassword))
                return;

            var yesNoResult = await _DialogService.SendYesNoCancelRequest(_OverwritePWTitle, _OverwritePWMessage, "overwrite_password");
            if (yesNoResult is null || yesNoResult.Result is not YesNoCancelDialogResult.Yes)
                return;

            _CredentialService.RemoveStoredCredentials(profile);
            _CredentialService.WriteCredentials(profile, enteredPassword);
        }

        /// <summary>
        /// Uses a stored password as it is, with remember false. Otherwise it sends a password
        /// request and awaits the reply only if a recipient answered during Send. With no recipient
        /// or a cancelled reply the password stays null, which the caller treats as a failed
        /// attempt.
        /// </summary>
        private async Task<(string password, bool rememberPassword)> TryAskingPassword(clsUserProfile profile)
        {
            string password = null;
            bool rememberPassword = false;
            string storedPassword = _CredentialService.ReadCredentials(profile);
            if (storedPassword is null)
            {
                string enterPWMessage = string.Format(_EnterPWMessageFormat, profile.ToShortString());
                RequestPasswordMessageAsync requestPassword = new(_EnterPWTitle, enterPWMessage);
                _Messenger.Send(requestPassword);
                if (requestPassword.HasReceivedResponse)
                {
                    var response = await requestPassword.Response;
                    if (!response.Cancelled)
                    {
                        password = response.Password;
                        rememberPassword = response.ShouldRemember;
                    }
                }
            }
            else
            {
                password = storedPassword;
                rememberPassword = false;
            }
            return (password, rememberPassword);
        }
    }
}
