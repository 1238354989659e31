/*
 * Persists user profiles, profile bags, typed key-value settings, recent DevOps projects and
 * Docker startup data through the shared SQLite handler, and also reads profiles from local files.
 * Nearly every method awaits SQLiteLocalStorageHandler.Instance afresh and forwards one call, so
 * the class caches no data beyond the credential service and the image folder fixed at
 * construction. Profiles read from files are merged by each profile's GetAdvancedHash value and
 * can be passed to the import methods. The import skips profiles already stored, groups new ones
 * into bags by case-insensitive group name, saves those bags and then writes any supplied
 * passwords. Settings use one read-modify-upsert pattern per value type, and the image methods
 * delegate to LocalImageHandler with the stored folder.
 */
using SiMon_Classes;
using SiMon_Common;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Common.Services.Docker;
using SiMon_Common.Utility;
using PelroVan.WPF.Business;
using PelroVan.WPF.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace PelroVan.WPF.Services
{
    /// <summary>
    /// Provides methods for managing and persisting user profiles, profile bags, and application settings using local
    /// file and SQLite storage.
    /// </summary>
    /// <remarks>DefaultLocalStorageService exposes asynchronous APIs for reading, writing, importing, and
    /// removing user profile data, as well as storing and retrieving various application settings. It also manages
    /// local image storage, recent DevOps projects and Docker container startup data. All profile data and application
    /// settings are stored locally; no cloud or remote persistence is performed. Errors may occur if the underlying
    /// storage is inaccessible or corrupted.</remarks>
    public class DefaultLocalStorageService : ILocalStorageService
    {
        /// <summary>
        /// Receives passwords during import; it is used only inside ImportProfilesAndPasswords.
        /// </summary>
        private readonly ICredentialService _CredentialService;

        /// <summary>
        /// Resolved once in the constructor and passed as the root folder to the LocalImageHandler
        /// calls below, so a later change to the default location is not picked up by this
        /// instance.
        /// </summary>
        private readonly string _DefaultImageStorageLocation;

        /// <summary>
        /// Turns a dialog key into a bool-setting key. For dialogKey "Delete" the stored key
        /// becomes "DialogConfirmation_Delete", so these entries share the bool store used by
        /// StoreBoolSetting.
        /// </summary>
        private const string _DialogConfirmationFormat = "DialogConfirmation_{0}";

        public DefaultLocalStorageService(ICredentialService credentialService)
        {
            _CredentialService = credentialService;
            _DefaultImageStorageLocation = LocalImageHandler.GetDefaultImageStorageLocation();
        }


        /// <summary>
        /// Merges profiles from several files into one list with one entry per GetAdvancedHash
        /// value. Files are processed in list order, and the first profile seen for a hash wins,
        /// both within a file (first of its lookup group) and across files. Example: file A holds
        /// P1 and P2 with equal hashes and file B holds P1 again; the result contains only P1 from
        /// file A. Blank or missing paths contribute nothing.
        /// </summary>
        public async Task<List<clsUserProfile>> GetUserProfilesFromLocalFileStorage(List<string> filepaths)
        {
            Dictionary<string, clsUserProfile> foundProfiles = new();

            foreach (var filepath in filepaths)
            {
                var profiles = await GetUserProfilesFromLocalFileStorage(filepath);

                if (profiles == null || profiles.Count == 0)
                    continue;

                var uniqueProfileLookUp = profiles.ToLookup(x => x.GetAdvancedHash(), x => x);

                foreach (var lookUpGroup in uniqueProfileLookUp)
                {
                    var profileHashcode = lookUpGroup.Key;

                    // A hash already taken by an earlier file is skipped, so earlier paths take
                    // precedence over later ones.
                    if (foundProfiles.ContainsKey(profileHashcode))
                        continue;

                    var profile = lookUpGroup.FirstOrDefault() ?? new();

                    foundProfiles.Add(profileHashcode, profile);
                }
            }

            return foundProfiles.Select(x => x.Value).ToList();
        }

        /// <summary>
        /// Returns an empty list instead of throwing when the path is blank or the file does not
        /// exist, and also when parsing yields null or no profiles, so callers only need the Count
        /// check. Other I/O errors from ReadAllLinesAsync still propagate.
        /// </summary>
        private async Task<List<clsUserProfile>> GetUserProfilesFromLocalFileStorage(string filepath)
        {
            if (string.IsNullOrWhiteSpace(filepath) || System.IO.File.Exists(filepath) == false)
                return new List<clsUserProfile>();

            // ConfigureAwait(false) lets parsing continue on a thread-pool thread, so nothing
            // after this await may touch UI objects.
            var fileLines = await System.IO.File.ReadAllLinesAsync(filepath).ConfigureAwait(false);

            var profiles = clsUserProfile.LoadProfilesFromFileLines(fileLines);

            if (profiles == null || profiles.Count == 0)
                return new List<clsUserProfile>();

            return profiles;
        }

        /// <summary>
        /// Same merge as the profile-only overload, but the key comes from the tuple's profile and
        /// the whole tuple of the first match is kept, so the password stays paired with the
        /// profile chosen for each hash. A null password stays null, and ImportProfilesAndPasswords
        /// then writes no credential for that profile.
        /// </summary>
        public async Task<List<(clsUserProfile profile, string? password)>> GetUserProfilesAndPasswordsFromLocalFileStorage(List<string> filepaths)
        {
            Dictionary<string, (clsUserProfile profile, string? password)> foundProfiles = new();

            foreach (var filepath in filepaths)
            {
                var profilesAndPasswords = await GetUserProfilesAndPasswordsFromLocalFileStorage(filepath);

                if (profilesAndPasswords == null || profilesAndPasswords.Count == 0)
                    continue;

                var uniqueProfileLookUp = profilesAndPasswords.ToLookup(x => x.profile.GetAdvancedHash(), x => x);

                foreach (var lookUpGroup in uniqueProfileLookUp)
                {
                    var profileHashcode = lookUpGroup.Key;

                    if (foundProfiles.ContainsKey(profileHashcode))
                        continue;

                    var profileTuple = lookUpGroup.FirstOrDefault();

                    foundProfiles.Add(profileHashcode, profileTuple);
                }
            }

            return foundProfiles
                .Select(x => x.Value)
                .ToList();
        }

        /// <summary>
        /// Mirrors the profile-only reader: blank paths, missing files and empty parse results all
        /// yield an empty list.
        /// </summary>
        private async Task<List<(clsUserProfile profile, string? password)>> GetUserProfilesAndPasswordsFromLocalFileStorage(string filepath)
        {
            if (string.IsNullOrWhiteSpace(filepath) || System.IO.File.Exists(filepath) == false)
                return new();

            var fileLines = await System.IO.File.ReadAllLinesAsync(filepath).ConfigureAwait(false);

            var profiles = clsUserProfile.LoadProfilesAndPasswordsFromFileLines(fileLines);

            if (profiles == null || profiles.Count == 0)
                return new();

            return profiles;
        }


        /// <summary>
        /// Bags flagged IsDisplayBagOnly are never written; the call returns without touching the
        /// database. The removal methods below route through here too, so such bags keep only their
        /// in-memory changes.
        /// </summary>
        public async Task UpdateOrInsertUserProfileBag(clsUserProfileBag profilebag)
        {
            if (profilebag.IsDisplayBagOnly)
                return;

            var db = await SQLiteLocalStorageHandler.Instance;

            await db.UpdateOrInsertProfileBagAsync(profilebag);
        }

        public async Task UpdateOrInsertUserProfile(clsUserProfile profile)
        {
            var db = await SQLiteLocalStorageHandler.Instance;

            await db.UpdateOrInsertProfileAsync(profile);
        }

        /// <summary>
        /// Reads the stored profiles from the database on each call; ImportProfilesAndPasswords
        /// relies on this to detect profiles that already exist.
        /// </summary>
        public async Task<List<clsUserProfile>> GetUserProfiles()
        {
            var db = await SQLiteLocalStorageHandler.Instance;

            return await db.GetStoredProfilesAsync();
        }

        public async Task<List<clsUserProfileBag>> GetBagsForProfile(clsUserProfile profile)
        {
            var db = await SQLiteLocalStorageHandler.Instance;

            return await db.GetBagsForProfile(profile);
        }


        /// <summary>
        /// Pairs each profile with a null password, so the import writes no credentials for any of
        /// them.
        /// </summary>
        public async Task ImportProfiles(List<clsUserProfile> profiles)
        {
            var profileAndPasswordList = profiles
                .Select(x => (profile: x, password: (string?)null))
                .ToList();
            await ImportProfilesAndPasswords(profileAndPasswordList);
        }

        /// <summary>
        /// Imports only profiles whose GetAdvancedHash value is not already stored. Stored profiles
        /// must have distinct hashes and stored bags distinct lower-cased names, because
        /// ToDictionary throws on a duplicate key. The work runs in three phases: collect new
        /// profiles and assign them to bags, save each touched bag once, then write passwords.
        /// </summary>
        public async Task ImportProfilesAndPasswords(List<(clsUserProfile profile, string? password)> profilesAndPasswords)
        {
            var currentProfiles = await GetUserProfiles();
            Dictionary<string, clsUserProfile> profileDictionary = currentProfiles.ToDictionary(x => x.GetAdvancedHash(), x => x);

            var currentBags = await GetUserProfileBags();
            Dictionary<string, clsUserProfileBag> bagDictionary = currentBags.ToDictionary(x => x.BagName.ToLower(), x => x);

            Dictionary<string, clsUserProfileBag> updatedBags = new();
            var importedProfiles = new List<(clsUserProfile profile, string? password)>();

            foreach (var profileAndPassword in profilesAndPasswords)
            {
                var profile = profileAndPassword.profile;
                if (profileDictionary.TryGetValue(profile.GetAdvancedHash(), out var existingProfile))
                {
                    System.Diagnostics.Trace.WriteLine($"Skipping importing profile {profile}, because it already exists");
                    continue;
                }

                importedProfiles.Add(profileAndPassword);
                // Bags are matched by ProfileGroup ignoring case. Profiles with groups "Dev" and
                // "dev" land in the same bag, and a newly created bag keeps the casing of the
                // first profile that needed it.
                var bagName = profile.ProfileGroup;
                var bagCacheName = bagName.ToLower();

                // A bag touched earlier in this loop is reused, so all new profiles for it
                // accumulate before the single save below.
                if (updatedBags.TryGetValue(bagCacheName, out var alreadyUpdatedBag))
                {
                    alreadyUpdatedBag.Profiles.Add(profile);
                }
                else
                {
                    clsUserProfileBag? notYetUpdatedBag = null;
                    // An existing stored bag is extended; otherwise a new bag is created with
                    // IsBagVisible set to false.
                    if (!bagDictionary.TryGetValue(bagCacheName, out notYetUpdatedBag))
                        notYetUpdatedBag = new clsUserProfileBag() { BagName = bagName, IsBagVisible = false };

                    notYetUpdatedBag.Profiles.Add(profile);
                    updatedBags.Add(bagCacheName, notYetUpdatedBag);
                    notYetUpdatedBag = null;
                }
            }

            // Each affected bag is saved once, after all its profiles are attached; display-only
            // bags are dropped by UpdateOrInsertUserProfileBag.
            foreach (var bag in updatedBags.Values)
            {
                await UpdateOrInsertUserProfileBag(bag);
            }

            // This lazy query is enumerated only inside the Task.Run below. Profiles skipped as
            // already existing never reach it, so their stored credentials are left unchanged.
            var profilesWithPassword = importedProfiles.Where(x=>x.password != null);
            var credentialService = _CredentialService;
            // Credential calls run synchronously on a thread-pool thread. For each profile, old
            // credentials are removed before the new password is written. Awaiting the task passes
            // any exception to the caller, at which point the bags are already saved.
            await Task.Run(() =>
            {
                foreach (var profileAndPassword in profilesWithPassword)
                {
                    var profile = profileAndPassword.profile;
                    var password = profileAndPassword.password;
                    credentialService.RemoveStoredCredentials(profile);
                    credentialService.WriteCredentials(profile, password);

                    System.Diagnostics.Trace.WriteLine($"Stored password for profile {profile}");
                }
            });
        }

        public async Task AssureProfileIsContainedInBag(clsUserProfile profile)
        {
            var db = await SQLiteLocalStorageHandler.Instance;

            await db.AssureProfileIsContainedInBag(profile);
        }

        public async Task<clsUserProfileContainer> GetUserProfileContainer()
        {
            var db = await SQLiteLocalStorageHandler.Instance;

            return await db.GetStoredProfileContainerAsync();
        }

        public async Task<List<clsUserProfileBag>> GetUserProfileBags()
        {
            var db = await SQLiteLocalStorageHandler.Instance;

            return await db.GetStoredProfileBagsAsync();
        }


        /// <summary>
        /// Matches by ID rather than by reference, so a different instance of the same profile
        /// still removes the bag's own entry. The passed bag's Profiles list is changed in place
        /// before saving; when no entry matches, nothing is saved.
        /// </summary>
        public async Task RemoveStoredProfileFromBag(clsUserProfileBag bag, clsUserProfile profile)
        {
            var foundProfile = bag.Profiles.FirstOrDefault(x => x.ID == profile.ID);
            if (foundProfile == null)
                return;

            bag.Profiles.Remove(foundProfile);

            await UpdateOrInsertUserProfileBag(bag);
        }

        /// <summary>
        /// Detaches the profile from every bag that currently holds it, saving each bag, and only
        /// then deletes the profile record itself.
        /// </summary>
        public async Task RemoveStoredProfile(clsUserProfile profile)
        {
            var bagsWithProfile = await GetBagsForProfile(profile);
            foreach (var bag in bagsWithProfile)
            {
                await RemoveStoredProfileFromBag(bag, profile);
            }

            var db = await SQLiteLocalStorageHandler.Instance;

            await db.RemoveProfileAsync(profile);
        }

        /// <summary>
        /// The profile list is copied before clearing, because Clear empties the same list the
        /// loops below iterate. The emptied bag is saved first, so later per-profile steps no
        /// longer find these profiles in it. Each profile is then either deleted or handed to
        /// AssureProfileIsContainedInBag, and the bag record is removed last.
        /// </summary>
        public async Task RemoveStoredProfileBag(clsUserProfileBag bag, bool deleteContainingProfiles)
        {
            var profiles = bag.Profiles.ToList();
            bag.Profiles.Clear();
            await UpdateOrInsertUserProfileBag(bag);

            if (deleteContainingProfiles)
            {
                foreach (var profile in profiles)
                {
                    await RemoveStoredProfile(profile);
                }
            }
            else
            {
                foreach (var profile in profiles)
                {
                    await AssureProfileIsContainedInBag(profile);
                }
            }

            var db = await SQLiteLocalStorageHandler.Instance;
            await db.RemoveProfileBagAsync(bag);
        }

        /// <summary>
        /// Delegates the clearing to the database handler; no credential service call is made here.
        /// </summary>
        public async Task RemoveAllStoredProfileData()
        {
            var db = await SQLiteLocalStorageHandler.Instance;

            await db.RemoveAllProfileData();
        }


        /// <summary>
        /// Returns defaultValue only when the key has no record; a stored 0 is returned as 0.
        /// </summary>
        public async Task<int> GetStoredTimeoutSetting(string timeoutKey, int defaultValue)
        {
            var db = await SQLiteLocalStorageHandler.Instance;
            var stringIntKeyVal = await db.GetStoredStringIntegerValueAsync(timeoutKey);

            return stringIntKeyVal != null ? stringIntKeyVal.Value : defaultValue;
        }

        /// <summary>
        /// Read-modify-upsert: an existing record is reused so its identity is kept; otherwise a
        /// new record is created with the key. Timeout keys share the integer store with
        /// StoreIntSetting, so equal keys overwrite each other.
        /// </summary>
        public async Task StoreTimeoutSetting(string timeoutKey, int timeoutValue)
        {
            var db = await SQLiteLocalStorageHandler.Instance;
            var stringIntKeyVal = await db.GetStoredStringIntegerValueAsync(timeoutKey);
            if (stringIntKeyVal == null)
                stringIntKeyVal = new clsStringIntegerKeyVal() { Key = timeoutKey };

            stringIntKeyVal.Value = timeoutValue;
            await db.UpdateOrInsertStringIntValueAsync(stringIntKeyVal);
        }

        public async Task<int> GetStoredIntSetting(string key, int defaultValue)
        {
            var db = await SQLiteLocalStorageHandler.Instance;
            var stringIntKeyVal = await db.GetStoredStringIntegerValueAsync(key);

            return stringIntKeyVal != null ? stringIntKeyVal.Value : defaultValue;
        }

        /// <summary>
        /// Same upsert as StoreTimeoutSetting, on the same integer store.
        /// </summary>
        public async Task StoreIntSetting(string key, int value)
        {
            var db = await SQLiteLocalStorageHandler.Instance;
            var stringIntKeyVal = await db.GetStoredStringIntegerValueAsync(key);
            if (stringIntKeyVal == null)
                stringIntKeyVal = new clsStringIntegerKeyVal() { Key = key };

            stringIntKeyVal.Value = value;
            await db.UpdateOrInsertStringIntValueAsync(stringIntKeyVal);
        }

        /// <summary>
        /// A stored integer that is not a defined CurrentAppTheme member falls back to
        /// defaultTheme, the same as a missing record.
        /// </summary>
        public async Task<CurrentAppTheme> GetStoredThemeSetting(CurrentAppTheme defaultTheme = CurrentAppTheme.Dark)
        {
            const string Key = "CurrentAppTheme";

            var db = await SQLiteLocalStorageHandler.Instance;
            var stringIntKeyVal = await db.GetStoredStringIntegerValueAsync(Key);

            if (stringIntKeyVal != null && Enum.IsDefined(typeof(CurrentAppTheme), stringIntKeyVal.Value))
            {
                return (CurrentAppTheme)stringIntKeyVal.Value;
            }

            return defaultTheme;
        }

        public async Task StoreThemeSetting(CurrentAppTheme theme)
        {
            const string Key = "CurrentAppTheme";
            // Smooth is never persisted; it is stored as Dark, so after StoreThemeSetting(Smooth)
            // a later GetStoredThemeSetting returns Dark.
            var value = theme == CurrentAppTheme.Smooth ? (int)CurrentAppTheme.Dark : (int)theme;

            var db = await SQLiteLocalStorageHandler.Instance;
            var stringIntKeyVal = await db.GetStoredStringIntegerValueAsync(Key);
            if (stringIntKeyVal == null)
                stringIntKeyVal = new clsStringIntegerKeyVal() { Key = Key };

            stringIntKeyVal.Value = value;
            await db.UpdateOrInsertStringIntValueAsync(stringIntKeyVal);
        }

        /// <summary>
        /// Reads the prefixed key through GetStoredBoolSetting, so a dialog with no stored choice
        /// reports defaultValue.
        /// </summary>
        public async Task<bool> GetStoredDialogConfirmationSetting(string dialogKey, bool defaultValue)
        {
            var key = string.Format(_DialogConfirmationFormat, dialogKey);

            return await GetStoredBoolSetting(key, defaultValue);
        }

        public async Task StoreDialogConfirmationSetting(string dialogKey, bool value)
        {
            var key = string.Format(_DialogConfirmationFormat, dialogKey);

            await StoreBoolSetting(key, value);
        }


        /// <summary>
        /// Returns defaultValue only when no record exists; a stored false is returned as false.
        /// </summary>
        public async Task<bool> GetStoredBoolSetting(string key, bool defaultValue)
        {
            var db = await SQLiteLocalStorageHandler.Instance;
            var stringBoolKeyVal = await db.GetStoredStringBoolValueAsync(key);

            return stringBoolKeyVal != null ? stringBoolKeyVal.Value : defaultValue;
        }

        public async Task StoreBoolSetting(string key, bool value)
        {
            var db = await SQLiteLocalStorageHandler.Instance;
            var stringBoolKeyVal = await db.GetStoredStringBoolValueAsync(key);
            if (stringBoolKeyVal == null)
                stringBoolKeyVal = new clsStringBoolKeyVal() { Key = key };

            stringBoolKeyVal.Value = value;
            await db.UpdateOrInsertStringBoolValueAsync(stringBoolKeyVal);
        }

        /// <summary>
        /// A stored record whose Value is null returns null, not defaultValue; the default applies
        /// only when the key has no record.
        /// </summary>
        public async Task<string?> GetStoredStringSetting(string key, string? defaultValue)
        {
            var db = await SQLiteLocalStorageHandler.Instance;
            var stringStringKeyVal = await db.GetStoredStringStringValueAsync(key);

            return stringStringKeyVal != null ? stringStringKeyVal.Value : defaultValue;
        }

        /// <summary>
        /// A null value is stored as a record rather than removing the key, so
        /// GetStoredStringSetting returns null afterwards instead of its default.
        /// </summary>
        public async Task StoreStringSetting(string key, string? value)
        {
            var db = await SQLiteLocalStorageHandler.Instance;
            var stringStringKeyVal = await db.GetStoredStringStringValueAsync(key);
            if (stringStringKeyVal == null)
                stringStringKeyVal = new clsStringStringKeyVal() { Key = key };

            stringStringKeyVal.Value = value;
            await db.UpdateOrInsertStringStringValueAsync(stringStringKeyVal);
        }

        #region image handling

        /// <summary>
        /// Both private helpers forward to LocalImageHandler; CreateExpectedImagePath fixes the
        /// root to the stored default folder.
        /// </summary>
        private string AssureNetworkName(string? hostNetworkName)
        {
            return LocalImageHandler.AssureNetworkName(hostNetworkName);
        }

        private string CreateExpectedImagePath(clsBilder image, string? hostNetworkName)
        {
            return LocalImageHandler.CreateExpectedImagePath(_DefaultImageStorageLocation, image, hostNetworkName);
        }

        /// <summary>
        /// Unlike the other image calls, this one is synchronous. It maps each given image to what
        /// LocalImageHandler reports for it under the default folder and host network name.
        /// </summary>
        public Dictionary<clsBilder, LocalImageInformation>
            CollectLocalImageInformation(IEnumerable<clsBilder> images, string? hostNetworkName)
        {
            return LocalImageHandler.CollectLocalImageInformation(_DefaultImageStorageLocation, images, hostNetworkName);
        }

        /// <summary>
        /// Uses the given file path instead of the stored default folder.
        /// </summary>
        public async Task LoadLocalImageBinaries(clsBilder image, string filepath)
        {
            await LocalImageHandler.LoadLocalImageBinaries(image, filepath);
        }

        public async Task StoreLocalImageBinaries(string? hostNetworkName, clsBilder image)
        {
            await LocalImageHandler.StoreLocalImageBinaries(_DefaultImageStorageLocation, image, hostNetworkName);
        }

        /// <summary>
        /// Argument order differs from the handler call: there, the IDs to keep come before the
        /// network name.
        /// </summary>
        public async Task RemoveLocalImagesForNetworkName(string? hostNetworkName, IEnumerable<long> imageIDsToKeep)
        {
            await LocalImageHandler.RemoveLocalImagesForNetworkName(_DefaultImageStorageLocation, imageIDsToKeep, hostNetworkName);
        }

        public async Task RemoveLocalImageForNetworkName(string? hostNetworkName, clsBilder image)
        {
            await LocalImageHandler.RemoveLocalImageForNetworkName(_DefaultImageStorageLocation, image, hostNetworkName);
        }

        #endregion image handling

        public async Task<List<RecentDevOpsProject>> GetRecentDevOpsProjects()
        {
            var db = await SQLiteLocalStorageHandler.Instance;
            return await db.GetRecentDevOpsProjects();
        }

        /// <summary>
        /// Dispatches on the runtime type to the matching private overload; any other subtype
        /// matches no case and is not stored.
        /// </summary>
        public async Task UpdateOrInsertRecentDevOpsProject(RecentDevOpsProject item)
        {
            switch (item)
            {
                case RecentIniDevOpsProject iniProject:
                    await UpdateOrInsertRecentDevOpsProject(iniProject);
                    break;

                case RecentDockerDevOpsProject dockerProject:
                    await UpdateOrInsertRecentDevOpsProject(dockerProject);
                    break;
            }
        }

        /// <summary>
        /// Deduplicates recent INI projects. If no stored project has the same DBFilePath, the item
        /// is inserted. If some exist but the item has no printable startup settings, nothing is
        /// stored. Otherwise, a stored project with an identical printable settings string only
        /// gets its LastTimeOpened updated; with no such match, the item is inserted as a new
        /// entry. Example: stored entries for a.db have settings S1 and S2 and the item has S2, so
        /// only the S2 entry's time changes.
        /// </summary>
        private async Task UpdateOrInsertRecentDevOpsProject(RecentIniDevOpsProject item)
        {
            var db = await SQLiteLocalStorageHandler.Instance;

            var projectsWithSameDatabaseFile = await db.GetRecentDevOpsProjects<RecentIniDevOpsProject>(x=> x.DBFilePath == item.DBFilePath);
            if (projectsWithSameDatabaseFile.Count == 0)
            {
                await db.UpdateOrInsertRecentDevOpsProject(item);
                return;
            }

            var currentStartupSettings = item.StartupSettings?.GetPrintableString();
            if (string.IsNullOrWhiteSpace(currentStartupSettings))
                return;

            // The comparison is ordinal and case-sensitive on the printable strings; stored
            // entries without settings never match.
            var foundProjectTuple = projectsWithSameDatabaseFile
                .Select(x => new { Item = x, StartupSettings = x.StartupSettings?.GetPrintableString() })
                .Where(x => x.StartupSettings != null)
                .FirstOrDefault(x => string.Equals(x.StartupSettings, currentStartupSettings));

            RecentDevOpsProject? foundProject = foundProjectTuple?.Item;
            if (foundProject == null)
            {
                await db.UpdateOrInsertRecentDevOpsProject(item);
                return;
            }

            foundProject.LastTimeOpened = item.LastTimeOpened;
            await db.UpdateOrInsertRecentDevOpsProject(foundProject);
        }

        /// <summary>
        /// Same rules as the INI overload, keyed by ContainerID instead of the database file path.
        /// </summary>
        private async Task UpdateOrInsertRecentDevOpsProject(RecentDockerDevOpsProject item)
        {
            var db = await SQLiteLocalStorageHandler.Instance;

            var projectsWithSameContainerID = await db.GetRecentDevOpsProjects<RecentDockerDevOpsProject>(x => x.ContainerID == item.ContainerID);
            if (projectsWithSameContainerID.Count == 0)
            {
                await db.UpdateOrInsertRecentDevOpsProject(item);
                return;
            }

            var currentStartupSettings = item.StartupSettings?.GetPrintableString();
            if (string.IsNullOrWhiteSpace(currentStartupSettings))
                return;

            var foundProjectTuple = projectsWithSameContainerID
                .Select(x => new { Item = x, StartupSettings = x.StartupSettings?.GetPrintableString() })
                .Where(x => x.StartupSettings != null)
                .FirstOrDefault(x => string.Equals(x.StartupSettings, currentStartupSettings));

            RecentDevOpsProject? foundProject = foundProjectTuple?.Item;
            if (foundProject == null)
            {
                await db.UpdateOrInsertRecentDevOpsProject(item);
                return;
            }

            foundProject.LastTimeOpened = item.LastTimeOpened;
            await db.UpdateOrInsertRecentDevOpsProject(foundProject);
        }

        public async Task RemoveRecentDevOpsProject(RecentDevOpsProject item)
        {
            var db = await SQLiteLocalStorageHandler.Instance;
            await db.RemoveRecentDevOpsProject(item);
        }

        /// <summary>
        /// Returns all startup records; the overload below fetches one by container ID and may
        /// return null.
        /// </summary>
        public async Task<List<MsSqlDockerContainerStartupData>> GetMsSqlDockerContainerStartupData()
        {
            var db = await SQLiteLocalStorageHandler.Instance;
            return await db.GetMsSqlDockerContainerStartupData();
        }

        public async Task<MsSqlDockerContainerStartupData?> GetMsSqlDockerContainerStartupData(string containerID)
        {
            var db = await SQLiteLocalStorageHandler.Instance;
            return await db.GetMsSqlDockerContainerStartupData(containerID);
        }

        /// <summary>
        /// Passes the item straight to the handler, without the duplicate checks used for recent
        /// projects.
        /// </summary>
        public async Task UpdateOrInsertMsSqlDockerContainerStartupData(MsSqlDockerContainerStartupData item)
        {
            var db = await SQLiteLocalStorageHandler.Instance;
            await db.UpdateOrInsertMsSqlDockerContainerStartupData(item);
        }

        public async Task RemoveMsSqlDockerContainerStartupData(string containerID)
        {
            var db = await SQLiteLocalStorageHandler.Instance;
            await db.RemoveMsSqlDockerContainerStartupData(containerID);
        }
    }
}
