/*
 * Holds four kinds of data behind one async interface: profiles and the bags that hold them, typed
 * key-value settings, recent DevOps projects, and SQL Server container startup data. Most writes
 * are upserts by UpdateOrInsert, and every setting getter takes a default value.
 */
using SiMon_Classes;
using SiMon_Common.Models;
using SiMon_Common.Services.Docker;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Keeps the user profiles, their groups, the settings, the recent DevOps projects and the data of
/// the SQL Server containers on this machine.
/// </summary>
public interface ILocalStorageService
{
    Task<List<clsUserProfile>> GetUserProfilesFromLocalFileStorage(List<string> filepaths);
    /// <summary>
    /// Same reading as the method above, but each profile comes paired with its password, which may
    /// be null.
    /// </summary>
    Task<List<(clsUserProfile profile, string? password)>> GetUserProfilesAndPasswordsFromLocalFileStorage(List<string> filepaths);
    Task UpdateOrInsertUserProfileBag(clsUserProfileBag profilebag);
    Task UpdateOrInsertUserProfile(clsUserProfile profile);
    Task<List<clsUserProfile>> GetUserProfiles();
    Task<List<clsUserProfileBag>> GetBagsForProfile(clsUserProfile profile);
    Task ImportProfiles(List<clsUserProfile> profiles);
    /// <summary>
    /// Counterpart of ImportProfiles that also stores the password paired with each profile, where
    /// one is given.
    /// </summary>
    Task ImportProfilesAndPasswords(List<(clsUserProfile profile, string? password)> profilesAndPasswords);
    Task AssureProfileIsContainedInBag(clsUserProfile profile);
    Task<clsUserProfileContainer> GetUserProfileContainer();
    Task<List<clsUserProfileBag>> GetUserProfileBags();
    Task RemoveStoredProfileFromBag(clsUserProfileBag bag, clsUserProfile profile);
    Task RemoveStoredProfile(clsUserProfile profile);
    /// <summary>
    /// deleteContainingProfiles decides whether the profiles in the bag are removed together with
    /// it.
    /// </summary>
    Task RemoveStoredProfileBag(clsUserProfileBag bag, bool deleteContainingProfiles);
    Task RemoveAllStoredProfileData();

    /// <summary>
    /// Timeouts have their own pair of calls; without a default passed in, the fallback is 10
    /// seconds.
    /// </summary>
    Task<int> GetStoredTimeoutSetting(string timeoutKey, int timeoutInSeconds = 10);
    Task StoreTimeoutSetting(string timeoutKey, int timeoutValue);
    Task<int> GetStoredIntSetting(string key, int defaultValue);
    Task StoreIntSetting(string key, int value);
    /// <summary>
    /// The fallback is the dark theme unless another default is passed.
    /// </summary>
    Task<CurrentAppTheme> GetStoredThemeSetting(CurrentAppTheme defaultTheme = CurrentAppTheme.Dark);
    Task StoreThemeSetting(CurrentAppTheme theme);
    Task<bool> GetStoredDialogConfirmationSetting(string dialogKey, bool defaultValue);
    Task StoreDialogConfirmationSetting(string dialogKey, bool value);
    Task<bool> GetStoredBoolSetting(string key, bool defaultValue);
    Task StoreBoolSetting(string key, bool value);
    Task<string?> GetStoredStringSetting(string key, string? defaultValue);
    Task StoreStringSetting(string key, string? value);

    Task<List<RecentDevOpsProject>> GetRecentDevOpsProjects();
    Task UpdateOrInsertRecentDevOpsProject(RecentDevOpsProject item);
    Task RemoveRecentDevOpsProject(RecentDevOpsProject item);

    Task<List<MsSqlDockerContainerStartupData>> GetMsSqlDockerContainerStartupData();
    /// <summary>
    /// Looks up the data of one container by its ID; the result may be null.
    /// </summary>
    Task<MsSqlDockerContainerStartupData?> GetMsSqlDockerContainerStartupData(string containerID);
    Task UpdateOrInsertMsSqlDockerContainerStartupData(MsSqlDockerContainerStartupData item);
}
