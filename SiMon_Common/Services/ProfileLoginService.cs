/*
 * Logs a user profile into its host, starting from either a profile object or a startup string
 * that is matched against locally stored profiles. The password comes from stored credentials or
 * from a dialog. The host login then runs with a timeout read from local storage. Failures are
 * reported through notifications and returned as a result holding the profile, which may be null,
 * and the login result args.
 */
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using SiMon_Common.Enumerations;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;
using System.Threading.Tasks;
using System;

namespace SiMon_Common.Services
{
	public class ProfileLoginService : IProfileLoginService
	{

		readonly ISimonDialogService _DialogService;
		readonly ILocalStorageService _LocalStorageService;
		readonly IProfileStringService _ProfileStringService;
		readonly ICredentialService _CredentialService;
		readonly IHostLoginService _HostLoginService;

        public ProfileLoginService(ISimonDialogService dialogService, ILocalStorageService localStorageService, IProfileStringService profileStringService, ICredentialService credentialService, IHostLoginService hostLoginService)
        {
            _DialogService = dialogService;
			_LocalStorageService = localStorageService;
			_ProfileStringService = profileStringService;
			_CredentialService = credentialService;
            _HostLoginService = hostLoginService;
        }

        /// <summary>
        /// An empty or unmatched string ends with a notification and a result with a null profile,
        /// and no host request is made.
        /// </summary>
        public async Task<ProfileLoginResults> LoginProfileByProfileName(string profileString, clsHostLoginOptions options = null)
		{
			var selectedProfile = await EvaluateProfileString(profileString);

			if (selectedProfile == null)
			{
				await _DialogService.SendNotification("Profile not found", "Profile for startup parameter not found, please add profile and restart");
				return new ProfileLoginResults(null, new clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotDecodeRsaPublicKey));
			}

			return await LoginProfile(selectedProfile, options);
		}

		public async Task<ProfileLoginResults> LoginProfile(clsUserProfile profile, clsHostLoginOptions options = null)
		{

			// A null password means no usable password was obtained. The invalid and empty cases
			// have already notified the user, so no further message is shown here.
			var (password, shouldRemember) = await AssureProfilePassword(profile);

			if (password == null)
			{
				return new ProfileLoginResults(profile, new clsHostLoginResultArgs(UnsuccessfulHostRequestReason.CouldNotAqcuirePassword));
			}

			var hostLoginTimeout = await GetHostLoginTimeout();

			clsHostLoginResultArgs hostLoginResult = await _HostLoginService.GetLogin(profile.Port, false, hostLoginTimeout).TryLoginAsync(profile, password, options);

			// Only WasSuccessful decides the branch. The full result is returned either way, so
			// callers can inspect it.
			if (!hostLoginResult.WasSuccessful)
			{
				await _DialogService.SendNotification("Login not successful", $"Could not login, host did not respond in time or host is currently offline. Try increasing the timeout value in the settings page (current value: {hostLoginTimeout} seconds)");
				return new ProfileLoginResults(profile, hostLoginResult);
            }

			// Credentials are written only after the host accepted the password, so a mistyped
			// password marked to remember is never stored.
			if (shouldRemember)
			{
				_CredentialService.WriteCredentials(profile, password);
			}

			return new ProfileLoginResults(profile, hostLoginResult);
        }

        private async Task<clsUserProfile> EvaluateProfileString(string profileString)
        {
            // Null, empty or whitespace-only strings match nothing and skip reading storage.
            if (string.IsNullOrWhiteSpace(profileString))
            {
                return null;
            }

            var profileList = await _LocalStorageService.GetUserProfiles();

            // The extended form is tried first, so a string matching both forms is never looked up
            // by display name. A temporary profile is built from its parts and compared with each
            // stored profile through Equals.
            if (_ProfileStringService.IsExtendedMatch(profileString))
            {
                var tempProfile = CreateProfileFromExtendedMatch(profileString);
                return profileList.Find(profile => profile.Equals(tempProfile));
            }

            if (_ProfileStringService.IsSimpleMatch(profileString))
            {
                // This is an exact, case-sensitive comparison of the whole string with each
                // display name, and the first match wins.
                return profileList.Find(profile => profile.DisplayName.Equals(profileString));
            }

            return null;
        }

		private async Task<int> GetHostLoginTimeout()
		{
            // LoginProfile reports this value to the user in seconds.
            return await _LocalStorageService.GetStoredTimeoutSetting("TimeoutLoginAttempt");
        }

        private clsUserProfile CreateProfileFromExtendedMatch(string profileString)
        {
            var profileParams = _ProfileStringService.GetExtendedMatch(profileString);

            if( profileParams == null )
            {
                return null;
            }

            var loginName = profileParams.LoginName;
            var address = profileParams.HostIdentifier;
            var isLAN = profileParams.ProfileType == UserProfileType.LAN;

            // The remaining arguments get fixed values because this profile serves only as a
            // comparison target.
            return clsUserProfile.CreateUser(loginName, address, isLAN, "", "No group");
        }

		private async Task<(string password, bool shouldRemember)> AssureProfilePassword( clsUserProfile profile )
		{
			string password;

			var shouldRemember = false;

			// Stored credentials skip the dialog, and the remember flag is returned false so they
			// are not written again.
			if (_CredentialService.TryReadCredentials(profile, out password))
			{
				return (password, false);
			}

			// Any outcome not set by a Match branch below leaves this value in place and counts as
			// failure.
			var requestResult = PasswordRequestResult.Undermined;


            // The outer await obtains the dialog result, and the inner await runs the branch Match
            // picks: success copies the password and remember choice, cancel records only the
            // outcome, and invalid also shows a notification.
            await (await _DialogService.SendPasswordRequest("Enter password", "Profile has no stored password. Please enter password:")).Match(
			 x =>
			 {
				 password = x.Password;
				 shouldRemember = x.ShouldRemember;
				 requestResult = PasswordRequestResult.Successful;
				 return Task.CompletedTask;
			 },
			 x =>
			 {
				 requestResult = PasswordRequestResult.Cancelled;
				 return Task.CompletedTask;
			 },
			 x =>
			 {
				 requestResult = PasswordRequestResult.Invalid;
				 return _DialogService.SendNotification("Password incorrect", "Password was incorrect");
			 });

			if (requestResult != PasswordRequestResult.Successful)
			{
				return (null, false);
			}

			// A successful request can still carry a null password, which fails with its own
			// notification.
			if (password == null)
			{
                await _DialogService.SendNotification("No password provided", "No password was provided");
                return (null, false);
			}

			return (password, shouldRemember);
		}
	}
}
