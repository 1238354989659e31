/*
 * Edits one stored login profile and the profile bags that contain it, then saves the result and
 * asks the view to close. The constructor copies the profile into bindable properties.
 * LoadProfileBags records which bags hold the profile and builds a selectable list. SaveChanges
 * validates the inputs, builds a new profile object, and rejects it if a profile with a different
 * ID has the same advanced hash. Otherwise it writes the profile, applies bag additions and
 * removals, and moves any stored password to the edited profile. The password commands act on the
 * credential store straight away and report back through the toast properties.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.Login.Models;
using SiMon_Common.Interfaces.Services;
using SiMon_Classes;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using static SiMon_Languages.Resources;
using SiMon_Common.Messages;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using SiMon_Common.ReturnValues;

namespace PelroVan.WPF.Login.ViewModels
{
    /// <summary>
    /// This ViewModel corresponds to all changes the user might want to make to
    /// the profile.
    /// </summary>
    public partial class ChangeProfileSettingsViewModel : ObservableRecipient
    {
        private readonly ICredentialService _CredentialService;
        private readonly ILocalStorageService _LocalStorageService;
        private readonly ISimonDialogService _DialogService;

        /// <summary>
        /// The profile as loaded. Nothing here mutates it: SaveChanges builds a separate object,
        /// and the password commands and bag lookup use this one.
        /// </summary>
        private readonly clsUserProfile _Profile;
        /// <summary>
        /// Bags that held the profile at the last LoadProfileBags, used as the baseline for the
        /// save-time diff. If the bags were never loaded, this and SelectableProfileBags are both
        /// empty, so saving changes no bag.
        /// </summary>
        private readonly List<clsUserProfileBag> _InitialSelection;

        [ObservableProperty]
        private string _HostIdentifier;
        [ObservableProperty]
        private string _LoginName;
        [ObservableProperty]
        private string _DisplayName;
        [ObservableProperty]
        private bool _IsRemoteConnection;
        [ObservableProperty]
        private bool _ForceRouterConnection;
        [ObservableProperty]
        private bool _IsSecureConnection;
        [ObservableProperty]
        private int _Port;

        /// <summary>
        /// Toggled off and on by ShowToast so the view can replay the toast.
        /// </summary>
        [ObservableProperty]
        private bool _IsToastVisible;

        [ObservableProperty]
        private ObservableCollection<ProfileBagSelectionHelper> _SelectableProfileBags = new();

        [ObservableProperty]
        private string _ToastMessage = "";

        private readonly string _ProfileExists = changeprofilesettings_profileexists;

        private readonly string _HostIDMustBeValid = changeprofilesettings_hostid_mustbevalid;
        private readonly string _LoginNameMustBeValid = changeprofilesettings_loginname_mustbevalid;
        private readonly string _RemoveStoredPW = changeprofilesettings_removedstoredpw;

        private readonly string _EnterPWTitle = changeprofilesettings_enterpw_title;
        private readonly string _EnterPWMessage = changeprofilesettings_enterpw_message;
        private readonly string _Cancelled = changeprofilesettings_cancelled;
        private readonly string _InvalidInput = changeprofilesettings_invalidinput;
        private readonly string _PWCannotBeEmpty = changeprofilesettings_pwcannotbeempty;
        private readonly string _PWChanged = changeprofilesettings_changedpw;

        public ChangeProfileSettingsViewModel(ILocalStorageService storageService, clsUserProfile profile,
            IMessenger messengerService, ISimonDialogService dialogService, ICredentialService credentialService) : base(messengerService)
        {
            _LocalStorageService = storageService;
            _CredentialService = credentialService;
            _DialogService = dialogService;
            _Profile = profile;

            _InitialSelection = new List<clsUserProfileBag>();

            _HostIdentifier = profile.HostIdentifier;
            _LoginName = profile.LoginName;
            // Only RemoteWebservice maps to true, so saving turns any other profile type into
            // Local.
            _IsRemoteConnection = profile.ProfileType == UserProfileType.RemoteWebservice;
            _DisplayName = profile.DisplayName;
            _ForceRouterConnection = profile.ForceRouterConnection;
            _IsSecureConnection = profile.IsSecureConnection;
            // A stored port of 0 is treated as unset and shown as 80, so saving such a profile
            // writes 80.
            _Port = profile.Port == 0 ? 80 : profile.Port;
        }

        /***************************Commands****************************/
        public IAsyncRelayCommand SaveChangesCommand => new AsyncRelayCommand(SaveChanges, 
            () => true);
        public IAsyncRelayCommand LoadProfileBagsCommand => new AsyncRelayCommand(LoadProfileBags,
            () => true);
        public IAsyncRelayCommand RemoveStoredPasswordCommand => new AsyncRelayCommand(RemoveStoredPassword,
            () => true);
        public IAsyncRelayCommand UpdateStoredPasswordCommand => new AsyncRelayCommand(UpdateStoredPassword,
            () => true);
        public ICommand ShowToastCommand => new RelayCommand<string>(ShowToast,
            _ => true);

        /*********************************Command handlers*********************************/
        private async Task SaveChanges()
        {
            // The original profile is kept so its stored credentials can still be found after the
            // edited copy is written.
            var profile = _Profile;
            var inputsValid = await AreInputsValid();
            if (!inputsValid)
                return;

            var resultProfile = CreateProfileForCurrentInputs(profile);
            // The duplicate check runs before anything is written, so a rejected save leaves
            // storage untouched.
            var profileExists = await UserProfileWithSameHashAndDifferentIDExists(resultProfile);
            if(profileExists)
	        {
		        ShowToast(_ProfileExists);
		        return;
	        }

			await _LocalStorageService.UpdateOrInsertUserProfile(resultProfile);
            await SyncInitialBagSelectionWithCurrent(resultProfile);
            await _LocalStorageService.AssureProfileIsContainedInBag(resultProfile);

			// If a password is stored for the original profile, it is removed there and written
			// again for the edited profile. When none is stored, nothing happens.
			if (_CredentialService.TryReadCredentials(profile, out var oldPassword))
            {
                _CredentialService.RemoveStoredCredentials(profile);
                _CredentialService.WriteCredentials(resultProfile, oldPassword);
            }

            // Reached only when validation and the duplicate check both pass.
            SendClose();
        }

        private async Task<bool> AreInputsValid()
        {
            // Only host and login name are checked, and whitespace-only text fails; display name
            // and port are not checked.
            if (string.IsNullOrWhiteSpace(HostIdentifier))
            {
                ShowToast(_HostIDMustBeValid);
                return false;
            }
            if (string.IsNullOrWhiteSpace(LoginName))
            {
                ShowToast(_LoginNameMustBeValid);
                return false;
            }
            // No asynchronous work is done here; the method is async only to match its awaited
            // call.
            await Task.CompletedTask;
            return true;
        }

        /// <summary>
        /// The new object keeps the old ID, so the duplicate check and the bag matching by ID treat
        /// it as the same profile.
        /// </summary>
        private clsUserProfile CreateProfileForCurrentInputs(clsUserProfile oldProfile)
        {
            //Only change the user-provided fields here; *not* the fields that cannot be changed i.e. 
            //token/DateRegistered etc
            return new clsUserProfile
            {
                ID = oldProfile.ID,
                ProfileGroup = oldProfile.ProfileGroup,
                UseQuickSave = oldProfile.UseQuickSave,
                IsFavorited = oldProfile.IsFavorited,
                IsStartupProfile = oldProfile.IsStartupProfile,
                LastProfileLogin = oldProfile.LastProfileLogin,

                HostIdentifier = HostIdentifier,
                LoginName = LoginName,
                ProfileType = IsRemoteConnection ? UserProfileType.RemoteWebservice : UserProfileType.Local,
                DisplayName = DisplayName,
                ForceRouterConnection = ForceRouterConnection,
                IsSecureConnection = IsSecureConnection,
                Port = Port,
            };
        }

        /// <summary>
        /// Groups all stored profiles by advanced hash and looks up the edited profile's group. For
        /// example, if A (ID 1) and B (ID 2) share a hash and A is edited, the group is {A, B}: A
        /// is skipped and B returns true. If only A has the hash, the result is false.
        /// </summary>
        private async Task<bool> UserProfileWithSameHashAndDifferentIDExists(clsUserProfile profile)
        {
			var allProfiles = await _LocalStorageService.GetUserProfiles();
			var profilesByHashes = allProfiles.ToLookup(x => x.GetAdvancedHash());

			var currentHash = profile.GetAdvancedHash();
			if (!profilesByHashes.Contains(currentHash))
				return false;

			var foundGroup = profilesByHashes[currentHash];
			foreach (var existingProfile in foundGroup)
			{
				if (existingProfile?.ID == profile.ID)
					continue;
                    
				return true;
			}			
			return false;
		}

		/// <summary>
		/// Diffs the initial and current bag selections by ID. For example, with initial {1,2} and
		/// current {2,3}, bag 3 gains the profile, bag 1 loses it, and bag 2 is not written.
		/// Duplicate bag IDs in either list would make ToDictionary throw.
		/// </summary>
		private async Task SyncInitialBagSelectionWithCurrent(clsUserProfile profile)
        {
            var initiallySelectedBags = _InitialSelection;
            var currentlySelectedBags = SelectableProfileBags
                .Where(x => x.IsSelected)
                .Select(x => x.ProfileBag)
                .ToList();

            var initiallySelectedBagIDDict = initiallySelectedBags.ToDictionary(x => x.ID, x => x);
            var currentlySelectedBagIDDict = currentlySelectedBags.ToDictionary(x => x.ID, x => x);

            var addedItemIDs = currentlySelectedBagIDDict.Keys.Except(initiallySelectedBagIDDict.Keys);
            var removedItemIDs = initiallySelectedBagIDDict.Keys.Except(currentlySelectedBagIDDict.Keys);

            var addedItems = addedItemIDs.Select(x => currentlySelectedBagIDDict[x]);
            var removedItems = removedItemIDs.Select(x => initiallySelectedBagIDDict[x]);

            var changedItems = new List<clsUserProfileBag>();
            foreach (var addedItem in addedItems)
            {
                // The edited profile is appended without checking whether the bag already lists
                // it.
                addedItem.Profiles.Add(profile);
                changedItems.Add(addedItem);
            }
            foreach (var removedItem in removedItems)
            {
                // The bag holds a different instance than the edited profile, so the entry is
                // found by ID rather than by reference.
                var containedProfile = removedItem.Profiles.FirstOrDefault(x => x.ID == profile.ID);
                //We probably don't have to check for null due to the fact that we are checking for intersection atm,
                //but whatever.
                if (containedProfile == null)
                    continue;

                removedItem.Profiles.Remove(containedProfile);
                changedItems.Add(removedItem);
            }

            // Only bags that actually changed are written, one after another.
            foreach (var changedItem in changedItems)
            {
                await _LocalStorageService.UpdateOrInsertUserProfileBag(changedItem);
            }
        }

        private async Task LoadProfileBags()
        {
            var allProfileBags = await _LocalStorageService.GetUserProfileBags();
            var selectedBagForProfile = await _LocalStorageService.GetBagsForProfile(_Profile);

            // This query is lazy and is re-enumerated for every Contains call below.
            var selectedProfileIDs = selectedBagForProfile
                .Select(x => x.ID);

            // Clearing first makes a reload replace the baseline instead of adding to it.
            _InitialSelection.Clear();
            // Taking the instances from allProfileBags means the objects in the baseline are the
            // same ones wrapped for selection below.
            _InitialSelection.AddRange(allProfileBags
                .Where(x => selectedProfileIDs.Contains(x.ID)));

            SelectableProfileBags.Clear();
            foreach(var bag in allProfileBags)
            {
                var containedInSelection = selectedProfileIDs.Contains(bag.ID);
                var item = new ProfileBagSelectionHelper(bag, containedInSelection);
                SelectableProfileBags.Add(item);
            }
        }

        private async Task RemoveStoredPassword()
        {
            var profile = _Profile;
            // Acts at once on the original profile, independently of SaveChanges and of any
            // unsaved edits.
            _CredentialService.RemoveStoredCredentials(profile);
            ShowToast(_RemoveStoredPW);
            await Task.CompletedTask;
        }

        private async Task UpdateStoredPassword()
        {
            string? resultPassword = null;
            var aborted = false;
            PasswordDialogResult result = await _DialogService.SendPasswordRequest(_EnterPWTitle, _EnterPWMessage);
            // The three handlers cover the result's cases in order: a password value, then two
            // outcomes that set aborted and show their own toast.
            result.Switch(
                x =>
                {
                    resultPassword = x.Password;
                },
                _ =>
                {
                    aborted = true;
                    ShowToast(_Cancelled);
                },
                _ =>
                {
                    aborted = true;
                    ShowToast(_InvalidInput);
                }
                );

            if (aborted)
                return;

            // Rejects both a null password and a blank one, so the null-forgiving use below
            // follows from this check.
            if (resultPassword.IsNullOrWhiteSpace())
            {
                ShowToast(_PWCannotBeEmpty);
                return;
            }

            var profile = _Profile;
            // Written for the original profile. A later SaveChanges moves it to the edited profile
            // if host or login changed.
            _CredentialService.WriteCredentials(profile, resultPassword!);
            ShowToast(_PWChanged);
        }

        /***************************For interaction with surrounding view level****************************/
        private void ShowToast(string message)
        {
            // Empty or whitespace messages are ignored, so the toast state stays unchanged.
            if (string.IsNullOrWhiteSpace(message))
                return;

            // Setting false first guarantees a change notification when the toast was already
            // visible; assigning true again alone would raise none.
            IsToastVisible = false;
            ToastMessage = message;
            IsToastVisible = true;
        }

        /// <summary>
        /// Sent through the messenger passed to the constructor, with an empty string as the
        /// message's argument.
        /// </summary>
        private void SendClose() => Messenger.Send(new CloseRequestMessage(""));
    }
}
