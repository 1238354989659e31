/*
 * Shows the stored login profiles as a filtered, sorted list of groups ("bags") and turns user
 * commands into storage, credential, login and dialog calls. Data moves from the local storage
 * service into the shared `_Bags` list, which backs the `ProfileCollection` view. Actions that
 * change storage call `LoadProfiles` afterwards, and it rebuilds `_Bags` only when the container
 * or the "ShowLastXLogins" setting differs from what was last shown. Busy state, file pickers,
 * prompts and notifications go through the dialog messenger. Settings windows are opened by
 * sending messages on the internal control messenger.
 */
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using SiMon_Common.Messages.Async;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Data;
using PelroVan.WPF.Login.Models;
using CommunityToolkit.Mvvm.ComponentModel;
using PelroVan.WPF.Login.Interfaces;

namespace PelroVan.WPF.Login.ViewModels {
	/// <summary>
	/// Exposes `DisplayMode` and `IsActive`. Its activation hooks, `OnActivated` and
	/// `OnDeactivated`, currently do nothing.
	/// </summary>
	public class StoredLoginsViewModel : ObservableObject, ILoginViewModel {
		#region Commands
		public IAsyncRelayCommand ImportProfilesCommand => new AsyncRelayCommand(ImportProfiles, () => true);
		public IAsyncRelayCommand LoadProfilesCommand => new AsyncRelayCommand(LoadProfiles, () => true);
		public IAsyncRelayCommand TryLoginProfileCommand => new AsyncRelayCommand<clsUserProfile>(TryLoginProfile, _ => true);
		public IAsyncRelayCommand AddGroupCommand => new AsyncRelayCommand(AddGroup, () => true);
		public IAsyncRelayCommand HandleProfileActionCommand => new AsyncRelayCommand<ProfileActionArgs>(HandleProfileAction, _ => true);
		public IAsyncRelayCommand HandleProfileGroupActionCommand => new AsyncRelayCommand<ProfileGroupActionArgs>(HandleProfileGroupAction, _ => true);
		#endregion

		internal readonly ILoginService _LoginService;
		internal readonly ILocalStorageService _LocalStorageService;
		internal readonly ICredentialService _CredentialService;
		internal readonly ISimonDialogService _DialogService;
		internal readonly IMessenger _DialogMessengerService;
		internal readonly IMessenger _InternalControlMessenger;
		internal readonly IDispatcherService _DispatcherService;
		internal clsUserProfileContainer? _CurrentContainer;

		#region Constructors
		/// <summary>
		/// The view is built over `_Bags`, which the field initializer has already set. `_Bags` is
		/// a plain `List` and raises no change notifications, so every change to it must be
		/// followed by `ProfileCollection.Refresh()` before the UI shows it. Sorting puts system
		/// bags (`IsSystemBag` true) first, then orders bags by name from A to Z.
		/// </summary>
		public StoredLoginsViewModel(ILoginService loginService, ILocalStorageService localStorageService, ICredentialService credentialService, ISimonDialogService dialogService, IMessenger internalMessenger, IDispatcherService dispatcherService) {
			_LoginService = loginService;
			_LocalStorageService = localStorageService;
			_CredentialService = credentialService;
			_DialogService = dialogService;
			_DialogMessengerService = _DialogService.GetMessenger();
			_InternalControlMessenger = internalMessenger;
			_DispatcherService = dispatcherService;
			var collectionView = CollectionViewSource.GetDefaultView(_Bags);
			collectionView.SortDescriptions.Add(new System.ComponentModel.SortDescription(nameof(clsUserProfileBag.IsSystemBag), System.ComponentModel.ListSortDirection.Descending));
			collectionView.SortDescriptions.Add(new System.ComponentModel.SortDescription(nameof(clsUserProfileBag.BagName), System.ComponentModel.ListSortDirection.Ascending));
			collectionView.Filter = BagFilterHandler;
			_ProfileCollection = collectionView;
		}
		#endregion

		#region Properties
		private ProfilesDisplayMode _DisplayMode;
		public ProfilesDisplayMode DisplayMode {
			get => _DisplayMode;
			set => SetProperty(ref _DisplayMode, value);
		}

		/// <summary>
		/// Holds the persisted bags plus the temporary display-only bags this class creates. It is
		/// only replaced in place (`Clear`/`AddRange`), never reassigned, so the view made in the
		/// constructor stays bound to it.
		/// </summary>
		private readonly List<clsUserProfileBag> _Bags = [];

		private System.ComponentModel.ICollectionView _ProfileCollection;
		public System.ComponentModel.ICollectionView ProfileCollection {
			get => _ProfileCollection;
			set => SetProperty(ref _ProfileCollection, value);
		}

		private bool _HasProfiles;
		public bool HasProfiles {
			get => _HasProfiles;
			set => SetProperty(ref _HasProfiles, value);
		}

		/// <summary>
		/// `int.MinValue` marks that the setting has not been read yet. `LoadProfiles` reads it
		/// only on the first successful load.
		/// </summary>
		private int _LastShowLatestXLoginsValue = int.MinValue;

		private string _BagFilter = "";

		public string BagFilter {
			get => _BagFilter;
			// The setter refreshes the view synchronously on the dispatcher, so the filter applies
			// at once as the text changes.
			set {
				SetProperty(ref _BagFilter, value);
				RefreshBagViewSync();
			}
		}

		private bool _IsActive;
		public bool IsActive {
			get => _IsActive;
			set {
				SetProperty(ref _IsActive, value);
				if (value) {
					OnActivated();
				}
				else {
					OnDeactivated();
				}
			}
		}
		#endregion

		#region Language Resources
		private readonly string _ImportingProfiles = SiMon_Languages.Resources.storedlogins_importprofiles;
		private readonly string _ImportPasswordsTitle = SiMon_Languages.Resources.storedlogins_importpasswords_title;
		private readonly string _ImportPasswordsMessage = SiMon_Languages.Resources.storedlogins_importpasswords_message;
		private readonly string _LoadingProfiles = SiMon_Languages.Resources.storedlogins_loadingprofiles;
		private readonly string _ProfilesWithoutGroup = SiMon_Languages.Resources.storedlogins_tempbagforprofileswithoutgroup;
		private readonly string _LatestProfiles = SiMon_Languages.Resources.storedlogins_tempbagforlatestprofiles;
		private readonly string _EnterGroupNameTitle = SiMon_Languages.Resources.storedlogins_entergroupname_title;
		private readonly string _EnterGroupNameMessage = SiMon_Languages.Resources.storedlogins_entergroupname_message;
		private readonly string _InvalidGroupNameTitle = SiMon_Languages.Resources.storedlogins_invalidgroupname_title;
		private readonly string _InvalidGroupNameMessage = SiMon_Languages.Resources.storedlogins_invalidgroupname_message;
		private readonly string _GroupNameExistsTitle = SiMon_Languages.Resources.storedlogins_groupnamealreadyexists_title;
		private readonly string _GroupNameExistsMessage = SiMon_Languages.Resources.storedlogins_groupnamealreadyexists_message;
		private readonly string _DeleteContainedItemsTitle = SiMon_Languages.Resources.storedlogins_deletecontaineditems_title;
		private readonly string _DeleteContainedItemsMessage = SiMon_Languages.Resources.storedlogins_deletecontaineditems_message;
		#endregion

		#region Lifecycle
		private void OnActivated() {
		}

		private void OnDeactivated() {
		}
		#endregion

		#region Import
		/// <summary>
		/// The busy indicator is cleared in `finally` on every path. Any early `return` (picker
		/// cancelled, null prompt response, Cancel) leaves before `LoadProfiles`, so only finished
		/// imports reload the list.
		/// </summary>
		private async Task ImportProfiles() {
			try {
				SendBusyMessage(true, _ImportingProfiles);

				var filter = "Data files (*.dat)|*.dat|All files (*.*)|*.*";
				bool allowMultiSelection = true;
				var filePathRequestMessage = new RequestFilePathMessage(filter, allowMultiSelection);
				_DialogMessengerService.Send(filePathRequestMessage);
				List<string> filepaths = new();
				if (filePathRequestMessage.HasReceivedResponse) {
					var response = filePathRequestMessage.Response;
					// A null response counts as cancelled. It is also treated as a cancel when the
					// response returns no paths at all.
					if ((response?.Cancelled ?? true) || response.Filepaths == null) return;
					filepaths.AddRange(response.Filepaths);
				}

				// Yes imports passwords together with the profiles, No imports the profiles alone,
				// and Cancel or a null response aborts.
				var importPasswordResponse = await _DialogService.SendYesNoCancelRequest(_ImportPasswordsTitle, _ImportPasswordsMessage, "import_passwords");
				if (importPasswordResponse == null) return;
				switch (importPasswordResponse.Result) {
					case YesNoCancelDialogResult.Yes:
						await ImportProfilesAndPasswords(filepaths);
						break;
					case YesNoCancelDialogResult.No:
						await ImportOnlyProfiles(filepaths);
						break;
					case YesNoCancelDialogResult.Cancel:
						return;
				}
			}
			finally {
				SendBusyMessage(false);
			}
			await LoadProfiles();
			return;
		}

		private async Task ImportOnlyProfiles(List<string> filepaths) {
			// Nothing is imported when no profiles are read from the files (null or empty result).
			List<clsUserProfile> fileProfiles = await _LocalStorageService.GetUserProfilesFromLocalFileStorage(filepaths).ConfigureAwait(false);
			if (fileProfiles?.Count > 0) {
				await _LocalStorageService.ImportProfiles(fileProfiles);
			}
		}

		private async Task ImportProfilesAndPasswords(List<string> filepaths) {
			List<(clsUserProfile, string)> fileProfiles = await _LocalStorageService.GetUserProfilesAndPasswordsFromLocalFileStorage(filepaths).ConfigureAwait(false);
			if (fileProfiles?.Count > 0) {
				await _LocalStorageService.ImportProfilesAndPasswords(fileProfiles);
			}
		}
		#endregion

		#region Load
		/// <summary>
		/// `ConfigureAwait(false)` can resume this method off the UI thread. The container update
		/// is therefore sent to the dispatcher, because it changes `_Bags` and refreshes the bound
		/// view.
		/// </summary>
		private async Task LoadProfiles() {
			try {
				SendBusyMessage(true, _LoadingProfiles);
				var currentContainer = await _LocalStorageService.GetUserProfileContainer().ConfigureAwait(false);
				if (currentContainer != null) {
					if(_LastShowLatestXLoginsValue == int.MinValue) {
						_LastShowLatestXLoginsValue = await _LocalStorageService.GetStoredIntSetting("ShowLastXLogins", CommonDefaults.ShowLastXLogins);
					}
					await _DispatcherService.InvokeAsync(async() => await TryUpdateProfileContainer(currentContainer));
				}
			}
			finally {
				SendBusyMessage(false);
			}
		}

		/// <summary>
		/// The list is rebuilt when nothing has been shown yet, when the loaded container is not
		/// `Equals` to the current one, or when the stored "ShowLastXLogins" value differs from the
		/// cached one. Otherwise the existing bags are kept.
		/// </summary>
		private async Task TryUpdateProfileContainer(clsUserProfileContainer container) {
			var currentShowLastXLogins = await _LocalStorageService.GetStoredIntSetting("ShowLastXLogins", CommonDefaults.ShowLastXLogins);
			var currentShowLastXLoginsHasChanged = !(_LastShowLatestXLoginsValue == currentShowLastXLogins);
			if(_CurrentContainer == null || !_CurrentContainer.Equals(container) || currentShowLastXLoginsHasChanged) {
				await UpdateAllProfiles(container);
			}
		}

		/// <summary>
		/// Steps run in this order: persisted bags are copied, the temporary bags are added, and
		/// then the view is refreshed. `_CurrentContainer` is only set after that, so the next
		/// equality check compares against what is actually displayed.
		/// </summary>
		private async Task UpdateAllProfiles(clsUserProfileContainer container) {
			_Bags.Clear();
			_Bags.AddRange(container.ProfileBags);
			await AddProfilesWithoutBag(container);
			await AddLastXProfilesBag(container);
			ProfileCollection.Refresh();
			_CurrentContainer = container;
			HasProfiles = container.HasProfiles;
		}

		/// <summary>
		/// Gathers profiles that belong to no bag into a display-only bag named from a resource
		/// string. It is expanded by default, and it is skipped when no such profiles exist.
		/// </summary>
		private async Task AddProfilesWithoutBag(clsUserProfileContainer container) {
			if (!container.HasProfilesWithoutBag) return;
			clsUserProfileBag tempBag = new() {
				BagName = _ProfilesWithoutGroup,
				IsBagVisible = true,
				IsDisplayBagOnly = true
			};
			foreach (var profileWithoutBag in container.ProfilesWithoutBag) {
				tempBag.Profiles.Add(profileWithoutBag);
			}
			_Bags.Add(tempBag);
			await Task.CompletedTask;
		}

		private async Task AddLastXProfilesBag(clsUserProfileContainer container) {
			// The method returns without adding a bag when the container reports no profiles, or
			// when its profile list is null or empty.
			if (!(container.HasProfiles && container.Profiles != null) || container.Profiles.Count == 0) return;
			List<clsUserProfile> profiles = container.Profiles;
			var currentShowLastXLogins = await _LocalStorageService.GetStoredIntSetting("ShowLastXLogins", CommonDefaults.ShowLastXLogins);
			// A setting of zero or below turns the "latest logins" bag off entirely.
			if (currentShowLastXLogins <= 0) return;

			// `DateTime.MinValue` marks a profile that never logged in. For example, with the
			// setting at 3 and five profiles, two of them never used, the three used ones are
			// taken, newest first.
			List<clsUserProfile> latestProfiles = profiles
				.Where(x => x.LastProfileLogin != DateTime.MinValue)
				.OrderByDescending(x => x.LastProfileLogin)
				.Take(currentShowLastXLogins)
				.ToList();
			// The bag is added even when it is empty, but it starts collapsed then. Marking it as
			// a system bag sorts it to the top.
			clsUserProfileBag latestProfileBag = new() {
				BagName = _LatestProfiles,
				IsBagVisible = latestProfiles.Count > 0,
				IsDisplayBagOnly = true,
				IsSystemBag = true
			};
			foreach (var latestProfile in latestProfiles) {
				latestProfileBag.Profiles.Add(latestProfile);
			}
			_Bags.Add(latestProfileBag);
		}

		/// <summary>
		/// Copies the stored data for an equal profile into the passed instance, so the object the
		/// UI holds shows the saved changes. The method does nothing when no stored match exists.
		/// </summary>
		private async Task UpdateProfileInformation(clsUserProfile profile) {
			List<clsUserProfile> profiles = await _LocalStorageService.GetUserProfiles();
			clsUserProfile? foundProfile = profiles.Find(p => p.Equals(profile));
			if (foundProfile == null) return;
			profile.UpdateProfileData(foundProfile);
		}
		#endregion

		#region User Interactions
		private async Task TryLoginProfile(clsUserProfile? profile) {
			if (profile == null) return;
			await _LoginService.TryLoginProfile(profile);
		}

		/// <summary>
		/// A null or cancelled input dialog aborts. Otherwise the group is validated and saved, and
		/// the view is then refreshed again.
		/// </summary>
		private async Task AddGroup() {
			RequestUserInputMessageAsync message = new(_EnterGroupNameTitle, _EnterGroupNameMessage, "");
			var result = await _DialogMessengerService.Send(message);
			if (result == null || result.Cancelled) return;
			string bagname = result.Input;
			await TryAddingProfileGroup(bagname);
			await RefreshBagViewAsync();
		}

		/// <summary>
		/// Empty or whitespace-only names are rejected. Names are compared with stored bags
		/// ignoring case, so "Work" is refused when "work" exists. Only persisted bags are checked,
		/// not the temporary display bags.
		/// </summary>
		private async Task TryAddingProfileGroup(string bagname) {
			if (string.IsNullOrWhiteSpace(bagname)) {
				await _DialogMessengerService.Send(new NotificationMessageAsync(_InvalidGroupNameTitle, _InvalidGroupNameMessage));
				return;
			}
			List<clsUserProfileBag> bags = await _LocalStorageService.GetUserProfileBags();
			var foundBag = bags.Find(bag => string.Equals(bag.BagName, bagname, StringComparison.OrdinalIgnoreCase));
			if (foundBag != null) {
				await _DialogMessengerService.Send(new NotificationMessageAsync(_GroupNameExistsTitle, _GroupNameExistsMessage));
				return;
			}
			clsUserProfileBag newBag = new() { BagName = bagname };
			await _LocalStorageService.UpdateOrInsertUserProfileBag(newBag);
			await LoadProfiles();
		}

		/// <summary>
		/// Every branch except the password removal reloads profiles after changing storage.
		/// Removing the stored password touches only the credential service, so the list is not
		/// reloaded.
		/// </summary>
		private async Task HandleProfileAction(ProfileActionArgs? args) {
			if (args == null) return;

			var profile = args.Profile;
			var bag = args.Bag;
			ProfileActionType actionType = args.ActionType;

			switch (actionType) {
				case ProfileActionType.Connect:
					await TryLoginProfile(profile);
					break;
				// After the settings window message is sent, the profile object is updated from
				// storage and the list is reloaded.
				case ProfileActionType.OpenSettings:
					OpenProfilesSettingsWindow(profile);
					await UpdateProfileInformation(profile);
					await LoadProfiles();
					break;
				case ProfileActionType.RemoveProfile:
					await RemoveProfile(profile);
					await LoadProfiles();
					break;
				case ProfileActionType.RemoveProfileFromBag:
					await RemoveProfileFromBag(bag, profile);
					await LoadProfiles();
					break;
				case ProfileActionType.RemoveStoredPassword:
					_CredentialService.RemoveStoredCredentials(profile);
					break;
			}
			return;
		}

		private async Task HandleProfileGroupAction(ProfileGroupActionArgs? args) {
			if (args == null) return;
			var bag = args.Bag;
			
			ProfileGroupActionType actionType = args.ActionType;
			switch (actionType) {
				// Expanding or collapsing a bag only saves the flag, with no reload.
				case ProfileGroupActionType.SetExpanded:
					await SetProfileBagVisibility(bag, true);
					break;
				case ProfileGroupActionType.SetCollapsed:
					await SetProfileBagVisibility(bag, false);
					break;
				case ProfileGroupActionType.Settings:
					OpenProfileGroupSettingsWindow(bag);
					await LoadProfiles();
					break;
				case ProfileGroupActionType.Remove:
					await RemoveProfileGroup(bag);
					await LoadProfiles();
					break;
			}
		}

		private async Task SetProfileBagVisibility(clsUserProfileBag bag, bool isVisible) {
			bag.IsBagVisible = isVisible;
			await _LocalStorageService.UpdateOrInsertUserProfileBag(bag);
		}

		/// <summary>
		/// Stored credentials are removed before the profile record itself is deleted from storage.
		/// </summary>
		private async Task RemoveProfile(clsUserProfile profile) {
			_CredentialService.RemoveStoredCredentials(profile);
			await _LocalStorageService.RemoveStoredProfile(profile);
		}

		/// <summary>
		/// `AssureProfileIsContainedInBag` runs after the removal, so it acts on the storage state
		/// that no longer links the profile to this bag.
		/// </summary>
		private async Task RemoveProfileFromBag(clsUserProfileBag bag, clsUserProfile profile) {
			await _LocalStorageService.RemoveStoredProfileFromBag(bag, profile);
			await _LocalStorageService.AssureProfileIsContainedInBag(profile);
		}

		private async Task RemoveProfileGroup(clsUserProfileBag bag) {
			bool deleteContainingProfiles = false;
			// The prompt appears only for a bag that contains profiles. An empty bag is removed at
			// once, and its profiles are not deleted.
			if (bag.ProfileCount > 0) {
				var result = await _DialogService.SendYesNoCancelRequest(_DeleteContainedItemsTitle, _DeleteContainedItemsMessage, "delete_contained_items");
				if (result == null || result.Result == YesNoCancelDialogResult.Cancel) return;
				// Only Yes deletes the contained profiles. A null response or Cancel aborts the
				// whole removal.
				if (result.Result == YesNoCancelDialogResult.Yes) deleteContainingProfiles = true;

				// Credentials for the contained profiles are removed on a worker thread before
				// storage deletes the bag, while the bag object still lists its profiles.
				if (deleteContainingProfiles) {
					await Task.Run(() => RemoveCredentialsForBag(bag));
				}
			}
			await _LocalStorageService.RemoveStoredProfileBag(bag, deleteContainingProfiles);
			// The bag is removed from the cached container and from `_Bags` on the UI thread, and
			// the view is refreshed. The display updates even before the caller's reload.
			await _DispatcherService.InvokeAsync(() => {
				_CurrentContainer?.ProfileBags.Remove(bag);
				_Bags?.Remove(bag);
				ProfileCollection.Refresh();
			});
		}

		private void RemoveCredentialsForBag(clsUserProfileBag bag) {
			foreach (var profile in bag.Profiles) {
				_CredentialService.RemoveStoredCredentials(profile);
			}
		}
		#endregion

		#region Others
		/// <summary>
		/// Items that are not bags always pass the filter. Bags decide through
		/// `DoesFilterStringApply` with the current `BagFilter`.
		/// </summary>
		private bool BagFilterHandler(object item) {
			if (item is not clsUserProfileBag bag) return true;
			return bag.DoesFilterStringApply(BagFilter);
		}

		private void RefreshBagViewSync() {
			_DispatcherService.Invoke(() => ProfileCollection.Refresh());
		}

		private async Task RefreshBagViewAsync() {
			await _DispatcherService.InvokeAsync(() => ProfileCollection.Refresh());
		}

		/// <summary>
		/// Busy messages are global unless the caller says otherwise. Callers pass `false` to clear
		/// the state and usually omit the message text.
		/// </summary>
		private void SendBusyMessage(bool busy, string message = "", bool globalBusy = true) {
			BusyMessage msg = new(busy, message, globalBusy);
			_DialogMessengerService.Send(msg);
		}

		/// <summary>
		/// Sends the window request on the internal control messenger, not the dialog messenger,
		/// for whoever hosts the settings window.
		/// </summary>
		private void OpenProfilesSettingsWindow(clsUserProfile profile) {
			OpenProfileSettingsWindowMessage message = new(profile);
			_InternalControlMessenger.Send(message);
		}

		private void OpenProfileGroupSettingsWindow(clsUserProfileBag bag) {
			OpenProfileGroupSettingsWindowMessage message = new(bag);
			_InternalControlMessenger.Send(message);
		}
		#endregion
	}
}
